' Windows Forms window that declares the controls for a telephony front end and the form-level
' state they share. The TAPI line, phone, playback and recording controls, the network address and
' port boxes, the tray icon and the mode selectors are all fields here, so event handlers
' elsewhere in the class reach them directly. Counters, flags, saved settings and a shared log
' stream live alongside them. The constructor first records which instance is the shared default
' instance, carried over from the VB6 form model, and only then builds the controls. Dispose
' releases the designer's component container before the base form cleans up.
Partial Friend Class Form1
	Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' Because these fields are WithEvents, any method with a Handles clause for them is bound to
    ''' whatever control the field holds, so assigning a new control moves those handlers to it.
    ''' </summary>
    Public WithEvents PictureHandsetOnHook As System.Windows.Forms.PictureBox
    Public WithEvents PictureHandsetOffHook As System.Windows.Forms.PictureBox
    Public WithEvents TimerAutomatedAnsweringDevice As System.Windows.Forms.Timer
    Public WithEvents CommandRecord As System.Windows.Forms.Button
    Public WithEvents CommandAnswer As System.Windows.Forms.Button
    Public WithEvents CommandClear As System.Windows.Forms.Button
    Public WithEvents CommandSPGainApply As System.Windows.Forms.Button
    Public WithEvents CommandSPVolumeApply As System.Windows.Forms.Button
    Public WithEvents TextSPGain As System.Windows.Forms.TextBox
    Public WithEvents TextSPVolume As System.Windows.Forms.TextBox
    Public WithEvents OptionSPOffHook As System.Windows.Forms.RadioButton
    Public WithEvents OptionSPOnHook As System.Windows.Forms.RadioButton
    Public WithEvents LabelSPGain As System.Windows.Forms.Label
    Public WithEvents LabelSPVolume As System.Windows.Forms.Label
    Public WithEvents FrameSpeakerphone As System.Windows.Forms.GroupBox
    Public WithEvents CheckPhone As System.Windows.Forms.CheckBox
    Public WithEvents CheckLoop As System.Windows.Forms.CheckBox
    Public WithEvents TextWaveFile As System.Windows.Forms.TextBox
    Public WithEvents CheckPlayOnConnect As System.Windows.Forms.CheckBox
    Public WithEvents TextStatus As System.Windows.Forms.TextBox
    Public WithEvents CommandHangup As System.Windows.Forms.Button
    Public WithEvents TextPhoneNumber As System.Windows.Forms.TextBox
    Public WithEvents CommandDial As System.Windows.Forms.Button
    Public WithEvents CommandDialtone As System.Windows.Forms.Button
    Public WithEvents TAPIDevice As System.Windows.Forms.ComboBox
    Friend WithEvents etLine1 As AxetTT37.AxetLine
    Friend WithEvents etPhone1 As AxetTT37.AxetPhone
    Friend WithEvents etPlay1 As AxetTT37.AxetPlay
    Friend WithEvents etRecord1 As AxetTT37.AxetRecord
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBoxTAPI As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents textListenPort As System.Windows.Forms.TextBox
    Friend WithEvents textPyIP As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents textPyPort As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Clear_Button As System.Windows.Forms.Button
    Friend WithEvents CheckActive As System.Windows.Forms.CheckBox
    Friend WithEvents ApplicationMode As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CheckTAPI As System.Windows.Forms.CheckBox
    Friend WithEvents CheckPyramid As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxPyramid As System.Windows.Forms.GroupBox
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Typ As System.Windows.Forms.ComboBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents CheckBoxLock As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxLog As System.Windows.Forms.CheckBox
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents LabelRecord As System.Windows.Forms.Label
    Public WithEvents Button1 As Button
    Public WithEvents TextNumberToDial As TextBox
    Public WithEvents CBCallDirect As CheckBox
    Public WithEvents TextNumberReceived As TextBox

    ''' <summary>
    ''' Holds the shared default instance of the form. The constructor sets it at most once, because
    ''' it only assigns while the field is still Nothing.
    ''' </summary>
    Private Shared m_vb6FormDefInstance As Form1
    ''' <summary>
    ''' When this is True, the next constructed Form1 becomes the default instance even if it is not
    ''' the startup form.
    ''' </summary>
    Private Shared m_InitializingDefInstance As Boolean
    Private Shared IsInitializing As Boolean
    ''' <summary>
    ''' This is about 1/86400, which is one second expressed as a fraction of a day. That matches
    ''' the day-based scale used when a Date is converted to a Double, so adding it to such a value
    ''' moves the time forward by one second.
    ''' </summary>
    Private Const ONE_SECOND As Double = 0.000011574
    Dim State As String
	Dim gsPath As String
	Dim gsWavPath As String
	Dim gdtConnected As Date
	Dim gbInitialized As Boolean
	Dim gbSettingsChanged As Boolean
	Dim gModeNormal As Boolean = False
    Dim gTextAdjusted As Boolean = False
    Dim gOnOffering As Boolean = False
    Dim gbModePanasonic As Boolean = False
    Dim gNrOfRows As Integer = 0
    Dim gDialtonetested As Boolean = False
    Dim gInCounter As Integer = 0
    Dim gOutCounter As Integer = 0
    ''' <summary>
    ''' Evaluated once for each new form, so it marks when that instance was built rather than when
    ''' the program started.
    ''' </summary>
    Dim gSessionStart As Date = Now
    Dim RegApplicationMode As Integer
    Dim RegTAPIDevice As String
    Dim SelectedTAPIDevice As String
    Dim RegTyp As String
    Dim RegtextPyIP As String
    Dim RegtextListenPort As String
    Dim RegtextPyPort As String
    Dim RegCheckActive As Boolean
    Dim RegCheckBoxLog As Boolean
    Dim gLogtoFile As Boolean = False
    Dim lasterrortime As Date = Now
    Dim trycounter As Integer = 0
    Dim timelimit As Integer = 5
    Dim doask As Boolean = True
    Dim startuptest As Boolean = True
    Dim contactsent As Boolean = True
    ''' <summary>
    ''' Field initializers run on every construction, before InitializeComponent. OpenOrCreate keeps
    ''' an existing file and starts at position 0; logging seeks to its end when it is switched on.
    ''' The stream shares read and write access, so a second Form1 or another copy of the program
    ''' opens the same file too.
    ''' </summary>
    Dim logFile As System.IO.FileStream = New System.IO.FileStream(System.Environment.GetEnvironmentVariable("TEMP") & "\\CTI_logfile.txt", System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite)
    ''' <summary>
    ''' Wraps the shared log stream with the default buffered writer, so text reaches the file only
    ''' when the writer is flushed or closed.
    ''' </summary>
    Dim logWriter As System.IO.StreamWriter = New System.IO.StreamWriter(logFile)
    Dim loc1 As RECT
    Dim loc2 As RECT
    Dim loc3 As RECT
    Dim loc4 As RECT

    ''' <summary>
    ''' Win32 call that fills the RECT with a window's screen coordinates. It returns zero on
    ''' failure, and in that case the RECT contents cannot be relied on.
    ''' </summary>
    Public Declare Function GetWindowRect Lib "user32" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer

    Public Sub New()
        MyBase.New()
        ' Once a default instance exists, later constructions skip this block, and every new form
        ' is just an ordinary extra window.
        If m_vb6FormDefInstance Is Nothing Then
            If m_InitializingDefInstance Then
                m_vb6FormDefInstance = Me
            Else
                Try
                    'For the start-up form, the first instance created is the default instance.
                    If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
                        m_vb6FormDefInstance = Me
                    End If
                Catch
                End Try
            End If
        End If
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' Disposing is True only on an explicit Dispose call and not during finalization. Only
        ' then is it valid to dispose other managed objects such as the component container.
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        ' Runs whether or not Disposing is set, so the base form always releases its window handle
        ' and controls.
        MyBase.Dispose(Disposing)
    End Sub

End Class
