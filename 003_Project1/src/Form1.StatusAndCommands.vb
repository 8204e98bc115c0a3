' Drives a form that controls a telephony line, its attached phone device and wave play and record
' devices, and writes a status log to a text box and, optionally, a file. Check boxes and the
' device list open and close the line and phone through handlers that re-enter each other when
' they reset a box after a failure. UpdatePhoneDisplay re-syncs the phone and speakerphone
' controls from device state. Logging goes through LogPrintWork, and AdjustTextStatus closes each
' block. Line events log caller data and can forward an incoming caller number to a remote server
' with SendPyMessage.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports pytcp.PyTCP
Imports Microsoft.VisualBasic.Compatibility

Partial Friend Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Lazily creates the shared form, and makes a new one if the cached instance was disposed.
    ''' m_InitializingDefInstance is True only while the constructor runs, so construction code can
    ''' tell it is being built through this property.
    ''' </summary>
    Public Shared Property DefInstance() As Form1
        Get
            ' OrElse matters here: IsDisposed is read only when an instance exists.
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New Form1()
                m_InitializingDefInstance = False
            End If
            DefInstance = m_vb6FormDefInstance
        End Get
        Set(ByVal Value As Form1)
            m_vb6FormDefInstance = Value
        End Set
    End Property

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to this server's events.
    ''' </summary>
    Public WithEvents myServer As PyTCPServer


    ''' <summary>
    ''' Rebuilds the phone and speakerphone controls from the live state of etLine1 and etPhone1. It
    ''' is called after any change to the line or phone check boxes.
    ''' </summary>
    Private Sub UpdatePhoneDisplay()

        If etLine1.PhoneAvailable = False Then
            CheckPhone.Enabled = False
            PictureHandsetOnHook.Visible = False
            PictureHandsetOffHook.Visible = False
            FrameSpeakerphone.Enabled = False
            OptionSPOnHook.Enabled = False
            OptionSPOffHook.Enabled = False
            LabelSPVolume.Enabled = False
            TextSPVolume.Enabled = False
            CommandSPVolumeApply.Enabled = False
            LabelSPGain.Enabled = False
            TextSPGain.Enabled = False
            CommandSPGainApply.Enabled = False
        Else
            CheckPhone.Enabled = True
            If etPhone1.HandsetOnHook Then
                PictureHandsetOnHook.Visible = True
                PictureHandsetOffHook.Visible = False
            Else
                PictureHandsetOnHook.Visible = False
                PictureHandsetOffHook.Visible = True
            End If
            FrameSpeakerphone.Enabled = True
            ' The phone device must be pointed at the line's phone before it is activated below,
            ' or the wrong device would be opened.
            etPhone1.DeviceID = etLine1.PhoneID

            If CheckPhone.CheckState = System.Windows.Forms.CheckState.Checked And etPhone1.DeviceActive = False Then
                etPhone1.DeviceActive = True
            End If

            If etPhone1.SpeakerphoneAvailable = False Then
                FrameSpeakerphone.Enabled = False
                OptionSPOnHook.Enabled = False
                OptionSPOffHook.Enabled = False
                LabelSPVolume.Enabled = False
                TextSPVolume.Enabled = False
                CommandSPVolumeApply.Enabled = False
                LabelSPGain.Enabled = False
                TextSPGain.Enabled = False
                CommandSPGainApply.Enabled = False
            Else
                FrameSpeakerphone.Enabled = True
                OptionSPOnHook.Enabled = True
                OptionSPOffHook.Enabled = True
                ' Each option button mirrors one device flag, so both can end up unchecked if the
                ' device reports neither mode.
                OptionSPOnHook.Checked = etPhone1.SpeakerphoneOnHook
                OptionSPOffHook.Checked = etPhone1.SpeakerphoneMicrophoneAndSpeaker


                If etPhone1.SpeakerphoneVolumeAvailable = True Then
                    ' Str adds a leading space for non-negative numbers, so a volume of 5 shows as
                    ' " 5".
                    TextSPVolume.Text = Str(etPhone1.SpeakerphoneVolume)
                    LabelSPVolume.Enabled = True
                    TextSPVolume.Enabled = True
                    CommandSPVolumeApply.Enabled = True
                Else
                    LabelSPVolume.Enabled = False
                    TextSPVolume.Enabled = False
                    CommandSPVolumeApply.Enabled = False
                End If
                If etPhone1.SpeakerphoneGainAvailable = True Then
                    TextSPGain.Text = Str(etPhone1.SpeakerphoneGain)
                    LabelSPGain.Enabled = True
                    TextSPGain.Enabled = True
                    CommandSPGainApply.Enabled = True
                Else
                    LabelSPGain.Enabled = False
                    TextSPGain.Enabled = False
                    CommandSPGainApply.Enabled = False
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Ends a block of log output. The next LogPrint then starts with a fresh session time stamp,
    ''' because gTextAdjusted is set to True on both branches.
    ''' </summary>
    Private Sub AdjustTextStatus()


        ' In "Normaldrift" mode the visible log keeps only the latest block, since it is cleared
        ' here rather than separated by a blank line. gNrOfRows is not reset by this clear.
        If ApplicationMode.SelectedItem = "Normaldrift" Then
            TextStatus.Text = ""
            gTextAdjusted = True
        Else
            TextStatus.AppendText(vbCrLf)
            TextStatus.ScrollToCaret()
            gTextAdjusted = True
        End If

        ' The file log always gets a blank separator line, whatever the mode.
        If gLogtoFile Then
            logWriter.WriteLine()
            logWriter.Flush()

        End If


    End Sub


    ''' <summary>
    ''' Appends one line to the text box and to the log file when enabled. A time stamp goes in
    ''' front when forcestamp is set, or when this is the first line since AdjustTextStatus. For
    ''' example, AdjustTextStatus, LogPrint("a"), LogPrint("b") gives "Session: … -- a" followed by
    ''' a plain "b".
    ''' </summary>
    Private Sub LogPrintWork(ByVal mess As String, ByVal forcestamp As Boolean, ByVal leadingchar As Boolean)

        ' Only this method increments gNrOfRows, one step at a time, so the equality test fires on
        ' exactly the 1000th line. The box is then cleared, which bounds its size. Blank lines
        ' added by AdjustTextStatus are not counted.
        If gNrOfRows = 1000 Then
            TextStatus.Text = ""
            gNrOfRows = 0
        End If


        If forcestamp Then
            If leadingchar Then
                ' The "##" prefix marks lines forced through LogPrintWithStamp, so they stand out
                ' in the log.
                If gLogtoFile Then logWriter.Write("##")
                TextStatus.AppendText("##")
            End If

            LogTimeStamp2()
        Else
            ' Clearing the flag after stamping means the remaining lines of the same block print
            ' without a stamp.
            If gTextAdjusted Then
                LogTimeStamp2()
                gTextAdjusted = False
            End If

        End If

        gNrOfRows = gNrOfRows + 1

        TextStatus.AppendText(mess & vbCrLf)
        If gLogtoFile Then
            logWriter.WriteLine(mess)
            logWriter.Flush()
        End If

    End Sub


    Private Sub LogPrint(ByVal mess As String)
        LogPrintWork(mess, False, False)
    End Sub

    ''' <summary>
    ''' Always stamps with the "##" marker, even in the middle of a block.
    ''' </summary>
    Private Sub LogPrintWithStamp(ByVal mess As String)
        LogPrintWork(mess, True, True)
    End Sub

    ''' <summary>
    ''' Called before some log lines but has an empty body, so it adds nothing to the output.
    ''' </summary>
    Private Sub LogTimeStamp()


    End Sub

    ''' <summary>
    ''' Builds a session id by keeping only the ASCII digits of the date's culture-dependent
    ''' ToString text, with "S" in front. Separators, spaces and AM/PM letters are dropped. For
    ''' example, text containing "07:05 PM" contributes "0705".
    ''' </summary>
    Private Function ConvToSessionIdString(ByVal indate As Date) As String

        Dim innstring, outstring As String
        Dim ch As Char

        innstring = indate.ToString()


        outstring = "S"
        For Each ch In innstring

            If ch >= "0" And ch <= "9" Then
                outstring = outstring & ch
            End If

        Next

        Return (outstring)


    End Function

    ''' <summary>
    ''' The session id comes from gSessionStart, so it stays the same for the whole run, while the
    ''' "Now:" part changes on each call.
    ''' </summary>
    Private Sub LogTimeStamp2()
        Dim moment As Date
        moment = Now

        TextStatus.AppendText("Session: " & ConvToSessionIdString(gSessionStart) & " Now: " & moment & " -- ")

        If gLogtoFile Then
            logWriter.Write("Session: " & ConvToSessionIdString(gSessionStart) & " Now: " & moment & " -- ")
            logWriter.Flush()
        End If


    End Sub

    ''' <summary>
    ''' Opens or closes the line when the Active box changes. When it resets the box after a
    ''' failure, the handler runs again nested. triedToOpenLine tells the run that really tried to
    ''' open the line apart from such nested runs.
    ''' </summary>
    Private Sub CheckActive_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CheckActive.CheckStateChanged

        Dim messagereply As String

        Dim triedToOpenLine As Boolean = False


        ' Skips the work while the form is still being initialized and boxes are being set in
        ' code.
        If IsInitializing Then
            Exit Sub
        End If

        If CheckActive.CheckState = System.Windows.Forms.CheckState.Unchecked Then
            ' The phone is closed before the line, because it belongs to the line that is being
            ' closed.
            If etLine1.DeviceActive Then
                If etPhone1.DeviceActive Then
                    LogPrint("etPhone1.DeviceActive = False")
                    etPhone1.DeviceActive = False
                    ' Failure is detected by reading DeviceActive back after setting it, not by a
                    ' return value.
                    If etPhone1.DeviceActive Then
                        LogPrint("	Error = " & etPhone1.ErrorText)
                    End If
                End If
                LogPrint("etLine1.DeviceActive = False")
                etLine1.DeviceActive = False
                If etLine1.DeviceActive Then
                    LogPrint("	Error = " & etLine1.ErrorText)
                    ' Re-checking the box fires this handler again with Checked. The line is still
                    ' active, so that nested run opens nothing.
                    CheckActive.CheckState = System.Windows.Forms.CheckState.Checked
                Else
                    CommandDial.Enabled = False
                    CommandDialtone.Enabled = False
                End If
            End If
        Else
            If etLine1.DeviceActive = False Then
                triedToOpenLine = True
                ' Controls are enabled up front. The modem fallback below disables them again if
                ' the line turns out to be a data-only device.
                CommandAnswer.Enabled = True
                CommandHangup.Enabled = False
                CommandDialtone.Enabled = True
                CheckPlayOnConnect.Enabled = True
                TextWaveFile.Enabled = True
                CheckLoop.Enabled = True

                CheckPhone.Enabled = True
                PictureHandsetOnHook.Enabled = True
                PictureHandsetOffHook.Enabled = True
                FrameSpeakerphone.Enabled = True
                OptionSPOffHook.Enabled = True
                OptionSPOnHook.Enabled = True
                LabelSPVolume.Enabled = True
                LabelSPGain.Enabled = True

                TextSPVolume.Enabled = True
                TextSPGain.Enabled = True
                CommandSPVolumeApply.Enabled = True
                CommandSPGainApply.Enabled = True

                LabelRecord.Enabled = True
                CommandRecord.Enabled = True
                LogPrint("etLine1.DeviceActive = True" & ". etLine1.Device = " & TAPIDevice.SelectedItem)
                etLine1.DeviceActive = True
                ' This one error number gets a message box as well as the log entry.
                If etLine1.ErrorNumber = -988 Then
                    MsgBox("Error opening line device: " & etLine1.ErrorText & vbCrLf & vbCrLf & "See the help topic:" & vbCrLf & vbCrLf & vbTab & "Why Serial Numbers Are Important")
                End If
                ' This specific error together with a TSP name containing "Modem"
                ' (case-insensitive compare) triggers a retry with no privileges. That allows
                ' dialing only, so every voice-related control is disabled first.
                If etLine1.DeviceActive = False And etLine1.ErrorNumber = &H8000002F And InStr(1, etLine1.TAPITSP, "Modem", 1) > 0 Then
                    CommandAnswer.Enabled = False
                    CommandDialtone.Enabled = False
                    CheckPlayOnConnect.Enabled = False
                    TextWaveFile.Enabled = False
                    CheckLoop.Enabled = False
                    CheckPhone.Enabled = False
                    PictureHandsetOnHook.Enabled = False
                    PictureHandsetOffHook.Enabled = False
                    FrameSpeakerphone.Enabled = False
                    OptionSPOffHook.Enabled = False
                    OptionSPOnHook.Enabled = False
                    LabelSPVolume.Enabled = False
                    LabelSPGain.Enabled = False

                    TextSPVolume.Enabled = False
                    TextSPGain.Enabled = False
                    CommandSPVolumeApply.Enabled = False
                    CommandSPGainApply.Enabled = False

                    LabelRecord.Enabled = False
                    CommandRecord.Enabled = False
                    ' PrivilegeNone must be set before the second activation so the line opens in
                    ' the reduced mode.
                    etLine1.PrivilegeNone = True
                    etLine1.DeviceActive = True
                    MsgBox("TeleTools has detected that your device is a (" & etLine1.DeviceName & ") DATA modem and therefore has no voice capabilities." & vbCrLf & vbCrLf & "TeleTools will now force a compatibility mode in order to allow you to  continue while greying out options your modem may not support." & vbCrLf & vbCrLf & "This device will be able to:" & vbCrLf & vbCrLf & vbTab & "DIAL" & vbCrLf & vbCrLf & "If you think you have a voice modem, expected more functionality, or other programs provide more functionality with this modem, see the topic 'Working with Modems' in the Appendix of the TeleTools help file.")

                End If

                ' Reached by both a normal open and the fallback reopen.
                If etLine1.DeviceActive Then
                    CommandDial.Enabled = True
                    If CheckPhone.CheckState = System.Windows.Forms.CheckState.Checked Then
                        etPhone1.DeviceActive = True
                        If etPhone1.DeviceActive = False Then
                            LogPrint("	Error = " & etPhone1.ErrorText)
                        End If
                    End If

                    ' The TSP name test turns etPlay1 volume control off for drivers whose name
                    ' matches this string.
                    If InStr(1, etLine1.TAPITSP, "Universal Modem Driver", 1) > 0 Then
                        'go ahead and disable play
                        etPlay1.VolumeEnabled = False
                    Else
                        etPlay1.VolumeEnabled = True
                    End If

                Else
                    LogPrint("	Error = " & etLine1.ErrorText)
                    ' Unchecking fires the handler nested. The line is inactive, so it only
                    ' refreshes the display, and the startup test below is left to this outer run.
                    CheckActive.CheckState = System.Windows.Forms.CheckState.Unchecked
                End If


            End If


        End If

        ' Runs on every path and overrides the wave controls enabled earlier, based on what the
        ' line actually reports.
        If etLine1.WavePlayAvailable Then
            CheckPlayOnConnect.Enabled = True
            TextWaveFile.Enabled = True
            CheckLoop.Enabled = True
        Else
            CheckPlayOnConnect.Enabled = False
            TextWaveFile.Enabled = False
            CheckLoop.Enabled = False
        End If

        ' This refresh runs before the phone box is set below, so that change refreshes the
        ' display again through its own handler.
        UpdatePhoneDisplay()

        ' For these two AboutLevel values, the phone box follows phone availability. Changing it
        ' fires CheckPhone_CheckStateChanged, which opens or closes the phone.
        If etPhone1.AboutLevel = "Professional" Or etPhone1.AboutLevel = "Enterprise" Then
            If etLine1.PhoneAvailable Then
                CheckPhone.CheckState = System.Windows.Forms.CheckState.Checked
            Else
                CheckPhone.CheckState = System.Windows.Forms.CheckState.Unchecked
            End If
        End If

        AdjustTextStatus()

        ' Startup check: on the first attempt to open the line, the app reports failure and shuts
        ' down if the line did not come up or the device is not SelectedTAPIDevice.
        If triedToOpenLine And startuptest = True And (TAPIDevice.SelectedItem <> SelectedTAPIDevice Or CheckActive.CheckState = System.Windows.Forms.CheckState.Unchecked Or etLine1.DeviceActive = False) Then

            SendPyMessage(textPyIP.Text, Convert.ToInt32(textPyPort.Text), "CTI_NOTACTIVE: " & SelectedTAPIDevice + vbCrLf, False, messagereply)
            LogPrint("Sent to Pyramid [CTI_NOTACTIVE: " & SelectedTAPIDevice & "]")
            MsgBox(Now() & ": Det gick inte att aktivera " & SelectedTAPIDevice, vbOKOnly, "Pyramid CTI")
            LogPrint(Now() & ": Det gick inte att aktivera " & SelectedTAPIDevice)
            AdjustTextStatus()

            ' doask is False only while Close runs, then is restored.
            doask = False
            Me.Close()
            doask = True

        End If

        ' This is cleared by the run that tried to open the line, so the check above can only succeed
        ' on the first open; a nested run from unchecking the box leaves it to the outer run.
        If triedToOpenLine Then startuptest = False

    End Sub

    ''' <summary>
    ''' Guarded by gbInitialized rather than IsInitializing. It only mirrors the box into etPlay1's
    ''' loop setting.
    ''' </summary>
    Private Sub CheckLoop_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CheckLoop.CheckStateChanged

        If gbInitialized = False Then
            Exit Sub
        End If

        If CheckLoop.CheckState = System.Windows.Forms.CheckState.Checked Then
            etPlay1.DeviceLoop = True
        Else
            etPlay1.DeviceLoop = False
        End If

    End Sub

    ''' <summary>
    ''' Opens or closes the phone device. On failure it resets the box to match the device, which
    ''' runs this handler again nested. That nested run is harmless because the device state already
    ''' matches the box.
    ''' </summary>
    Private Sub CheckPhone_CheckStateChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CheckPhone.CheckStateChanged

        If IsInitializing Then
            Exit Sub
        End If

        If CheckPhone.CheckState = System.Windows.Forms.CheckState.Unchecked Then
            If etPhone1.DeviceActive Then
                LogPrint("etPhone1.DeviceActive = False" & vbCrLf)
                etPhone1.DeviceActive = False
                If etPhone1.DeviceActive Then
                    LogPrint("	Error = " & etPhone1.ErrorText)
                    CheckPhone.CheckState = System.Windows.Forms.CheckState.Checked
                End If
            End If
        Else
            ' The phone is only opened while the line is active. Checking the box with the line
            ' closed just records the choice, and CheckActive opens the phone later.
            If etLine1.DeviceActive And etPhone1.DeviceActive = False Then
                LogPrint("etPhone1.DeviceActive = True")
                etPhone1.DeviceActive = True
                If etPhone1.DeviceActive = False Then
                    LogPrint("	Error = " & etPhone1.ErrorText)
                    CheckPhone.CheckState = System.Windows.Forms.CheckState.Unchecked
                End If
            End If

        End If

        UpdatePhoneDisplay()

    End Sub

    ''' <summary>
    ''' Changing the selected device first unchecks Active, so the old line is closed through
    ''' CheckActive_CheckStateChanged before DeviceID changes.
    ''' </summary>
    Private Sub ComboDevice_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles TAPIDevice.SelectedIndexChanged


        If IsInitializing Then
            Exit Sub
        End If

        If etLine1.DeviceActive Then
            CheckActive.CheckState = System.Windows.Forms.CheckState.Unchecked
        End If

        LogPrint("etLine1.DeviceID = " & Str(TAPIDevice.SelectedIndex) & " : " & TAPIDevice.SelectedItem)
        ' The list index is used directly as the line device id, so the list order must match the
        ' device numbering.
        etLine1.DeviceID = TAPIDevice.SelectedIndex()
        If Not etLine1.ErrorNumber = 0 Then
            LogPrint("	Error = " & etLine1.ErrorText)
        Else

            ' Monitor and owner privileges are requested only when selecting the device reported
            ' no error.
            etLine1.PrivilegeMonitor = True
            etLine1.PrivilegeOwner = True

        End If

    End Sub

    ''' <summary>
    ''' CallAnswer returns success, so errors are logged from ErrorText on a False result.
    ''' </summary>
    Private Sub CommandAnswer_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CommandAnswer.Click

        LogPrint("Answering")
        If Not etLine1.CallAnswer() Then
            LogPrint("	Error = " & etLine1.ErrorText)
        End If
    End Sub

    ''' <summary>
    ''' Dials the number typed in the box. On success it swaps Dial and Dialtone for Hangup. On
    ''' failure it stops the answering timer and silence monitoring and hangs up to clear any
    ''' partial call.
    ''' </summary>
    Private Sub CommandDial_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CommandDial.Click

        State = "Dial"

        etLine1.CallPhoneNumber = TextNumberToDial.Text
        LogTimeStamp()
        LogPrint("Dialing [" & TextNumberToDial.Text & "]")
        If etLine1.CallDial() Then
            CommandDial.Enabled = False
            CommandDialtone.Enabled = False
            CommandHangup.Enabled = True

        Else

            TimerAutomatedAnsweringDevice.Enabled = False
            etLine1.CallMonitorSilenceActive = False
            LogPrint("	Error = " & etLine1.ErrorText)
            etLine1.CallHangup()
        End If
        AdjustTextStatus()

    End Sub

    ''' <summary>
    ''' Dials "W;". In the TAPI dialable-address format W waits for dial tone and ; marks the number
    ''' as incomplete, so this checks for a dial tone without placing a call.
    ''' </summary>
    Private Sub CommandDialtone_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CommandDialtone.Click

        State = "Dialtone test"

        etLine1.CallPhoneNumber = "W;"
        LogPrint("Testing for dialtone")
        ' With no privileges and media mode value 16, the test is skipped and only logged.
        If etLine1.PrivilegeNone And etLine1.DeviceMediaModesActive = 16 Then
            LogPrint("	This will not work because this device is not be 100% TAPI compliant")
        Else
            If Not etLine1.CallDial() Then
                LogPrint("	Error = " & etLine1.ErrorText)
            End If
        End If
        AdjustTextStatus()

    End Sub

    ''' <summary>
    ''' Stops playback and recording before the hang-up, so media devices are closed while the call
    ''' still exists. Also used by etLine1_OnBusy.
    ''' </summary>
    Private Sub CommandHangup_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CommandHangup.Click

        LogPrint("Hangup")

        If etPlay1.DeviceActive Then
            etPlay1.DeviceActive = False
            If etPlay1.DeviceActive Then
                LogPrint("	Error = " & etPlay1.ErrorText)
            End If
        End If
        If etRecord1.DeviceActive Then
            etRecord1.DeviceActive = False
            If etRecord1.DeviceActive Then
                LogPrint("	Error = " & etRecord1.ErrorText)
            End If
        End If
        CommandRecord.Enabled = False
        TimerAutomatedAnsweringDevice.Enabled = False
        If etLine1.CallMonitorSilenceActive Then
            etLine1.CallMonitorSilenceActive = False
        End If
        If Not etLine1.CallHangup Then
            LogPrint("	Error = " & etLine1.ErrorText)
        End If
        AdjustTextStatus()

    End Sub

    'CommandRecord
    Private Sub CommandRecord_MouseDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles CommandRecord.MouseDown

        ' MouseButtons.Left is &H100000, so integer division gives 1 for the left button.
        ' Likewise, Keys.Shift is &H10000, so Shift gives 1, Control 2 and Alt 4.
        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Single = VB6.PixelsToTwipsX(eventArgs.X)
        Dim Y As Single = VB6.PixelsToTwipsY(eventArgs.Y)

        ' The recording format follows the TSP: a name containing this string selects the matching
        ' PCM variant, and any other name gets plain PCM.
        If InStr(1, etLine1.TAPITSP, "Dialogic", 1) > 0 Then
            etRecord1.SourceFormatID = etTT37.TxWAVFORMATS.wfDIALOGICPCM
        Else
            etRecord1.SourceFormatID = etTT37.TxWAVFORMATS.wfPCM
        End If

        ' Press-and-hold recording: recording starts on mouse down and stops on mouse up. The file
        ' path is four folders above the application path.
        etRecord1.SourceFileName = VB6.GetPath & "\..\..\..\..\wav\temp.wav"
        LogPrint("Recording wave file [" & etRecord1.SourceFileName & "]")
        etRecord1.DeviceID = etLine1.WaveRecordID
        etRecord1.DeviceActive = True
        If Not etRecord1.DeviceActive Then
            LogPrint("	Error = " & etRecord1.ErrorText)
        End If

        AdjustTextStatus()

    End Sub

    ''' <summary>
    ''' On release, stops recording and plays the same file back through the line's wave play
    ''' device. Nothing happens if recording never started.
    ''' </summary>
    Private Sub CommandRecord_MouseUp(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.MouseEventArgs) Handles CommandRecord.MouseUp

        Dim Button As Short = eventArgs.Button \ &H100000
        Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
        Dim X As Single = VB6.PixelsToTwipsX(eventArgs.X)
        Dim Y As Single = VB6.PixelsToTwipsY(eventArgs.Y)

        If etRecord1.DeviceActive Then
            LogPrint("Stop recording wave file [" & etRecord1.SourceFileName & "]")
            etRecord1.DeviceActive = False
            If etRecord1.DeviceActive Then
                LogPrint("	Error = " & etRecord1.ErrorText)
            Else
                ' Any current playback is stopped first, so etPlay1 can take the new file and
                ' device id.
                If etPlay1.DeviceActive Then
                    etPlay1.DeviceActive = False
                End If

                LogPrint("Playing wave file [" & etRecord1.SourceFileName & "]")
                etPlay1.SourceFileName = etRecord1.SourceFileName
                etPlay1.DeviceID = etLine1.WavePlayID
                etPlay1.DeviceActive = True
                If Not etPlay1.DeviceActive Then
                    LogPrint("	Error = " & etPlay1.ErrorText)
                End If
            End If
        End If
        AdjustTextStatus()

    End Sub

    ''' <summary>
    ''' Val reads the leading number of the text and gives 0 for non-numeric input. After DoEvents
    ''' the box is refilled with the value the device reports back.
    ''' </summary>
    Private Sub CommandSPGainApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CommandSPGainApply.Click

        etPhone1.SpeakerphoneGain = Val(TextSPGain.Text)
        System.Windows.Forms.Application.DoEvents()
        TextSPGain.Text = Str(etPhone1.SpeakerphoneGain)

    End Sub

    Private Sub CommandSPVolumeApply_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CommandSPVolumeApply.Click

        etPhone1.SpeakerphoneVolume = Val(TextSPVolume.Text)
        System.Windows.Forms.Application.DoEvents()
        TextSPVolume.Text = Str(etPhone1.SpeakerphoneVolume)

    End Sub


    ''' <summary>
    ''' Treats a busy signal like a user hang-up by calling the Hangup click handler directly.
    ''' </summary>
    Private Sub etLine1_OnBusy(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnBusyEvent) Handles etLine1.OnBusy
        LogPrint("etLine1.OnBusy")
        CommandHangup_Click(CommandHangup, New System.EventArgs())
        AdjustTextStatus()

    End Sub

    Private Sub etLine1_OnCallBegin(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnCallBeginEvent) Handles etLine1.OnCallBegin
        ' Clearing gOnOffering here means caller-id events that arrive after the call begins are
        ' not forwarded by etLine1_OnCallerID.
        gOnOffering = False

        LogPrint("etLine1.OnCallBegin")
        LogPrint("	CallerIDName = " & etLine1.CallCallerIDName)
        LogPrint("	CallerIDNumber = " & etLine1.CallCallerIDNumber)
        LogPrint("	_ConnectedIDName = " & etLine1.CallConnectedIDName)
        LogPrint("	_ConnectedIDNumber = " & etLine1.CallConnectedIDNumber)
        LogPrint("	_RedirectingIDName = " & etLine1.CallRedirectingIDName)
        LogPrint("	_RedirectingIDNumber = " & etLine1.CallRedirectingIDNumber)
        LogPrint("	_RedirectionIDName = " & etLine1.CallRedirectionIDName)
        LogPrint("	_RedirectionIDNumber = " & etLine1.CallRedirectionIDNumber)
        AdjustTextStatus()

    End Sub

    Private Sub etLine1_OnCalledID(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnCalledIDEvent) Handles etLine1.OnCalledID

        LogPrint("etLine1.OnCalledID")
        LogPrint("	CalledIDName = " & etLine1.CallCalledIDName)
        LogPrint("	CalledIDNumber = " & etLine1.CallCalledIDNumber)
        LogPrint("	CallerIDName = " & etLine1.CallCallerIDName)
        LogPrint("	CallerIDNumber = " & etLine1.CallCallerIDNumber)
        LogPrint("	_ConnectedIDName = " & etLine1.CallConnectedIDName)
        LogPrint("	_ConnectedIDNumber = " & etLine1.CallConnectedIDNumber)
        LogPrint("	_RedirectingIDName = " & etLine1.CallRedirectingIDName)
        LogPrint("	_RedirectingIDNumber = " & etLine1.CallRedirectingIDNumber)
        LogPrint("	_RedirectionIDName = " & etLine1.CallRedirectionIDName)
        LogPrint("	_RedirectionIDNumber = " & etLine1.CallRedirectionIDNumber)
        AdjustTextStatus()

    End Sub

    ''' <summary>
    ''' Dial is re-enabled when the call ends. Hangup and Dialtone are left as they are.
    ''' </summary>
    Private Sub etLine1_OnCallEnd(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnCallEndEvent) Handles etLine1.OnCallEnd

        LogPrint("etLine1.OnCallEnd")
        CommandDial.Enabled = True
        AdjustTextStatus()


    End Sub


    ''' <summary>
    ''' Logs caller-id data only when the TAPI box is checked. It forwards the number only while
    ''' gOnOffering is still True and the type is "Typ 1", and only if the Pyramid box is checked;
    ''' otherwise the message is just logged.
    ''' </summary>
    Private Sub etLine1_OnCallerID(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnCallerIDEvent) Handles etLine1.OnCallerID


        Dim PyAnswer As String
        Dim strCallerNumber As String


        If CheckTAPI.Checked = False Then
            Exit Sub
        End If


        LogTimeStamp()
        LogPrint("etLine1.OnCallerID")
        LogPrint("	CallerIDName = " & etLine1.CallCallerIDName)
        LogPrint("	CallerIDNumber = " & etLine1.CallCallerIDNumber)
        LogPrint("	_ConnectedIDName = " & etLine1.CallConnectedIDName)
        LogPrint("	_ConnectedIDNumber = " & etLine1.CallConnectedIDNumber)
        LogPrint("	_RedirectingIDName = " & etLine1.CallRedirectingIDName)
        LogPrint("	_RedirectingIDNumber = " & etLine1.CallRedirectingIDNumber)
        LogPrint("	_RedirectionIDName = " & etLine1.CallRedirectionIDName)
        LogPrint("	_RedirectionIDNumber = " & etLine1.CallRedirectionIDNumber)
        AdjustTextStatus()

        If gOnOffering = True And Typ.SelectedItem = "Typ 1" Then
            strCallerNumber = etLine1.CallCallerIDNumber

            TextBox1.Text = strCallerNumber
            LogTimeStamp()
            If CheckPyramid.Checked = True Then
                ' The counter counts only messages actually sent.
                gInCounter = gInCounter + 1
                SendPyMessage(textPyIP.Text, Convert.ToInt32(textPyPort.Text), "CTI_RECV:" & strCallerNumber + vbCrLf, False, PyAnswer)
                LogPrintWithStamp("Incounter: " & gInCounter & ". Sent to Pyramid [CTI_RECV:" & strCallerNumber & "] answer: " & PyAnswer)
            Else
                LogPrintWithStamp("Message for Pyramid (disabled) [CTI_RECV:" & strCallerNumber & "]")

            End If

            AdjustTextStatus()


        End If

    End Sub

    ''' <summary>
    ''' Returns True as soon as one character is a digit. Char.IsDigit also accepts non-ASCII
    ''' Unicode digits, so "anonymous" gives False and "+1" gives True.
    ''' </summary>
    Private Function IsValidPhoneNumber(ByVal callernumber As String) As Boolean

        Dim ch As Char

        For Each ch In callernumber
            If Char.IsDigit(ch) Then
                Return True
            End If
        Next

        Return False


    End Function

    ''' <summary>
    ''' Counts only ASCII digits and treats five or more as external, logging the result. For
    ''' example, "12-34" has 4 digits and gives False, while "0812345" gives True.
    ''' </summary>
    Private Function IsValidExternalNumber(ByVal innumber As String) As Boolean

        Dim ch As Char
        Dim nrchars As Integer
        nrchars = 0
        Dim nrdigits As Integer
        nrdigits = 0

        For Each ch In innumber
            nrchars = nrchars + 1
            If ch >= "0" And ch <= "9" Then
                nrdigits = nrdigits + 1
            End If
        Next

        If nrdigits >= 5 Then
            LogPrint(innumber & " assumed to be external")
            Return True
        Else
            Return False
        End If


    End Function
End Class
