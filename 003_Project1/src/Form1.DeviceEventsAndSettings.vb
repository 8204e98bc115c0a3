' Connects the telephony control's line, phone, playback and record events to the form's logging,
' buttons and a TCP link to a remote peer, and loads and saves the form's settings in the current
' user's registry. When a call is offered, OnOffering sets gOnOffering. Later, either OnConnected
' or OnConnectedID picks a number, shows it in TextBox1 and sends "CTI_RECV:" plus the number
' through pytcp.PyTCP.SendPyMessage; the Typ selection decides which of the two does this.
' OnConnected also starts silence monitoring with a timestamp in gdtConnected, which OnSilence
' uses to tell a human from an answering machine. LoadFromRegistry fills the Reg* fields that
' CompareValues checks against on close, before SaveToRegistry is offered.
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Imports System.IO
Imports Microsoft.Win32

Partial Friend Class Form1
	Inherits System.Windows.Forms.Form
	
	
	''' <summary>
	''' Runs when the line connects, but only if CheckTAPI is ticked. It logs every caller,
	''' connected and redirection ID, then arms answering-device detection and plays the wave file
	''' if chosen. It also turns on digit monitoring and the record button. For every Typ except
	''' "Typ 3", it picks the number to forward to the remote peer.
	''' </summary>
	Private Sub etLine1_OnConnected(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnConnectedEvent) Handles etLine1.OnConnected
        Dim messagereply As String = Nothing
        If CheckTAPI.Checked = False Then
            Exit Sub
        End If

        LogPrint("etLine1.OnConnected")
        LogPrint(vbTab & "CallerIDName = " & etLine1.CallCallerIDName)
        LogPrint(vbTab & "CallerIDNumber = " & etLine1.CallCallerIDNumber)
        LogPrint(vbTab & "_ConnectedIDName = " & etLine1.CallConnectedIDName)
        LogPrint(vbTab & "_ConnectedIDNumber = " & etLine1.CallConnectedIDNumber)
        LogPrint(vbTab & "_RedirectingIDName = " & etLine1.CallRedirectingIDName)
        LogPrint(vbTab & "_RedirectingIDNumber = " & etLine1.CallRedirectingIDNumber)
        LogPrint(vbTab & "_RedirectionIDName = " & etLine1.CallRedirectionIDName)
        LogPrint(vbTab & "_RedirectionIDNumber = " & etLine1.CallRedirectionIDNumber)

        AdjustTextStatus()
		
        ' Detection needs three things: AboutLevel is one of the three listed strings, CallOrigin
        ' is 1, and bit 0x4000 is set in the address call features.
        If etLine1.AboutLevel = "Standard" Or etLine1.AboutLevel = "Professional" Or etLine1.AboutLevel = "Enterprise" Then
            If etLine1.CallOrigin = 1 And (etLine1.AddressCapabilitiesCallFeatures And 16384) <> 0 Then
                LogPrint(vbTab & "Check for automated device")
                LogPrint(vbTab & vbTab & "etLine1.CallMonitorSilenceActive = True")
                TimerAutomatedAnsweringDevice.Enabled = True
                ' OnSilence later subtracts this timestamp from the time silence is reported. It
                ' must be set before monitoring starts so the elapsed time is measured from the
                ' connect.
                gdtConnected = VB.DateAndTime.Now
                etLine1.CallMonitorSilenceDuration = 1500
                etLine1.CallMonitorSilenceActive = True
                ' Reading the property back after setting it shows whether the control accepted
                ' the request; if it stays False, ErrorText explains why.
                If etLine1.CallMonitorSilenceActive = False Then
                    LogPrint(vbTab & vbTab & "Error = " & etLine1.ErrorText)
                End If
            End If
        End If
		
		CommandAnswer.Enabled = False
		CommandHangup.Enabled = True
		
		If CheckPlayOnConnect.CheckState = System.Windows.Forms.CheckState.Checked Then
			If etLine1.WavePlayAvailable = False Then
				LogPrint(vbTab & "etLine1.WavePlayAvailable = False")
			Else
				LogPrint(vbTab & "Playing wave file [" & TextWaveFile.Text & "]")
				' The playback device must be set to the line's wave-out ID before activation, so
				' the audio goes onto the call.
				etPlay1.DeviceID = etLine1.WavePlayID
				etPlay1.SourceFileName = TextWaveFile.Text
				' The CheckLoop handler is called directly so the loop checkbox's current state is
				' applied to playback before DeviceActive starts it.
				CheckLoop_CheckStateChanged(CheckLoop, New System.EventArgs())
				etPlay1.DeviceActive = True
				If etPlay1.DeviceActive = False Then
					LogPrint(vbTab & vbTab & "Error = " & etPlay1.ErrorText)
				End If
			End If
		End If
		
		' Digit monitoring is requested only when bit 0x1000 of the address call features is set;
		' otherwise OnDigitReceived is not expected for this call.
		If (etLine1.AddressCapabilitiesCallFeatures And 4096) <> 0 Then
			etLine1.CallMonitorDigitsActive = True
		End If
		
		If etLine1.WaveRecordAvailable = True Then
			CommandRecord.Enabled = True
		Else
			CommandRecord.Enabled = False
        End If

        Dim telnr As String

        ' "Typ 3" calls are handled in OnConnectedID instead. Because the operator is And, not
        ' AndAlso, both operands are always evaluated.
        If gOnOffering And (Typ.SelectedItem <> "Typ 3") Then
            ' Number priority: a valid external caller ID, then a valid external redirection ID,
            ' then any valid caller ID. If none qualifies, the sub exits before TextBox1, the send
            ' and the final AdjustTextStatus.
            If IsValidExternalNumber(etLine1.CallCallerIDNumber) Then
                telnr = etLine1.CallCallerIDNumber
            Else
                If IsValidExternalNumber(etLine1.CallRedirectionIDNumber) Then
                    telnr = etLine1.CallRedirectionIDNumber
                Else
                    If IsValidPhoneNumber(etLine1.CallCallerIDNumber) Then
                        telnr = etLine1.CallCallerIDNumber
                    Else
                        Exit Sub
                    End If
                End If
            End If

            TextBox1.Text = telnr

            LogTimeStamp()

            ' gInCounter counts only messages actually sent. Convert.ToInt32 throws if textPyPort
            ' does not hold an integer. For example, number 12345 is sent as "CTI_RECV:12345"
            ' followed by CR LF, and the peer's reply comes back in messagereply for the log.
            If CheckPyramid.Checked = True Then
                gInCounter = gInCounter + 1
                pytcp.PyTCP.SendPyMessage(textPyIP.Text, System.Convert.ToInt32(textPyPort.Text), "CTI_RECV:" & telnr & vbCrLf, False, messagereply)
                LogPrintWithStamp("Incounter: " & gInCounter & ". Sent to Pyramid [CTI_RECV:" & telnr & "] answer: " & messagereply)
            Else
                LogPrintWithStamp("Message for Pyramid (disabled) [CTI_RECV:" & telnr & "]")
            End If
            AdjustTextStatus()
        End If

    End Sub
	
    Private Sub etLine1_xxxOnConnectedID(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnConnectedIDEvent)
        Dim messagereply As String

        LogPrint("etLine1.OnConnectedID")
        LogPrint(vbTab & "ConnectedIDName = " & etLine1.CallConnectedIDName)
        LogPrint(vbTab & "ConnectedIDNumber = " & etLine1.CallConnectedIDNumber)

        Dim telnr As String

        telnr = etLine1.CallConnectedIDNumber

        If gOnOffering And (Typ.SelectedItem = "Typ 3") Then
            TextBox1.Text = telnr

            LogTimeStamp()

            If CheckPyramid.Checked = True Then
                gInCounter = gInCounter + 1
                pytcp.PyTCP.SendPyMessage(textPyIP.Text, System.Convert.ToInt32(textPyPort.Text), "CTI_RECV:" & telnr & vbCrLf, False, messagereply)
                LogPrintWithStamp("Incounter: " & gInCounter & ". Sent to Pyramid [CTI_RECV:" & telnr & "] answer: " & messagereply)
            Else
                LogPrintWithStamp("Message for Pyramid (disabled) [CTI_RECV:" & telnr & "]")
            End If
        End If
		
		AdjustTextStatus()
	End Sub

    ''' <summary>
    ''' The "Typ 3" counterpart of the forwarding in OnConnected. It uses the connected ID, which is
    ''' forwarded only when IsValidExternalNumber accepts it. It has no fallback to other IDs, and
    ''' AdjustTextStatus runs whatever the outcome.
    ''' </summary>
    Private Sub etLine1_OnConnectedID(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnConnectedIDEvent) Handles etLine1.OnConnectedID
        Dim messagereply As String

        LogPrint("etLine1.OnConnectedID")
        LogPrint(vbTab & "ConnectedIDName = " & etLine1.CallConnectedIDName)
        LogPrint(vbTab & "ConnectedIDNumber = " & etLine1.CallConnectedIDNumber)

        If gOnOffering And (Typ.SelectedItem = "Typ 3") Then
            If IsValidExternalNumber(etLine1.CallConnectedIDNumber) Then
                Dim telnr As String
                telnr = etLine1.CallConnectedIDNumber

                TextBox1.Text = telnr

                LogTimeStamp()

                If CheckPyramid.Checked = True Then
                    gInCounter = gInCounter + 1
                    pytcp.PyTCP.SendPyMessage(textPyIP.Text, System.Convert.ToInt32(textPyPort.Text), "CTI_RECV:" & telnr & vbCrLf, False, messagereply)
                    LogPrintWithStamp("Incounter: " & gInCounter & ". Sent to Pyramid [CTI_RECV:" & telnr & "] answer: " & messagereply)
                Else
                    LogPrintWithStamp("Message for Pyramid (disabled) [CTI_RECV:" & telnr & "]")
                End If
            End If
        End If

        AdjustTextStatus()
    End Sub

	Private Sub etLine1_OnDialing(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnDialingEvent) Handles etLine1.OnDialing
		LogPrint("etLine1.OnDialing")
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etLine1_OnDialtone(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnDialtoneEvent) Handles etLine1.OnDialtone
		
	End Sub
	
	''' <summary>
	''' e.digit is a character code, which Chr turns into the character that is both logged and used
	''' as the file name.
	''' </summary>
	Private Sub etLine1_OnDigitReceived(ByVal sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnDigitReceivedEvent) Handles etLine1.OnDigitReceived
		LogPrint("etLine1.OnDigitReceived [" & VB.Chr(e.digit) & "]")
		
		' Any playback in progress is stopped first, so each key press replaces the current prompt
		' instead of queuing behind it.
		If etPlay1.DeviceActive = True Then
			etPlay1.DeviceActive = False
		End If
		
		If etLine1.WavePlayAvailable = True Then
			' Unchecking CheckLoop makes the digit's file play once, even if looping was on for
			' the connect prompt.
			CheckLoop.CheckState = System.Windows.Forms.CheckState.Unchecked
			etPlay1.DeviceID = etLine1.WavePlayID
			' The path goes four directories up from the application path into "wav". For example,
			' the digit '5' (code 53) plays the file named "5", with no extension added.
			etPlay1.SourceFileName = VB6.GetPath & "\..\..\..\..\wav\" & VB.Chr(e.digit)
			LogPrint(vbTab & "Playing wave file [" & etPlay1.SourceFileName & "]")
			etPlay1.DeviceActive = True
			If etPlay1.DeviceActive = False Then
				LogPrint(vbTab & vbTab & "Error = " & etPlay1.ErrorText)
			End If
		End If
		
		AdjustTextStatus()
    End Sub

    ''' <summary>
    ''' Tears down a call in a fixed order: stop the automated-device timer and silence monitoring,
    ''' then playback and recording, and only then hang up. During "Dialtone test" it first logs
    ''' "Failure" for disconnect modes 4096 and 16384.
    ''' </summary>
    Private Sub etLine1_OnDisconnected(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnDisconnectedEvent) Handles etLine1.OnDisconnected
		Dim dohangup As Boolean = False

		If State = "Dialtone test" Then
			If etLine1.CallDisconnectMode = 4096 Or etLine1.CallDisconnectMode = 16384 Then
				LogPrint(vbTab & "Failure")
			End If
		End If

        LogPrint("etLine1.OnDisconnected")
		
		LogPrint(vbTab & "etLine1.CallDisconnectMode = " & etLine1.StringLINEDISCONNECTMODE(etLine1.CallDisconnectMode))
		
		' Only disconnect mode 1 leads to CallHangup. Every other mode leaves the call handle to
		' other code.
		If etLine1.CallDisconnectMode = 1 Then
			dohangup = True
			LogPrint(vbTab & "dohangup = True")
		Else
			dohangup = False
			LogPrint(vbTab & "dohangup = False")
		End If

        TimerAutomatedAnsweringDevice.Enabled = False

        If etLine1.CallMonitorSilenceActive = True Then
            etLine1.CallMonitorSilenceActive = False
        End If

		If etPlay1.DeviceActive = True Then
			etPlay1.DeviceActive = False
			' Checking DeviceActive again after setting it False tells a failed stop apart from a
			' successful one; only the failed stop logs ErrorText.
			If etPlay1.DeviceActive = True Then
				LogPrint(vbTab & "Error = " & etPlay1.ErrorText)
			End If
		End If

        If etRecord1.DeviceActive = True Then
            etRecord1.DeviceActive = False
            If etRecord1.DeviceActive = True Then
                LogPrint(vbTab & "Error = " & etRecord1.ErrorText)
            End If
        End If

        CommandRecord.Enabled = False

        ' Under "Typ 3" the call is never hung up here, even for mode 1.
        If dohangup And (Typ.SelectedItem <> "Typ 3") Then
            LogPrint(vbTab & "CallHangup")
            etLine1.CallHangup()
        End If

        AdjustTextStatus()
    End Sub
	
	Private Sub etLine1_OnError(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles etLine1.OnError
		LogPrint("etLine1.OnError")
		LogPrint(vbTab & "etLine1.ErrorText = " & etLine1.ErrorText)

        AdjustTextStatus()
    End Sub
	
	''' <summary>
	''' gOnOffering set here is the precondition both connect handlers test before forwarding a
	''' number. Nothing in this file clears it.
	''' </summary>
	Private Sub etLine1_OnOffering(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnOfferingEvent) Handles etLine1.OnOffering
		gOnOffering = True
		LogPrint("etLine1.OnOffering")
        LogPrint("Event translation rule " & Typ.SelectedItem)

        CommandAnswer.Enabled = True
		CommandDialtone.Enabled = False

        AdjustTextStatus()
	End Sub
	
	Private Sub etLine1_OnRedirectingID(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnRedirectingIDEvent) Handles etLine1.OnRedirectingID
		LogPrint("etLine1.OnRedirectingID")
		LogPrint(vbTab & "RedirectingIDName = " & etLine1.CallRedirectingIDName)
		LogPrint(vbTab & "RedirectingIDNumber = " & etLine1.CallRedirectingIDNumber)

        AdjustTextStatus()
    End Sub
	
	Private Sub etLine1_OnRedirectionID(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnRedirectionIDEvent) Handles etLine1.OnRedirectionID
		LogPrint("etLine1.OnRedirectionID")
		LogPrint(vbTab & "RedirectionIDName = " & etLine1.CallRedirectionIDName)
		LogPrint(vbTab & "RedirectionIDNumber = " & etLine1.CallRedirectionIDNumber)

        AdjustTextStatus()
    End Sub
	
	Private Sub etLine1_OnRing(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnRingEvent) Handles etLine1.OnRing
		LogPrint("etLine1.OnRing [" & Str(e.count) & ", " & Str(e.ringMode) & "]")
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etLine1_OnRingBack(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnRingBackEvent) Handles etLine1.OnRingBack
		LogPrint("etLine1.OnRingBack")
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etLine1_OnSilence(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnSilenceEvent) Handles etLine1.OnSilence
        LogPrint("etLine1.OnSilence")

        ' Only calls with CallOrigin 1 are judged, matching the condition under which OnConnected
        ' armed the timer and silence monitoring.
        If etLine1.CallOrigin = 1 Then
            Dim diff As Date
            Dim dtNow As Date

            ' I have a call to an automated device, turn timer off
            TimerAutomatedAnsweringDevice.Enabled = False
            etLine1.CallMonitorSilenceActive = False

            dtNow = VB.DateAndTime.Now
            ' Subtracting the two OLE Automation dates gives elapsed days, and FromOADate turns
            ' that back into a Date near 30 Dec 1899 for comparison. The threshold 0.000034722
            ' days × 86400 is about 3.0 seconds. For example, silence 2 s after connect gives
            ' 2/86400 ≈ 0.0000231 days, which is below the threshold, so the call is logged as
            ' likely a human.
            diff = System.DateTime.FromOADate(dtNow.ToOADate - gdtConnected.ToOADate)
            If diff < System.DateTime.FromOADate(0.000034722) Then
                LogPrint(vbTab & "Silence detected in less than 3 seconds")
                LogPrint(vbTab & vbTab & "Likely a human")
            Else
                LogPrint(vbTab & "Silence detected in greater than 3 seconds")
                LogPrint(vbTab & vbTab & "Likely an automated device")
            End If
        End If

        AdjustTextStatus()
    End Sub
	
	Private Sub etLine1_OnSpecialInfo(ByVal Sender As System.Object, ByVal e As AxetTT37.IetLineEvents_OnSpecialInfoEvent) Handles etLine1.OnSpecialInfo
		LogPrint("etLine1.OnSpecialInfo")
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etPhone1_OnDigitDown(ByVal Sender As System.Object, ByVal e As AxetTT37.IetPhoneEvents_OnDigitDownEvent) Handles etPhone1.OnDigitDown
		LogPrint("etPhone1.OnDigitDown [" & VB.Chr(e.digit) & "]")
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etPhone1_OnDigitUp(ByVal Sender As System.Object, ByVal e As AxetTT37.IetPhoneEvents_OnDigitUpEvent) Handles etPhone1.OnDigitUp
		LogPrint("etPhone1.OnDigitUp [" & VB.Chr(e.digit) & "]")
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etPhone1_OnError(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles etPhone1.OnError
		LogPrint("etPhone1.OnError")
		LogPrint(vbTab & "etPhone1.ErrorText = " & etPhone1.ErrorText)
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etPhone1_OnHandsetHookSwitch(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles etPhone1.OnHandsetHookSwitch
		LogPrint("etPhone1.OnHandsetHookSwitch")
		
		' Each of the four handset hook flags is logged on its own; only UpdatePhoneDisplay acts
		' on the new state.
		If etPhone1.HandsetMicrophoneAndSpeaker = True Then
			LogPrint(vbTab & "etPhone1.HandsetMicrophoneAndSpeaker = True")
		Else
			LogPrint(vbTab & "etPhone1.HandsetMicrophoneAndSpeaker = False")
		End If
		
		If etPhone1.HandsetMicrophoneOnly = True Then
			LogPrint(vbTab & "etPhone1.HandsetMicrophoneOnly = True")
		Else
			LogPrint(vbTab & "etPhone1.HandsetMicrophoneOnly = False")
		End If
		
		If etPhone1.HandsetOnHook = True Then
			LogPrint(vbTab & "etPhone1.HandsetOnHook = True")
		Else
			LogPrint(vbTab & "etPhone1.HandsetOnHook = False")
		End If
		
		If etPhone1.HandsetSpeakerOnly = True Then
			LogPrint(vbTab & "etPhone1.HandsetSpeakerOnly = True")
		Else
			LogPrint(vbTab & "etPhone1.HandsetSpeakerOnly = False")
		End If
		
		UpdatePhoneDisplay()
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etPhone1_OnPhoneState(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles etPhone1.OnPhoneState
		LogPrint("etPhone1.OnPhoneState [" & Hex(etPhone1.DeviceState) & "] [" & Hex(etPhone1.DeviceStateDetails) & "]")
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etPhone1_OnSpeakerphoneGain(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles etPhone1.OnSpeakerphoneGain
		LogPrint("etPhone1.OnSpeakerphoneGain")
		LogPrint(vbTab & "etPhone1.SpeakerphoneGain = " & Str(etPhone1.SpeakerphoneGain))
		
		TextSPGain.Text = Str(etPhone1.SpeakerphoneGain)
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etPhone1_OnSpeakerphoneHookSwitch(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles etPhone1.OnSpeakerphoneHookSwitch
		LogPrint("etPhone1.OnSpeakerphoneHookSwitch")
		
		' The flags are checked in order, so a later True overwrites an earlier radio-button
		' choice. For example, if both SpeakerphoneOnHook and SpeakerphoneSpeakerOnly are True,
		' OptionSPOffHook ends up checked.
		If etPhone1.SpeakerphoneMicrophoneAndSpeaker = True Then
			LogPrint(vbTab & "etPhone1.SpeakerphoneMicrophoneAndSpeaker = True")
			OptionSPOffHook.Checked = True
		Else
			LogPrint(vbTab & "etPhone1.SpeakerphoneMicrophoneAndSpeaker = False")
		End If
		
		If etPhone1.SpeakerphoneMicrophoneOnly = True Then
			LogPrint(vbTab & "etPhone1.SpeakerphoneMicrophoneOnly = True")
			OptionSPOffHook.Checked = True
		Else
			LogPrint(vbTab & "etPhone1.SpeakerphoneMicrophoneOnly = False")
		End If
		
		If etPhone1.SpeakerphoneOnHook = True Then
			LogPrint(vbTab & "etPhone1.SpeakerphoneOnHook = True")
			OptionSPOnHook.Checked = True
		Else
			LogPrint(vbTab & "etPhone1.SpeakerphoneOnHook = False")
		End If
		
		If etPhone1.SpeakerphoneSpeakerOnly = True Then
			LogPrint(vbTab & "etPhone1.SpeakerphoneSpeakerOnly = True")
			OptionSPOffHook.Checked = True
		Else
			LogPrint(vbTab & "etPhone1.SpeakerphoneSpeakerOnly = False")
		End If
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etPhone1_OnSpeakerphoneVolume(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles etPhone1.OnSpeakerphoneVolume
		LogPrint("etPhone1.OnSpeakerphoneVolume")
		LogPrint(vbTab & "etPhone1.SpeakerphoneVolume = " & Str(etPhone1.SpeakerphoneVolume))
		
		TextSPVolume.Text = Str(etPhone1.SpeakerphoneVolume)
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etPlay1_OnDone(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles etPlay1.OnDone
		LogPrint("etPlay1.OnDone")
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etPlay1_OnError(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles etPlay1.OnError
		LogPrint("etPlay1.OnError")
		LogPrint(vbTab & "etPlay1.ErrorText = " & etPlay1.ErrorText)
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etPlay1_OnLoaded(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles etPlay1.OnLoaded
		LogPrint("etPlay1.OnLoaded")
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etPlay1_OnLoop(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles etPlay1.OnLoop
		LogPrint("etPlay1.OnLoop")
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etPlay1_OnWarning(ByVal Sender As System.Object, ByVal e As AxetTT37.IetPlayEvents_OnWarningEvent) Handles etPlay1.OnWarning
		LogPrint("etPlay1.OnWarning")
		
		' The modal box blocks the UI thread until answered. Cancel sets e.continue to False to
		' stop playback, and OK lets it continue.
		If MsgBox("Error playing: " & etPlay1.ErrorText, CType(MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton1, MsgBoxStyle)) = MsgBoxResult.Cancel Then
			e.continue = False
		Else
			e.continue = True
		End If
		
		AdjustTextStatus()
	End Sub
	
	Private Sub etRecord1_OnError(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles etRecord1.OnError
		LogPrint("etRecord1.OnError")
		LogPrint(vbTab & "etRecord1.ErrorText = " & etRecord1.ErrorText)
		
		AdjustTextStatus()
    End Sub

    Private Sub etRecord1_OnWarning(ByVal Sender As System.Object, ByVal e As AxetTT37.IetRecordEvents_OnWarningEvent) Handles etRecord1.OnWarning
		LogPrint("etRecord1.OnWarning")
		
		' Same choice as for playback: Cancel stops the recording, OK continues it.
		If MsgBox("Error recording: " & etRecord1.ErrorText, CType(MsgBoxStyle.OkCancel + MsgBoxStyle.DefaultButton1, MsgBoxStyle)) = MsgBoxResult.Cancel Then
			e.continue = False
		Else
			e.continue = True
		End If
		
		AdjustTextStatus()
	End Sub
	
	''' <summary>
	''' Writes the current selections to the settings key under HKEY_CURRENT_USER\SOFTWARE, creating
	''' the nested key first if needed. Only the Reg* snapshot used by CompareValues is left
	''' untouched.
	''' </summary>
	Private Sub SaveToRegistry()
		' ---------------------------------------------------------
		' This routine will save settings to registry
		' ---------------------------------------------------------
		
		Dim myKey As RegistryKey
		
		' Open HKEY_CURRENT_USER\SOFTWARE
		myKey = Registry.CurrentUser.OpenSubKey("SOFTWARE", True)
		
		' Create new subkey, if it does not already exist
		myKey.CreateSubKey("Fenbezo\Pyramid CTI\Settings").Close()
		' The key is reopened below with write access through the full path, since CreateSubKey's
		' returned key is closed at once.
		myKey.Close()
		
		' Reopened with write access by full path, which works now that CreateSubKey has made sure
		' the key exists.
		myKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Fenbezo\Pyramid CTI\Settings", True)
		' The index is stored as an Int32; .NET stores the Boolean values below as the strings
		' "True" and "False", which LoadFromRegistry converts back.
		myKey.SetValue("ApplicationMode", ApplicationMode.SelectedIndex)
        ' Reads the item at SelectedIndex, so this line throws ArgumentOutOfRangeException when no
        ' device is selected (index -1).
        myKey.SetValue("TAPIDevice", TAPIDevice.Items.Item(TAPIDevice.SelectedIndex))
		myKey.SetValue("Typ", Typ.SelectedItem)
		myKey.SetValue("textPyIP", textPyIP.Text)
		myKey.SetValue("textListenPort", textListenPort.Text)
		myKey.SetValue("textPyPort", textPyPort.Text)
		myKey.SetValue("CheckActive", CheckActive.Checked)
		myKey.SetValue("CheckLog", CheckBoxLog.CheckState = System.Windows.Forms.CheckState.Checked)
		
		myKey.Flush()
		myKey.Close()
	End Sub
	
    ''' <summary>
    ''' Each check exits with False at the first difference from the Reg* values that
    ''' LoadFromRegistry recorded. Only the device, Typ, address, both ports and the log flag are
    ''' compared, so a change only to ApplicationMode or CheckActive still returns True.
    ''' </summary>
    Private Function CompareValues() As Boolean
        ' ------------------------------------------------------
        ' Returns True if no settings has been changed since last save (or start)
        ' ------------------------------------------------------
        If TAPIDevice.SelectedItem <> RegTAPIDevice Then
            CompareValues = False
            Exit Function
        End If
		
		If RegTyp <> Typ.SelectedItem Then
			CompareValues = False
			Exit Function
		End If
		
		If RegtextPyIP <> textPyIP.Text Then
			CompareValues = False
			Exit Function
		End If
		
		If RegtextListenPort <> textListenPort.Text Then
			CompareValues = False
			Exit Function
		End If
		
		If RegtextPyPort <> textPyPort.Text Then
			CompareValues = False
			Exit Function
		End If
		
		' The log flag is compared by direction, so RegCheckBoxLog is treated as a truth value
		' rather than compared for exact equality with Checked.
		If CheckBoxLog.Checked = True Then
			If RegCheckBoxLog = False Then
				CompareValues = False
				Exit Function
			End If
		Else
			If RegCheckBoxLog = True Then
				CompareValues = False
				Exit Function
			End If
		End If
		
		CompareValues = True
	End Function
	
	''' <summary>
	''' Restores the form from the registry and records each loaded value in its Reg* field as the
	''' baseline for CompareValues. When the key is missing, as on first run, only the mode is set,
	''' and the Typ and gModeNormal defaults below still apply.
	''' </summary>
	Private Sub LoadFromRegistry()
		Dim myKey As RegistryKey
		Dim messagereply As String = Nothing

		' -------------------------------------------------------
		' This loads the previous settings from the registry. If
		' it's the first time the program is run, the dafault values
		' are used, otherwise they aer overwritten here
		' -------------------------------------------------------
		
		
		' If no keys stored in registry - use default
		myKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Fenbezo\Pyramid CTI\Settings", True)
		
		If myKey Is Nothing Then
			ApplicationMode.SelectedItem = "Testläge"
		Else
			' A missing CheckLog value is written back as True, so logging to file defaults to on
			' and the value exists for later reads.
			If myKey.GetValue("CheckLog") Is Nothing Then
				myKey.SetValue("CheckLog", True)
			End If
			CheckBoxLog.Checked = myKey.GetValue("CheckLog")
			gLogtoFile = CheckBoxLog.Checked
			RegCheckBoxLog = CheckBoxLog.CheckState
			
            ' CStr turns a missing value into "", which the check near the end replaces with "Typ
            ' 1".
            Typ.SelectedItem = CStr(myKey.GetValue("Typ"))
			RegTyp = Typ.SelectedItem
            textPyIP.Text = myKey.GetValue("textPyIP")
            RegtextPyIP = textPyIP.Text
            textListenPort.Text = myKey.GetValue("textListenPort")
			RegtextListenPort = textListenPort.Text
            textPyPort.Text = myKey.GetValue("textPyPort")
            RegtextPyPort = textPyPort.Text
			' Read after the Pyramid address and ports, as the normal mode starts the Pyramid server on the
			' listen port and a device that is not found is reported to Pyramid.
			' A missing value reads as Nothing and converts to index 0.
			ApplicationMode.SelectedIndex = myKey.GetValue("ApplicationMode")
			RegApplicationMode = ApplicationMode.SelectedIndex
			RegTAPIDevice = myKey.GetValue("TAPIDevice")
			TAPIDevice.SelectedItem = RegTAPIDevice
            SelectedTAPIDevice = RegTAPIDevice
            ' If the stored device is not among the available ones, SelectedItem does not match.
            ' The user is warned, the event is logged, and "CTI_NOTFOUND: " plus the device name
            ' is sent to the remote peer.
            If TAPIDevice.SelectedItem <> RegTAPIDevice Then
                MsgBox(VB.Now & ": Varning: " & RegTAPIDevice & " finns i registry men ej bland tillgängliga enheter.", MsgBoxStyle.OkOnly, "Pyramid CTI")
                LogPrint(VB.Now & ": Varning: " & RegTAPIDevice & " finns i registry men ej bland tillgängliga enheter.")

                pytcp.PyTCP.SendPyMessage(textPyIP.Text, System.Convert.ToInt32(textPyPort.Text), "CTI_NOTFOUND: " & SelectedTAPIDevice & vbCrLf, False, messagereply)
                LogPrint("Sent to Pyramid [CTI_NOTFOUND: " & SelectedTAPIDevice & "]")
                AdjustTextStatus()
            End If
            ' Set through CheckState: Mono raises CheckStateChanged only for a CheckState change.
            CheckActive.CheckState = If(CBool(myKey.GetValue("CheckActive")), CheckState.Checked, CheckState.Unchecked)
			RegCheckActive = CheckActive.Checked
			myKey.Close()
			
			' The settings are locked after a successful load, and Timer1 is stopped.
			CheckBoxLock.CheckState = System.Windows.Forms.CheckState.Checked
            SelectedTAPIDevice = RegTAPIDevice
            Timer1.Enabled = False
        End If
		
		' Comparing with "" also matches a Nothing selection in VB, so an empty or unknown Typ
		' falls back to "Typ 1".
		If Typ.SelectedItem = "" Then
			Typ.SelectedItem = "Typ 1"
		End If
		
		' gModeNormal overrides whatever mode the registry held.
		If gModeNormal Then
			ApplicationMode.SelectedItem = "Normaldrift"
		End If
	End Sub
	
	''' <summary>
	''' Only a close started by the user asks for confirmation; other close reasons go straight to
	''' the settings check. Cancelling exits before the settings prompt and the log flush.
	''' </summary>
	Private Sub Form1_FormClosing(ByVal Eventsender As Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
		Dim Cancel As Boolean = eventArgs.Cancel
		Dim UnloadMode As System.Windows.Forms.CloseReason = eventArgs.CloseReason

		If UnloadMode = CloseReason.UserClosing Then
			If MsgBox("Avsluta Pyramid CTI?", CType(MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton1, MsgBoxStyle), "Pyramid") = MsgBoxResult.Yes Then
				' Continue closing
			Else
				Cancel = True
				eventArgs.Cancel = Cancel
				Exit Sub
			End If
		End If
		
		' Closing validates the active control and the controls that hold it on Windows, which flags a
		' change in the settings group; Mono's Validate does nothing, so the flag is set here as there.
		If ActiveControl Is GroupBox3 OrElse GroupBox3.Contains(ActiveControl) Then GbSetChangeFlag(GroupBox3, EventArgs.Empty)
		' The save prompt appears only if a change was flagged, doask is set, and CompareValues
		' finds a real difference from the loaded values. Answering No leaves gbSettingsChanged
		' set.
		If gbSettingsChanged And doask Then
			If CompareValues() = False Then ' Settings has changed
				If MsgBox("Inställningarna har ändrats. Vill du spara dem ?", CType(MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton1, MsgBoxStyle), "Pyramid") = MsgBoxResult.Yes Then
					' Save ny settings
					SaveToRegistry()
					gbSettingsChanged = False
				End If
			End If
		End If
		
		' logWriter must have been created before the form closes; the log is flushed here whether or not
		' settings were saved.
		logWriter.Flush()
	End Sub
End Class
