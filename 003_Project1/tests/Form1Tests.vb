Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports Microsoft.Win32

' Form1 with the stand-in telephone line, a TCP listener playing Pyramid.
<Collection("Desktop")>
Public Class Form1Tests

    ' Starts the form with settings saved in the normal mode.
    Private Shared Function StartInNormalMode(ByVal typ As String, ByVal pyramid As PyramidListener, ByVal listenPort As Integer) As Project1.Form1
        Desktop.SaveSettings(typ, pyramid.Port, listenPort)
        Return Desktop.StartForm()
    End Function

    ' Pyramid sends message to the program's listen port: 1 when the program answered.
    Private Shared Function SendFromPyramid(ByVal listenPort As Integer, ByVal message As String) As Integer
        Dim answer As String = Nothing
        Return pytcp.PyTCP.SendPyMessage("127.0.0.1", listenPort, message & vbCrLf, True, answer)
    End Function

    <Fact>
    Public Sub RingingLineWithTyp1SendsCallerToPyramid()
        Using pyramid As New PyramidListener()
            Dim form As Project1.Form1 = StartInNormalMode("Typ 1", pyramid, Desktop.FreePort())
            Try
                Desktop.Run(Sub() form.etLine1.Ring("0701234567"))
                Assert.Equal("CTI_RECV:0701234567" & vbCrLf, pyramid.NextMessage())
                Assert.Equal("0701234567", Desktop.Run(Function() form.TextBox1.Text))
            Finally
                Desktop.CloseForm(form)
            End Try
        End Using
    End Sub

    ' The person at the telephone answers. Typ 2 sends when the call connects: an external
    ' caller, else any caller with digits. Typ 3 sends only an external connected number.
    <Theory>
    <InlineData("Typ 2", "0701234567", "CTI_RECV:0701234567")>
    <InlineData("Typ 2", "1234", "CTI_RECV:1234")>
    <InlineData("Typ 2", "anonymous", Nothing)>
    <InlineData("Typ 3", "0701234567", "CTI_RECV:0701234567")>
    <InlineData("Typ 3", "1234", Nothing)>
    Public Sub AnsweredCallSendsNumberByTypRule(ByVal typ As String, ByVal caller As String, ByVal expected As String)
        Using pyramid As New PyramidListener()
            Dim form As Project1.Form1 = StartInNormalMode(typ, pyramid, Desktop.FreePort())
            Try
                Desktop.Run(Sub() form.etLine1.Ring(caller))
                Assert.True(Desktop.WaitFor(Function() form.CommandAnswer.Enabled))
                Desktop.Run(Sub() form.etLine1.PickUp())
                Assert.Equal(If(expected Is Nothing, Nothing, expected & vbCrLf), pyramid.NextMessage())
                Assert.Null(pyramid.NextMessage())
            Finally
                Desktop.CloseForm(form)
            End Try
        End Using
    End Sub

    ' Another copy of the program opens the log file meanwhile; with logging off the call leaves it empty.
    <Fact>
    Public Sub CtiCallFromPyramidDialsTheNumber()
        Dim logFile As String = Environment.GetEnvironmentVariable("TEMP") & "\\CTI_logfile.txt"
        File.Delete(logFile)
        Using pyramid As New PyramidListener()
            Dim listenPort As Integer = Desktop.FreePort()
            Dim form As Project1.Form1 = StartInNormalMode("Typ 1", pyramid, listenPort)
            Try
                Using otherCopy As New FileStream(logFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                    Assert.Equal(1, SendFromPyramid(listenPort, "CTI_CALL:0812345"))
                    Assert.True(Desktop.WaitFor(Function() form.etLine1.CallConnectedIDNumber = "0812345"))
                    Assert.Equal("0812345", Desktop.Run(Function() form.TextNumberReceived.Text))
                    Assert.Equal(1, Desktop.Run(Function() form.etLine1.CallOrigin))
                End Using
            Finally
                Desktop.CloseForm(form)
            End Try
        End Using
        Assert.Equal(0L, New FileInfo(logFile).Length)
    End Sub

    <Fact>
    Public Sub FirstStartWithNoSavedSettingsOpensTheLine()
        Desktop.ForgetSettings()
        Dim form As Project1.Form1 = Desktop.StartForm()
        Try
            Assert.False(Desktop.Run(Function() form.IsDisposed))
            Assert.True(Desktop.Run(Function() form.etLine1.DeviceActive))
        Finally
            Desktop.CloseForm(form)
        End Try
    End Sub

    ' Changed in the settings group and saved on close (the answer to both questions is yes), the
    ' normal mode's settings are used on the next start: its Pyramid server listens on the saved port.
    <Fact>
    Public Sub SettingsSavedOnCloseAreUsedOnNextStart()
        Desktop.ForgetSettings()
        Dim listenPort As Integer = Desktop.FreePort()
        Dim form As Project1.Form1 = Desktop.StartForm()
        Desktop.Run(Sub()
                        form.Typ.SelectedItem = "Typ 3"
                        form.textPyPort.Text = "4711"
                        form.textListenPort.Text = listenPort.ToString()
                        form.ApplicationMode.SelectedItem = "Normaldrift"
                    End Sub)
        Desktop.CloseForm(form)

        form = Desktop.StartForm()
        Try
            Assert.Equal("Typ 3", Desktop.Run(Function() CStr(form.Typ.SelectedItem)))
            Assert.Equal("4711", Desktop.Run(Function() form.textPyPort.Text))
            Assert.Equal("Stand-in line 1", Desktop.Run(Function() CStr(form.TAPIDevice.SelectedItem)))
            Assert.True(Desktop.Run(Function() form.etLine1.DeviceActive))
            Assert.Equal(1, SendFromPyramid(listenPort, "CTI_SHOW"))
            Assert.True(Desktop.WaitFor(Function() form.Visible))
        Finally
            Desktop.CloseForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub SavedDeviceThatIsMissingIsReportedToPyramid()
        Using pyramid As New PyramidListener()
            Desktop.SaveSettings("Typ 1", pyramid.Port, Desktop.FreePort(), "Stand-in line 9")
            Dim form As Project1.Form1 = Desktop.StartForm()
            Try
                Assert.Equal("CTI_NOTFOUND: Stand-in line 9" & vbCrLf, pyramid.NextMessage())
            Finally
                Desktop.CloseForm(form)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CtiMinimizeHidesTheWindowAndCtiShowShowsIt()
        Using pyramid As New PyramidListener()
            Dim listenPort As Integer = Desktop.FreePort()
            Dim form As Project1.Form1 = StartInNormalMode("Typ 1", pyramid, listenPort)
            Try
                SendFromPyramid(listenPort, "CTI_SHOW")
                Assert.True(Desktop.WaitFor(Function() form.Visible))
                SendFromPyramid(listenPort, "CTI_MINIMIZE")
                Assert.True(Desktop.WaitFor(Function() Not form.Visible))
            Finally
                Desktop.CloseForm(form)
            End Try
        End Using
    End Sub

    ' Avsluta in the tray menu, answered yes, closes the form, and its tray icon goes with it.
    <Fact>
    Public Sub TrayAvslutaClosesTheFormAndItsTrayIcon()
        Desktop.ForgetSettings()
        Dim form As Project1.Form1 = Desktop.StartForm()
        Desktop.RunAnswering(Sub() form.ToolStripMenuItem2.PerformClick())
        Assert.True(Desktop.Run(Function() form.IsDisposed))
        Assert.False(form.NotifyIcon1.Visible)
    End Sub

    ' CTI_QUIT ends the whole process, so the program runs as its own process here, on a first
    ' start in normal mode, where it listens on the port its form gives (7890).
    <Fact>
    Public Sub CtiQuitEndsTheProgram()
        Desktop.ForgetSettings()
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Project1.exe") & """ NORMAL")
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        Using program As Process = Process.Start(info)
            Try
                Assert.StartsWith("line: ", program.StandardOutput.ReadLine())
                ' The line opens while the form loads, and Mono runs an Invoke from another thread
                ' on that thread until the load is over. A ring typed at the stand-in is taken on
                ' the form's thread, so once it shows, Pyramid's message reaches the form as it
                ' does on Windows.
                program.StandardInput.WriteLine("ring 0701234567")
                Do
                    Dim shown As String = program.StandardOutput.ReadLine()
                    Assert.NotNull(shown)
                    If shown = "line: call from 0701234567" Then Exit Do
                Loop
                Assert.Equal(1, SendFromPyramid(7890, "CTI_QUIT"))
                Assert.True(program.WaitForExit(20000))
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub
End Class
