Imports System.Net
Imports System.Net.Sockets
Imports System.Collections.Concurrent
Imports Microsoft.Win32

' Shows Form1 in the test process, on one thread with a message loop, under the display that
' xvfb-run gives; the registry and TEMP are the scratch ones of the test run settings.
Public NotInheritable Class Desktop

    Private Shared ReadOnly ui As Control = StartMessageLoop()

    Private Shared Function StartMessageLoop() As Control
        Dim ready As New ManualResetEventSlim()
        Dim marshal As Control = Nothing
        Dim thread As New Thread(Sub()
                                     marshal = New Control()
                                     marshal.CreateControl()
                                     ready.Set()
                                     Application.Run()
                                 End Sub)
        thread.SetApartmentState(ApartmentState.STA)
        thread.IsBackground = True
        thread.Start()
        ready.Wait()
        Return marshal
    End Function

    Public Shared Function Run(Of T)(ByVal work As Func(Of T)) As T
        Return DirectCast(ui.Invoke(work), T)
    End Function

    Public Shared Sub Run(ByVal work As Action)
        ui.Invoke(work)
    End Sub

    ' Waits, while the form's thread goes on with its messages, until condition holds.
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 100
            If Run(condition) Then Return True
            Thread.Sleep(50)
        Next
        Return False
    End Function

    Public Const SettingsKey As String = "SOFTWARE\Fenbezo\Pyramid CTI\Settings"

    Public Shared Sub ForgetSettings()
        Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\Fenbezo", False)
    End Sub

    ' Settings as the program saves them, in the normal mode: the Pyramid server starts on the
    ' listen port saved here.
    Public Shared Sub SaveSettings(ByVal typ As String, ByVal pyramidPort As Integer, ByVal listenPort As Integer, Optional ByVal device As String = "Stand-in line 1")
        ForgetSettings()
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(SettingsKey)
            key.SetValue("ApplicationMode", 0)
            key.SetValue("TAPIDevice", device)
            key.SetValue("Typ", typ)
            key.SetValue("textPyIP", "127.0.0.1")
            key.SetValue("textListenPort", listenPort.ToString())
            key.SetValue("textPyPort", pyramidPort.ToString())
            key.SetValue("CheckActive", True)
            key.SetValue("CheckLog", False)
        End Using
    End Sub

    Friend Shared Function StartForm() As Project1.Form1
        Dim form As Project1.Form1 = Nothing
        RunAnswering(Sub()
                         form = New Project1.Form1()
                         form.Show()
                     End Sub)
        Return form
    End Function

    ' Closes the form as a user does, answering every question it asks with answer. The program's
    ' Pyramid server ends with its process; the test process goes on, so the server is stopped
    ' first, as switching Pyramid off stops it.
    Friend Shared Sub CloseForm(ByVal form As Project1.Form1, Optional ByVal answer As DialogResult = DialogResult.Yes)
        If Run(Function() form.IsDisposed) Then Return
        Run(Sub() form.CheckPyramid.CheckState = CheckState.Unchecked)
        RunAnswering(Sub() form.Close(), answer)
    End Sub

    ' Runs work on the form's thread, answering every message box it shows with answer.
    Friend Shared Sub RunAnswering(ByVal work As Action, Optional ByVal answer As DialogResult = DialogResult.Yes)
        Dim working As Boolean = True
        Dim answering As New Thread(Sub()
                                        Do While working
                                            Run(Sub()
                                                    For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                                        If box.GetType().Name.Contains("MessageBox") Then box.DialogResult = answer
                                                    Next
                                                End Sub)
                                            Thread.Sleep(100)
                                        Loop
                                    End Sub)
        answering.IsBackground = True
        answering.Start()
        Try
            Run(work)
        Finally
            working = False
            answering.Join()
        End Try
    End Sub

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function
End Class

' Plays Pyramid: keeps every message the program sends it.
Public NotInheritable Class PyramidListener
    Implements IDisposable

    Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
    Public ReadOnly Messages As New BlockingCollection(Of String)()

    Public Sub New()
        listener.Start()
        Dim accepting As New Thread(Sub()
                                        Try
                                            Do
                                                Using client As TcpClient = listener.AcceptTcpClient()
                                                    Using reader As New IO.StreamReader(client.GetStream())
                                                        Messages.Add(reader.ReadToEnd())
                                                    End Using
                                                End Using
                                            Loop
                                        Catch ex As SocketException
                                        End Try
                                    End Sub)
        accepting.IsBackground = True
        accepting.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ' The next message, or Nothing when none comes within two seconds.
    Public Function NextMessage() As String
        Dim message As String = Nothing
        Messages.TryTake(message, 2000)
        Return message
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub
End Class
