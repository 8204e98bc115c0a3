' Stand-in for the AxetTT37 telephony device controls (AxetLine, AxetPhone, AxetPlay, AxetRecord),
' which cannot be had: a plain telephone with two named lines and a phone with a speakerphone.
' The line prints what it does on standard output. A person plays the far end by typing on the
' program's standard input:
'   ring <number>     a call from <number> is offered on the line
'   answer            the person at the telephone answers the offered call
'   hangup            the far end hangs up
'   digits <digits>   the far end presses digits (reported while digit monitoring is on)
' Events are raised on the form's thread, after the call that caused them has returned, as the
' device control's events are.
Imports System.ComponentModel

Namespace etTT37
    Public Enum TxWAVFORMATS
        wfPCM = 1
        wfDIALOGICPCM = 2
    End Enum
End Namespace

Namespace AxetTT37

    Public Class IetLineEvents_OnBusyEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnCallBeginEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnCallEndEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnCalledIDEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnCallerIDEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnConnectedEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnConnectedIDEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnDialingEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnDialtoneEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnDisconnectedEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnIdleEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnOfferingEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnRedirectingIDEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnRedirectionIDEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnRingBackEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnSilenceEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnSpecialInfoEvent : Inherits EventArgs : End Class
    Public Class IetLineEvents_OnTAPIMessageEvent : Inherits EventArgs : End Class

    Public Class IetLineEvents_OnDigitReceivedEvent
        Inherits EventArgs
        Public digit As Integer
        Public Sub New(ByVal digit As Integer)
            Me.digit = digit
        End Sub
    End Class

    Public Class IetLineEvents_OnRingEvent
        Inherits EventArgs
        Public count As Integer
        Public ringMode As Integer
        Public Sub New(ByVal count As Integer, ByVal ringMode As Integer)
            Me.count = count
            Me.ringMode = ringMode
        End Sub
    End Class

    Public Class IetLineEvents_OnLineStateEvent
        Inherits EventArgs
        Public state As Integer
    End Class

    Public Class IetPhoneEvents_OnDigitDownEvent
        Inherits EventArgs
        Public digit As Integer
    End Class

    Public Class IetPhoneEvents_OnDigitUpEvent
        Inherits EventArgs
        Public digit As Integer
    End Class

    Public Class IetPlayEvents_OnWarningEvent
        Inherits EventArgs
        Public [continue] As Boolean
    End Class

    Public Class IetRecordEvents_OnWarningEvent
        Inherits EventArgs
        Public [continue] As Boolean
    End Class

    ' What the four controls share: a small control on the form, its saved state and its errors.
    Public MustInherit Class AxetControl
        Inherits Control
        Implements ISupportInitialize

        ''' <summary>
        ''' Setting OcxState here only stores the value, and no code in this stub reads it back. On
        ''' an AxHost wrapper, setting OcxState loads the saved state into the ActiveX control.
        ''' Property values that designer code restores this way therefore have no effect in this
        ''' stub.
        ''' </summary>
        Public Property OcxState As AxHost.State
        Public Property AboutLevel As String = "Professional"
        Public Property ErrorNumber As Integer
        Public Property ErrorText As String = ""

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ' Raises an event on the form's thread once the current call has returned.
        Protected Sub Post(ByVal raise As MethodInvoker)
            If IsHandleCreated Then BeginInvoke(raise) Else raise()
        End Sub

        Protected Function Fail(ByVal text As String) As Boolean
            ErrorNumber = -1
            ErrorText = text
            Return False
        End Function

        Protected Sub Ok()
            ErrorNumber = 0
            ErrorText = ""
        End Sub

        ' The program names wave files Windows-style, relative to its own folder.
        Protected Shared Function LocalPath(ByVal fileName As String) As String
            Return fileName.Replace("\"c, Path.DirectorySeparatorChar)
        End Function
    End Class

    Public Class DeviceListCollection
        Private ReadOnly names As String()
        Friend Sub New(ByVal names As String())
            Me.names = names
        End Sub
        Public ReadOnly Property ControlDefault(ByVal index As Integer) As String
            Get
                Return names(index)
            End Get
        End Property
    End Class

    Public Class AxetLine
        Inherits AxetControl

        Private Enum CallState
            Idle
            Offering
            Dialing
            Connected
            Disconnected
        End Enum

        Private Shared ReadOnly LineNames As String() = {"Stand-in line 1", "Stand-in line 2"}
        Private m_deviceID As Integer
        Private m_active As Boolean
        Private m_call As CallState = CallState.Idle
        Private m_rings As Integer

        Public Event OnBusy(ByVal sender As Object, ByVal e As IetLineEvents_OnBusyEvent)
        Public Event OnCallBegin(ByVal sender As Object, ByVal e As IetLineEvents_OnCallBeginEvent)
        Public Event OnCallEnd(ByVal sender As Object, ByVal e As IetLineEvents_OnCallEndEvent)
        Public Event OnCalledID(ByVal sender As Object, ByVal e As IetLineEvents_OnCalledIDEvent)
        Public Event OnCallerID(ByVal sender As Object, ByVal e As IetLineEvents_OnCallerIDEvent)
        Public Event OnConnected(ByVal sender As Object, ByVal e As IetLineEvents_OnConnectedEvent)
        Public Event OnConnectedID(ByVal sender As Object, ByVal e As IetLineEvents_OnConnectedIDEvent)
        Public Event OnDialing(ByVal sender As Object, ByVal e As IetLineEvents_OnDialingEvent)
        Public Event OnDialtone(ByVal sender As Object, ByVal e As IetLineEvents_OnDialtoneEvent)
        Public Event OnDigitReceived(ByVal sender As Object, ByVal e As IetLineEvents_OnDigitReceivedEvent)
        Public Event OnDisconnected(ByVal sender As Object, ByVal e As IetLineEvents_OnDisconnectedEvent)
        Public Event OnError(ByVal sender As Object, ByVal e As EventArgs)
        Public Event OnIdle(ByVal sender As Object, ByVal e As IetLineEvents_OnIdleEvent)
        Public Event OnLineState(ByVal sender As Object, ByVal e As IetLineEvents_OnLineStateEvent)
        Public Event OnOffering(ByVal sender As Object, ByVal e As IetLineEvents_OnOfferingEvent)
        Public Event OnRedirectingID(ByVal sender As Object, ByVal e As IetLineEvents_OnRedirectingIDEvent)
        Public Event OnRedirectionID(ByVal sender As Object, ByVal e As IetLineEvents_OnRedirectionIDEvent)
        Public Event OnRing(ByVal sender As Object, ByVal e As IetLineEvents_OnRingEvent)
        Public Event OnRingBack(ByVal sender As Object, ByVal e As IetLineEvents_OnRingBackEvent)
        Public Event OnSilence(ByVal sender As Object, ByVal e As IetLineEvents_OnSilenceEvent)
        Public Event OnSpecialInfo(ByVal sender As Object, ByVal e As IetLineEvents_OnSpecialInfoEvent)
        Public Event OnTAPIMessage(ByVal sender As Object, ByVal e As IetLineEvents_OnTAPIMessageEvent)

        Public ReadOnly Property DeviceCount As Integer
            Get
                Return LineNames.Length
            End Get
        End Property

        Public ReadOnly Property DeviceList As New DeviceListCollection(LineNames)

        Public Property DeviceID As Integer
            Get
                Return m_deviceID
            End Get
            Set(ByVal value As Integer)
                If value < 0 OrElse value >= LineNames.Length Then
                    Fail("No line device " & value)
                Else
                    m_deviceID = value
                    Ok()
                End If
            End Set
        End Property

        Public ReadOnly Property DeviceName As String
            Get
                Return LineNames(m_deviceID)
            End Get
        End Property

        Public ReadOnly Property TAPITSP As String = "Stand-in telephone"
        Public ReadOnly Property DeviceMediaModesActive As Integer = 4
        Public ReadOnly Property AddressCapabilitiesCallFeatures As Integer = 4096
        Public Property PrivilegeMonitor As Boolean
        Public Property PrivilegeOwner As Boolean
        Public Property PrivilegeNone As Boolean
        Public ReadOnly Property PhoneAvailable As Boolean = True
        Public ReadOnly Property PhoneID As Integer = 0
        Public ReadOnly Property WavePlayAvailable As Boolean = True
        Public ReadOnly Property WavePlayID As Integer = 0
        Public ReadOnly Property WaveRecordAvailable As Boolean = True
        Public ReadOnly Property WaveRecordID As Integer = 0

        Public Property DeviceActive As Boolean
            Get
                Return m_active
            End Get
            Set(ByVal value As Boolean)
                If value And Not m_active Then
                    Console.WriteLine("line: {0} open", DeviceName)
                    StartTyping()
                ElseIf m_active And Not value Then
                    Console.WriteLine("line: {0} closed", DeviceName)
                    m_call = CallState.Idle
                End If
                m_active = value
                Ok()
            End Set
        End Property

        Public Property CallPhoneNumber As String = ""
        Public Property CallMonitorDigitsActive As Boolean
        Public Property CallMonitorSilenceActive As Boolean
        Public Property CallMonitorSilenceDuration As Integer
        Public Property CallOrigin As Integer
        Public Property CallDisconnectMode As Integer
        Public Property CallCallerIDName As String = ""
        Public Property CallCallerIDNumber As String = ""
        Public Property CallCalledIDName As String = ""
        Public Property CallCalledIDNumber As String = ""
        Public Property CallConnectedIDName As String = ""
        Public Property CallConnectedIDNumber As String = ""
        Public ReadOnly Property CallRedirectingIDName As String = ""
        Public ReadOnly Property CallRedirectingIDNumber As String = ""
        Public ReadOnly Property CallRedirectionIDName As String = ""
        Public ReadOnly Property CallRedirectionIDNumber As String = ""

        ' A new call: 1 for one made here, 2 for one that came in.
        Private Sub BeginCall(ByVal state As CallState, ByVal origin As Integer)
            m_call = state
            CallOrigin = origin
            CallDisconnectMode = 0
            CallCallerIDNumber = ""
            CallCalledIDNumber = ""
            CallConnectedIDNumber = ""
            Post(Sub() RaiseEvent OnCallBegin(Me, New IetLineEvents_OnCallBeginEvent()))
        End Sub

        Private Sub Connect(ByVal number As String)
            m_call = CallState.Connected
            CallConnectedIDNumber = number
            Console.WriteLine("line: connected to {0}", number)
            Post(Sub() RaiseEvent OnConnectedID(Me, New IetLineEvents_OnConnectedIDEvent()))
            Post(Sub() RaiseEvent OnConnected(Me, New IetLineEvents_OnConnectedEvent()))
        End Sub

        Public Function CallDial() As Boolean
            If Not m_active Then Return Fail("The line is not open")
            If m_call <> CallState.Idle Then Return Fail("A call is already on the line")
            Ok()
            Dim number As String = New String(CallPhoneNumber.Where(Function(c) Char.IsDigit(c) Or c = "*"c Or c = "#"c).ToArray())
            Console.WriteLine("line: dialling {0}", CallPhoneNumber)
            BeginCall(CallState.Dialing, 1)
            CallCalledIDNumber = number
            Post(Sub() RaiseEvent OnDialing(Me, New IetLineEvents_OnDialingEvent()))
            If number = "" Then
                ' Nothing to dial: the line had dial tone, and the call ends there.
                Post(Sub() RaiseEvent OnDialtone(Me, New IetLineEvents_OnDialtoneEvent()))
                Post(AddressOf FarEndHangup)
            Else
                Connect(number)
            End If
            Return True
        End Function

        Public Function CallAnswer() As Boolean
            If m_call <> CallState.Offering Then Return Fail("No call is offered")
            Ok()
            Console.WriteLine("line: answered")
            Connect(CallCallerIDNumber)
            Return True
        End Function

        Public Function CallHangup() As Boolean
            If m_call = CallState.Idle Then Return Fail("No call on the line")
            Ok()
            If m_call <> CallState.Disconnected Then
                Console.WriteLine("line: hung up")
                m_call = CallState.Disconnected
                CallDisconnectMode = 1
                Post(Sub() RaiseEvent OnDisconnected(Me, New IetLineEvents_OnDisconnectedEvent()))
            End If
            If m_call <> CallState.Idle Then
                m_call = CallState.Idle
                CallMonitorDigitsActive = False
                Post(Sub() RaiseEvent OnIdle(Me, New IetLineEvents_OnIdleEvent()))
                Post(Sub() RaiseEvent OnCallEnd(Me, New IetLineEvents_OnCallEndEvent()))
            End If
            Return True
        End Function

        Public Function StringLINEDISCONNECTMODE(ByVal mode As Integer) As String
            Select Case mode
                Case 1 : Return "LINEDISCONNECTMODE_NORMAL"
                Case 4096 : Return "LINEDISCONNECTMODE_NODIALTONE"
                Case 16384 : Return "LINEDISCONNECTMODE_OUTOFORDER"
                Case Else : Return "LINEDISCONNECTMODE_UNKNOWN"
            End Select
        End Function

        ' A call from number is offered on the open line.
        Public Sub Ring(ByVal number As String)
            If Not m_active Or m_call <> CallState.Idle Then Return
            Console.WriteLine("line: call from {0}", number)
            BeginCall(CallState.Offering, 2)
            CallCallerIDNumber = number
            m_rings = 1
            Post(Sub() RaiseEvent OnOffering(Me, New IetLineEvents_OnOfferingEvent()))
            Post(Sub() RaiseEvent OnCallerID(Me, New IetLineEvents_OnCallerIDEvent()))
            Post(Sub() RaiseEvent OnRing(Me, New IetLineEvents_OnRingEvent(m_rings, 1)))
        End Sub

        ' The far end hangs up: the call is disconnected until the program hangs up too.
        Public Sub FarEndHangup()
            If m_call = CallState.Idle Or m_call = CallState.Disconnected Then Return
            Console.WriteLine("line: far end hung up")
            m_call = CallState.Disconnected
            CallDisconnectMode = 1
            Post(Sub() RaiseEvent OnDisconnected(Me, New IetLineEvents_OnDisconnectedEvent()))
        End Sub

        ' The person at the telephone answers the offered call: the line connects as for CallAnswer.
        Public Sub PickUp()
            If m_call <> CallState.Offering Then Return
            Console.WriteLine("line: answered at the telephone")
            Connect(CallCallerIDNumber)
        End Sub

        ' The far end presses digits: reported while the program monitors digits.
        Public Sub ReceiveDigits(ByVal digits As String)
            If m_call <> CallState.Connected Or Not CallMonitorDigitsActive Then Return
            For Each d As Char In digits
                Dim digit As Integer = AscW(d)
                Post(Sub() RaiseEvent OnDigitReceived(Me, New IetLineEvents_OnDigitReceivedEvent(digit)))
            Next
        End Sub

        ' Reads what a person types on standard input, once, for the life of the program.
        Private Shared typing As Threading.Thread

        Private Sub StartTyping()
            If typing IsNot Nothing Then Return
            typing = New Threading.Thread(AddressOf ReadTyping)
            typing.IsBackground = True
            typing.Start()
        End Sub

        Private Sub ReadTyping()
            Dim line As String = Console.In.ReadLine()
            Do While line IsNot Nothing
                Dim words As String() = line.Trim().Split(New Char() {" "c}, 2)
                Dim argument As String = If(words.Length > 1, words(1).Trim(), "")
                Select Case words(0).ToLowerInvariant()
                    Case "ring" : BeginInvoke(Sub() Ring(argument))
                    Case "answer" : BeginInvoke(New MethodInvoker(AddressOf PickUp))
                    Case "hangup" : BeginInvoke(New MethodInvoker(AddressOf FarEndHangup))
                    Case "digits" : BeginInvoke(Sub() ReceiveDigits(argument))
                End Select
                line = Console.In.ReadLine()
            Loop
        End Sub
    End Class

    Public Class AxetPhone
        Inherits AxetControl

        Private m_gain As Integer = 50
        Private m_volume As Integer = 50
        Private m_speakerphoneOnHook As Boolean = True

        Public Event OnDigitDown(ByVal sender As Object, ByVal e As IetPhoneEvents_OnDigitDownEvent)
        Public Event OnDigitUp(ByVal sender As Object, ByVal e As IetPhoneEvents_OnDigitUpEvent)
        Public Event OnError(ByVal sender As Object, ByVal e As EventArgs)
        Public Event OnHandsetHookSwitch(ByVal sender As Object, ByVal e As EventArgs)
        Public Event OnPhoneState(ByVal sender As Object, ByVal e As EventArgs)
        Public Event OnSpeakerphoneGain(ByVal sender As Object, ByVal e As EventArgs)
        Public Event OnSpeakerphoneHookSwitch(ByVal sender As Object, ByVal e As EventArgs)
        Public Event OnSpeakerphoneVolume(ByVal sender As Object, ByVal e As EventArgs)

        Public Property DeviceID As Integer
        Public Property DeviceActive As Boolean
        Public ReadOnly Property DeviceState As Integer
        Public ReadOnly Property DeviceStateDetails As Integer
        Public ReadOnly Property HandsetOnHook As Boolean = True
        Public ReadOnly Property HandsetMicrophoneAndSpeaker As Boolean
        Public ReadOnly Property HandsetMicrophoneOnly As Boolean
        Public ReadOnly Property HandsetSpeakerOnly As Boolean
        Public ReadOnly Property SpeakerphoneAvailable As Boolean = True
        Public ReadOnly Property SpeakerphoneGainAvailable As Boolean = True
        Public ReadOnly Property SpeakerphoneVolumeAvailable As Boolean = True
        Public ReadOnly Property SpeakerphoneMicrophoneOnly As Boolean
        Public ReadOnly Property SpeakerphoneSpeakerOnly As Boolean

        ' Gain and volume run from 0 to 100.
        Public Property SpeakerphoneGain As Integer
            Get
                Return m_gain
            End Get
            Set(ByVal value As Integer)
                m_gain = Math.Max(0, Math.Min(100, value))
                Post(Sub() RaiseEvent OnSpeakerphoneGain(Me, EventArgs.Empty))
            End Set
        End Property

        Public Property SpeakerphoneVolume As Integer
            Get
                Return m_volume
            End Get
            Set(ByVal value As Integer)
                m_volume = Math.Max(0, Math.Min(100, value))
                Post(Sub() RaiseEvent OnSpeakerphoneVolume(Me, EventArgs.Empty))
            End Set
        End Property

        Public Property SpeakerphoneOnHook As Boolean
            Get
                Return m_speakerphoneOnHook
            End Get
            Set(ByVal value As Boolean)
                SetSpeakerphoneHook(value)
            End Set
        End Property

        Public Property SpeakerphoneMicrophoneAndSpeaker As Boolean
            Get
                Return Not m_speakerphoneOnHook
            End Get
            Set(ByVal value As Boolean)
                SetSpeakerphoneHook(Not value)
            End Set
        End Property

        Private Sub SetSpeakerphoneHook(ByVal onHook As Boolean)
            If onHook = m_speakerphoneOnHook Then Return
            m_speakerphoneOnHook = onHook
            Post(Sub() RaiseEvent OnSpeakerphoneHookSwitch(Me, EventArgs.Empty))
        End Sub
    End Class

    Public Class AxetPlay
        Inherits AxetControl

        Private WithEvents m_timer As New Timer()
        Private m_active As Boolean

        Public Event OnDone(ByVal sender As Object, ByVal e As EventArgs)
        Public Event OnError(ByVal sender As Object, ByVal e As EventArgs)
        Public Event OnLoaded(ByVal sender As Object, ByVal e As EventArgs)
        Public Event OnLoop(ByVal sender As Object, ByVal e As EventArgs)
        Public Event OnWarning(ByVal sender As Object, ByVal e As IetPlayEvents_OnWarningEvent)

        Public Property DeviceID As Integer
        Public Property DeviceLoop As Boolean
        Public Property VolumeEnabled As Boolean
        Public Property SourceFileName As String = ""

        ' Activating plays SourceFileName for as long as the wave file lasts.
        Public Property DeviceActive As Boolean
            Get
                Return m_active
            End Get
            Set(ByVal value As Boolean)
                m_timer.Stop()
                m_active = False
                If Not value Then Return
                Try
                    Dim data As Byte() = File.ReadAllBytes(LocalPath(SourceFileName))
                    ' A RIFF wave file: bytes per second at offset 28, the data after the 44-byte header.
                    Dim bytesPerSecond As Integer = If(data.Length >= 44, BitConverter.ToInt32(data, 28), 0)
                    If bytesPerSecond <= 0 Then Throw New InvalidDataException("Not a wave file: " & SourceFileName)
                    m_timer.Interval = Math.Max(1, CInt(1000L * (data.Length - 44) \ bytesPerSecond))
                Catch ex As Exception
                    Fail(ex.Message)
                    Return
                End Try
                Ok()
                m_active = True
                Console.WriteLine("play: {0}", SourceFileName)
                Post(Sub() RaiseEvent OnLoaded(Me, EventArgs.Empty))
                m_timer.Start()
            End Set
        End Property

        Private Sub Played(ByVal sender As Object, ByVal e As EventArgs) Handles m_timer.Tick
            If DeviceLoop Then
                RaiseEvent OnLoop(Me, EventArgs.Empty)
            Else
                m_timer.Stop()
                m_active = False
                RaiseEvent OnDone(Me, EventArgs.Empty)
            End If
        End Sub
    End Class

    Public Class AxetRecord
        Inherits AxetControl

        Private m_file As FileStream
        Private m_started As Date

        Public Event OnError(ByVal sender As Object, ByVal e As EventArgs)
        Public Event OnWarning(ByVal sender As Object, ByVal e As IetRecordEvents_OnWarningEvent)

        Public Property DeviceID As Integer
        Public Property SourceFileName As String = ""
        Public Property SourceFormatID As etTT37.TxWAVFORMATS = etTT37.TxWAVFORMATS.wfPCM

        ' Activating records into SourceFileName; deactivating ends the wave file. The stand-in line
        ' carries no sound, so what is recorded is silence of the length recorded: 8 kHz, 16-bit mono.
        Public Property DeviceActive As Boolean
            Get
                Return m_file IsNot Nothing
            End Get
            Set(ByVal value As Boolean)
                If value And m_file Is Nothing Then
                    Try
                        m_file = New FileStream(LocalPath(SourceFileName), FileMode.Create)
                    Catch ex As Exception
                        Fail(ex.Message)
                        Return
                    End Try
                    Ok()
                    m_started = Now
                    Console.WriteLine("record: {0}", SourceFileName)
                ElseIf Not value And m_file IsNot Nothing Then
                    Dim samples As Integer = CInt((Now - m_started).TotalSeconds * 8000)
                    Using writer As New BinaryWriter(m_file)
                        writer.Write("RIFF".ToCharArray())
                        writer.Write(36 + samples * 2)
                        writer.Write("WAVEfmt ".ToCharArray())
                        writer.Write(16)
                        writer.Write(CShort(1))
                        writer.Write(CShort(1))
                        writer.Write(8000)
                        writer.Write(16000)
                        writer.Write(CShort(2))
                        writer.Write(CShort(16))
                        writer.Write("data".ToCharArray())
                        writer.Write(samples * 2)
                        writer.Write(New Byte(samples * 2 - 1) {})
                    End Using
                    m_file = Nothing
                    Ok()
                End If
            End Set
        End Property
    End Class

End Namespace
