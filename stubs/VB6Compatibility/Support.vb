' Stand-in for Microsoft.VisualBasic.Compatibility (the VB6 compatibility library), which is not on
' this machine: only the VB6 members that 003_Project1's Form1 calls.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        ' Folder of the running program, without a trailing separator.
        Public Function GetPath() As String
            Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd(System.IO.Path.DirectorySeparatorChar)
        End Function

        ' Twips are 1/1440 inch: pixels are converted at the screen's resolution.
        Public Function PixelsToTwipsX(ByVal X As Double) As Double
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
                Return X * 1440 / g.DpiX
            End Using
        End Function

        Public Function PixelsToTwipsY(ByVal Y As Double) As Double
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(IntPtr.Zero)
                Return Y * 1440 / g.DpiY
            End Using
        End Function

        ' Text of the item at Index in a list or combo box.
        Public Function GetItemString(ByVal LB As ListControl, ByVal Index As Integer) As String
            Dim items As System.Collections.IList = If(TypeOf LB Is ComboBox, CType(DirectCast(LB, ComboBox).Items, System.Collections.IList), DirectCast(LB, ListBox).Items)
            Return LB.GetItemText(items(Index))
        End Function

    End Module

End Namespace
