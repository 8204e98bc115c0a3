Option Strict Off
Option Explicit On
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports pytcp.PyTCP

Partial Friend Class Form1
	Inherits System.Windows.Forms.Form
    '-----------FÖRDEFINIERADE KONSTANTER------------
    'AnswerMode Och Direction
    ' -------------------VARIABLER---------------------
    Public Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure


	'-------------------------------------------------
	Private Sub Form1_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim deviceIndex As Integer

        ' The compact width of 410 hides the right-hand controls; Button4 returns to this same
        ' width and Button2 widens the form to 836 to show them.
        Me.Width = 410 ' to 425 ' 28 pixels for drop-downs and status bar
        ' This is set before the controls are filled, so the change events raised later in Load,
        ' such as the speakerphone option handlers that exit while it is False, are not skipped.
        gbInitialized = True
        ' The flag starts cleared on each start and is set again by GbSetChangeFlag when GroupBox3
        ' is validated.
        gbSettingsChanged = False
        'Enable Control PyTTSSDK
		etLine1.Enabled = True
		etPhone1.Enabled = True
		etPlay1.Enabled = True
		etRecord1.Enabled = True
		' The wave folder is resolved four directory levels above the path that GetPath returns.
		TextWaveFile.Text = GetPath() & "\..\..\..\..\wav\et"
		TAPIDevice.Items.Clear()
		etLine1.DeviceID = 0 'not necessary, set automatically during playback
		' The combo gets one entry per TAPI line device; with a DeviceCount of 0 the loop does not
		' run and the combo stays empty, which the Count checks below allow for.
		For deviceIndex = 0 To etLine1.DeviceCount - 1
			TAPIDevice.Items.Add((etLine1.DeviceList.ControlDefault(deviceIndex)))
		Next 
		'Select first device
		If TAPIDevice.Items.Count > 0 Then
			TAPIDevice.Text = GetItemString(TAPIDevice, 0)
		End If

		'Default the first device
		If TAPIDevice.Items.Count > 0 Then TAPIDevice.SelectedIndex = 0
        ' Setting the index raises Typ_SelectedIndexChanged, which sets the mode flag and logs the
        ' chosen type.
        Typ.SelectedIndex = 0 ' typ1
        ' This runs after the defaults above, so any value it sets takes their place.
        LoadFromRegistry()

        GroupBox3.Select()
        Me.Text = "Pyramid CTI " & My.Application.Info.Version.ToString ' Prgoram name and version in top
        ' Checking the box raises CheckBoxLock_CheckedChanged, which stores
        ' TAPIDevice.SelectedItem, so the device must already be selected above.
        CheckBoxLock.CheckState = System.Windows.Forms.CheckState.Checked
        CheckActive.CheckState = System.Windows.Forms.CheckState.Checked
        ' Timer1's Tick handler is empty, so the timer is kept off.
        Timer1.Enabled = False
    End Sub

    Private Sub Form1_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Resize
        ' A minimize is turned into a hide to the tray icon. The state is set back to Normal
        ' first, so the next Resize this raises does not match Minimized again and the handler
        ' does not loop.
        If Me.WindowState = FormWindowState.Minimized Then
            Me.WindowState = FormWindowState.Normal
            Me.Visible = False
        End If
        If IsInitializing Then
            'Extra code on this events above normal code
        Else
            'Extra code on this events below normal code
        End If
	End Sub

    Private Sub Form1_Closed(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Closed
        ' Each device is switched off and then read back. If it still reports active, the
        ' switch-off failed and the device's ErrorText is logged.
        If etPlay1.DeviceActive Then
            etPlay1.DeviceActive = False
            If etPlay1.DeviceActive Then LogPrint("	Error = " & etPlay1.ErrorText)
        End If
        If etRecord1.DeviceActive Then
            etRecord1.DeviceActive = False
            If etRecord1.DeviceActive Then LogPrint("	Error = " & etRecord1.ErrorText)
        End If
        CommandRecord.Enabled = False
        etLine1.DeviceActive = False
        ' The tray icon goes with the form: one still shown keeps Mono's process from ending.
        NotifyIcon1.Visible = False

        ' LogStop and the closing line are written before the writer is flushed and closed, so
        ' they reach the log file.
        AdjustTextStatus()
        LogStop()
        LogPrint("Application closed")
        logWriter.Flush()
        logWriter.Close()
    End Sub

    Private Sub OptionSPOffHook_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OptionSPOffHook.CheckedChanged
		If Not gbInitialized Then Exit Sub
		
		' Both radio buttons raise CheckedChanged when the selection moves. Only the one becoming
		' checked is acted on, so the phone setting is written once per change.
		If eventSender.Checked Then
			etPhone1.SpeakerphoneMicrophoneAndSpeaker = (OptionSPOffHook.Checked)
		End If
	End Sub


    Private Sub OptionSPOnHook_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OptionSPOnHook.CheckedChanged
		If Not gbInitialized Then Exit Sub
		
		If eventSender.Checked Then
			etPhone1.SpeakerphoneOnHook = (OptionSPOnHook.Checked)
		End If
	End Sub

    Private Sub TextSPGain_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TextSPGain.Leave
		' Val reads the leading number and ignores the rest, and Str adds a leading space for
		' non-negative values. For example, "42x" becomes " 42", "abc" becomes " 0", and "150"
		' falls outside 0..100, so it is replaced by the phone's current gain.
		TextSPGain.Text = Str(Val(TextSPGain.Text))
		If Val(TextSPGain.Text) < 0 Or Val(TextSPGain.Text) > 100 Then      
			TextSPGain.Text = Str(etPhone1.SpeakerphoneGain)
		End If
	End Sub

    Private Sub TextSPVolume_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TextSPVolume.Leave
		' Uses the same normalising as the gain box. A value outside 0..100 is replaced by the
		' phone's current speakerphone volume.
		TextSPVolume.Text = Str(Val(TextSPVolume.Text))
		If Val(TextSPVolume.Text) < 0 Or Val(TextSPVolume.Text) > 100 Then      
			TextSPVolume.Text = Str(etPhone1.SpeakerphoneVolume)
		End If
	End Sub

    Private Sub TimerAutomatedAnsweringDevice_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TimerAutomatedAnsweringDevice.Tick
        ' The timer is switched off first so that it acts as a one-shot. Firing means the interval
        ' ran out before silence was detected, so silence monitoring is stopped and the call is
        ' logged as probably answered by a machine.
        TimerAutomatedAnsweringDevice.enabled = False
        etLine1.CallMonitorSilenceActive = False
        LogPrint("Silence not detected in " & Str(TimerAutomatedAnsweringDevice.Interval) & " milliseconds")
        LogPrint("	Likely an automated device")
        AdjustTextStatus()
    End Sub

    Private Sub etLine1_OnIdle(ByVal sender As Object, ByVal e As AxetTT37.IetLineEvents_OnIdleEvent) Handles etLine1.OnIdle
		' An idle line ends any call. State is cleared, the buttons go back to the dial-ready set,
		' both call monitors and the answering-device timer stop, and playback and recording are
		' shut down.
		State = ""
        LogPrint("etLine1.OnIdle")
        CommandAnswer.Enabled = False
        CommandDialtone.Enabled = True
        CommandHangup.Enabled = False
        CommandDial.Enabled = True
        TimerAutomatedAnsweringDevice.enabled = False
        etLine1.CallMonitorDigitsActive = False
        etLine1.CallMonitorSilenceActive = False
        If etPlay1.DeviceActive Then
            etPlay1.DeviceActive = False
            If etPlay1.DeviceActive Then LogPrint("	Error = " & etPlay1.ErrorText)
        End If
        If etRecord1.DeviceActive Then
            etRecord1.DeviceActive = False
            If etRecord1.DeviceActive Then LogPrint("	Error = " & etRecord1.ErrorText)
        End If
        CommandRecord.Enabled = False
        AdjustTextStatus()
    End Sub

    Private Sub ContextMenuStrip1_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening

    End Sub

    Private Sub ToolStripMenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem2.Click
        'Stäng ner programmet
        Me.Close()
    End Sub

     Private Sub Form1_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown


        ' The form is hidden as soon as it is first shown, so the program starts in the tray.
        ' ToolStripMenuItem1 or a CTI_SHOW message brings it back.
        Me.Visible = False
    End Sub

    Private Sub ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem1.Click
        'Åter in på skärmen
        Me.WindowState = FormWindowState.Normal
        Me.Visible = True
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        'Visa alla kontroller
        Me.Width = 836 ' 411 Same dist as 410 and 836
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        'Göm alla kontroller
        Me.Width = 410
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        'Göm formuläret
        Me.Visible = False
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'Skicka samtal från Pyramid
        Dim pyans As String
        ' Convert.ToInt32 throws if the port box does not hold an integer. The number is sent as a
        ' CTI_RECV line ending in CR LF.
        SendPyMessage(textPyIP.Text, Convert.ToInt32(textPyPort.Text), "CTI_RECV:" & TextPhoneNumber.Text & ControlChars.CrLf, False, pyans)
        LogTimeStamp()
        TextStatus.AppendText("Sent to Pyramid [CTI_RECV:" & TextPhoneNumber.Text & "]" & ControlChars.CrLf) 'log in the UI
        AdjustTextStatus()
    End Sub
	Public Sub AddText(ByVal s As String)
		'Text updating wih log.
        LogPrint(s)
        AdjustTextStatus()
    End Sub
    ''' <summary>
    ''' The delegate matches CallFromPyramid's signature so that MyPyEventHandler can pass it to
    ''' Invoke.
    ''' </summary>
    Private Delegate Sub MyDelSub(ByVal s As String)
    Public Sub CallFromPyramid(ByVal s As String)
        'Process inbound requests from Pyramid
        If s.StartsWith("CTI_QUIT", StringComparison.Ordinal) Then
            LogStop()
            LogPrint("Application closed")
            logWriter.Flush()
            logWriter.Close()
            Process.GetCurrentProcess().Kill()
        ElseIf s.StartsWith("CTI_SHOW", StringComparison.Ordinal) Then
            Me.WindowState = FormWindowState.Maximized
            Me.Visible = True
        ElseIf s.StartsWith("CTI_MINIMIZE", StringComparison.Ordinal) Then
            ' On Windows, Form1_Resize already turns the minimize into a hide.
            Me.WindowState = FormWindowState.Minimized
            ' Hidden to the tray: on Windows Resize has done it already, Mono without a window
            ' manager ignores the minimize.
            Me.Visible = False
        End If
		' CTI_Call check
        If Not CheckPyramid.Checked Then Exit Sub
        If s.StartsWith("CTI_CALL:", StringComparison.Ordinal) Then
			Dim telnr As String
            ' 9 is the length of "CTI_CALL:". The message is expected to end in CR LF, so the last
            ' two characters are cut off; for example, "CTI_CALL:123" followed by CR LF yields
            ' "123".
            telnr = s.Substring(9)
            If telnr.Length >= 2 Then
                telnr = telnr.Substring(0, telnr.Length - 2) 'remove \r\n
            End If
            TextNumberReceived.Text = ""
			TextNumberReceived.AppendText(telnr) 'Write in received field
            LogTimeStamp()
            ' The received number is always shown and time-stamped, but it is only dialed when
            ' TAPI is checked.
            If Not CheckTAPI.Checked Then
                Exit Sub
            End If
            State = "Dial"
            etLine1.CallPhoneNumber = telnr
            LogTimeStamp()
            ' The counter records each dial attempt, and LogStart and LogStop report it.
            gOutCounter += 1
            LogPrintWithStamp("Got from Pyramid: " & s & ControlChars.CrLf)
            LogPrintWithStamp("Outcounter: " & gOutCounter & ". Dialing [" & telnr & "]" & ControlChars.CrLf)
            ' CallDial reports whether dialing started. On failure, the answering-device timer and
            ' silence monitor are stopped, the line error is logged and the call is hung up, so
            ' the line returns to idle.
            If etLine1.CallDial Then
                CommandDial.Enabled = False
                CommandDialtone.Enabled = False
                CommandHangup.Enabled = True
            Else
                TimerAutomatedAnsweringDevice.enabled = False
                etLine1.CallMonitorSilenceActive = False
                LogPrint("	Error = " & etLine1.ErrorText & ControlChars.CrLf)
                etLine1.CallHangup()
            End If
            AdjustTextStatus()
        End If

    End Sub

    Public Sub MyPyEventHandler(ByVal sender As object, ByVal ev As PyTCPServer.PyTCPEventArgs) Handles myServer.PyTCPServerEvent
        ' Invoke runs CallFromPyramid on the thread that owns the form and waits for it to finish,
        ' which lets it touch controls whatever thread raised the server event.
        Invoke(New MyDelSub(AddressOf CallFromPyramid), ev.ReceivedMessage)
    End Sub
    Private Sub CheckPyramid_CheckPyServer()
        If CheckPyramid.Checked Then
            ' Because myServer is handled with a Handles clause, assigning a new server hooks
            ' MyPyEventHandler to that new instance's events. The listen port is read from the
            ' text box each time.
            myServer = New PyTCPServer(Convert.ToInt32(textListenPort.Text))
        Else
            myServer.Stop()
        End If
    End Sub


    Private Sub Clear_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Clear_Button.Click
        TextStatus.Text = ""
    End Sub

    Private Sub CheckTAPI_CheckStateChnaged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckTAPI.CheckStateChanged
        GroupBoxTAPI.Enabled = CheckTAPI.Checked
    End Sub

    Private Sub CheckPyramid_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckPyramid.CheckStateChanged
        ' SetModeNormal and SetModeTest change this check box, so switching modes also starts or
        ' stops the server through this handler.
        GroupBoxPyramid.Enabled = CheckPyramid.Checked
        CheckPyramid_CheckPyServer()
    End Sub

    ''' <summary>
    ''' Validated fires when focus leaves GroupBox3 after validation, which marks the settings as
    ''' changed.
    ''' </summary>
    Private Sub GbSetChangeFlag(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupBox3.Validated
        'Flagga att inställningarna ändrats
        gbSettingsChanged = True

    End Sub

    Private Sub SetModeTyp1()
        ' Typ 3 calls neither setter, so it keeps whichever value was set before.
        gbModePanasonic = False
    End Sub

    Private Sub SetModeTyp2()
        gbModePanasonic = True
    End Sub

    Private Sub SetModeNormal()
        'Set mode to applicationmode Normal
        GetWindowRect(GroupBox3.Handle.ToInt32, loc1)
        Me.Width = loc1.Right - loc1.Left + 20
        Me.Height = loc1.Bottom - loc1.Top + 40
        ' Set through CheckState: Mono raises CheckStateChanged only for a CheckState change.
        CheckTAPI.CheckState = CheckState.Checked
        ' Checking the box starts the Pyramid server and enables both groups through their
        ' CheckStateChanged handlers.
        CheckPyramid.CheckState = CheckState.Checked
    End Sub

    Private Sub SetModeTest()
        'Set mode to applicationmode Test
        GetWindowRect(GroupBox3.Handle.ToInt32, loc1)
        GetWindowRect(TextStatus.Handle.ToInt32, loc2)
        GetWindowRect(Clear_Button.Handle.ToInt32, loc3)
        GetWindowRect(Me.Handle.ToInt32, loc4)


        ' The width runs from GroupBox3's left edge to TextStatus's right edge plus 25. The height
        ' runs from GroupBox3's top to Clear_Button's bottom plus 50; for example, with tops and
        ' bottoms at 100 and 600, the height is 550.
        Me.Width = loc2.Right - loc1.Left + 25
        Me.Height = loc3.Bottom - loc1.Top + 30 + 20
        ' Unchecking stops the Pyramid server and disables both groups, so test mode neither dials
        ' nor listens.
        CheckTAPI.CheckState = CheckState.Unchecked
        CheckPyramid.CheckState = CheckState.Unchecked
        TextStatus.Text = ""
        AdjustTextStatus()
    End Sub

    Private Sub SelectApplicationMode(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ApplicationMode.SelectedIndexChanged
        ' Select applicationmode
        If ApplicationMode.SelectedItem = "Normaldrift" Then
            SetModeNormal()
        ElseIf ApplicationMode.SelectedItem = "Testläge" Then
            SetModeTest()
        End If
    End Sub

    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub Button7_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        ' This minimizes and hides the form, which Form1_Resize also reacts to.
        Me.WindowState = FormWindowState.Minimized
        Me.Visible = False ' as for CTI_MINIMIZE
        GetWindowRect(CheckTAPI.Handle.ToInt32, loc1)
        GetWindowRect(Me.Handle.ToInt32, loc2)
    End Sub

    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        GetWindowRect(GroupBox3.Handle.ToInt32, loc1)
        GetWindowRect(TextStatus.Handle.ToInt32, loc2)
        GetWindowRect(Clear_Button.Handle.ToInt32, loc3)
        GetWindowRect(Me.Handle.ToInt32, loc4)

        ' Each box shows how far the form's bottom and right edges lie beyond Clear_Button's
        ' bottom and TextStatus's right.
        MsgBox("loc4.Bottom-loc3.Bottom" & loc4.Bottom - loc3.Bottom)
        MsgBox("loc4.Right - loc2.Right" & loc4.Right - loc2.Right)
    End Sub


    Public Sub SetCmdArgs(ByVal arg As String)
        ' InStr returns the 1-based match position, and any non-zero value counts as True. For
        ' example, "/normal" matches at 2, so the upper-cased check is case-insensitive. The flag
        ' is only ever set here, never cleared.
        If InStr(1, arg.ToUpper, "NORMAL") Then
            gModeNormal = True
        End If
    End Sub

    Private Sub Typ_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Typ.SelectedIndexChanged
        If Typ.SelectedItem = "Typ 1" Then
            SetModeTyp1()
            LogPrint("Selected Typ 1")
            AdjustTextStatus()
        ElseIf Typ.SelectedItem = "Typ 2" Then
            SetModeTyp2()
            LogPrint("Selected Typ 2")
            AdjustTextStatus()
        ElseIf Typ.SelectedItem = "Typ 3" Then
            ' Typ 3 only logs and leaves gbModePanasonic unchanged.
            LogPrint("Selected Typ 3")
            AdjustTextStatus()
        End If


    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

    End Sub

    Private Sub CheckBoxLock_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxLock.CheckedChanged
        ' Lock the TAPI device 
        gDialtonetested = True 'Start TAPI timers
        If CheckBoxLock.CheckState = CheckState.Checked Then
            SelectedTAPIDevice = TAPIDevice.SelectedItem
            contactsent = False
        End If

    End Sub


    ''' <summary>
    ''' LogStart and LogStop write the same summary of version, locked device and both counters,
    ''' marking where file logging begins and ends.
    ''' </summary>
    Private Sub LogStart()
        'Start logging with all the default values on the top
        AdjustTextStatus()
        LogPrint("LogStart")
        LogPrint("Version= " & My.Application.Info.Version.ToString)
        LogPrint("SelectedTAPIDevice= " & SelectedTAPIDevice)
        LogPrint("Incounter= " & gInCounter & " Outcounter= " & gOutCounter)
        AdjustTextStatus()
    End Sub
    Private Sub LogStop()
        'Stop logging with all the default values on the top
        AdjustTextStatus()
        LogPrint("LogStop")
        LogPrint("Version= " & My.Application.Info.Version.ToString)
        LogPrint("SelectedTAPIDevice= " & SelectedTAPIDevice)
        LogPrint("Incounter= " & gInCounter & " Outcounter= " & gOutCounter)
        AdjustTextStatus()
    End Sub


    Private Sub CheckBoxLog_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxLog.CheckedChanged
        'Log to file checkbox changed
        If CheckBoxLog.CheckState = CheckState.Checked Then
            ' Seeking to the end makes new lines append to the existing file. The flag is set
            ' before LogStart, and on uncheck LogStop runs before the flag is cleared, so both
            ' summaries are written while file logging is on.
            logWriter.BaseStream.Seek(0, IO.SeekOrigin.End)
            gLogtoFile = True
            LogStart()
        Else
            LogStop()
            gLogtoFile = False
            logWriter.Flush()
        End If
    End Sub

    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click
        ' logFile.Name gives the log file's path as shown to the user.
        MsgBox("Loggfilens namn:" & ControlChars.CrLf & logFile.Name(), MsgBoxStyle.OkOnly, "Pyramid CTI")
    End Sub

    Private Sub etLine1_OnLineState(ByVal sender As Object, ByVal e As AxetTT37.IetLineEvents_OnLineStateEvent) Handles etLine1.OnLineState
		Select Case e.state
		End Select
	End Sub

    Private Sub etLine1_OnTapiMessage(ByVal sender As Object, ByVal e As AxetTT37.IetLineEvents_OnTAPIMessageEvent) Handles etLine1.OnTAPIMessage

	End Sub

End Class
