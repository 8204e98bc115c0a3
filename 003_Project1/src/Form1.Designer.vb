Partial Friend Class Form1
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.GroupBoxPyramid = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.TextPhoneNumber = New System.Windows.Forms.TextBox()
        Me.TextNumberReceived = New System.Windows.Forms.TextBox()
        Me.CBCallDirect = New System.Windows.Forms.CheckBox()
        Me.TextNumberToDial = New System.Windows.Forms.TextBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TextStatus = New System.Windows.Forms.TextBox()
        Me.textPyIP = New System.Windows.Forms.TextBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.textListenPort = New System.Windows.Forms.TextBox()
        Me.textPyPort = New System.Windows.Forms.TextBox()
        Me.PictureHandsetOnHook = New System.Windows.Forms.PictureBox()
        Me.PictureHandsetOffHook = New System.Windows.Forms.PictureBox()
        Me.TimerAutomatedAnsweringDevice = New System.Windows.Forms.Timer(Me.components)
        Me.CommandRecord = New System.Windows.Forms.Button()
        Me.CommandAnswer = New System.Windows.Forms.Button()
        Me.CommandClear = New System.Windows.Forms.Button()
        Me.FrameSpeakerphone = New System.Windows.Forms.GroupBox()
        Me.CommandSPGainApply = New System.Windows.Forms.Button()
        Me.CommandSPVolumeApply = New System.Windows.Forms.Button()
        Me.TextSPGain = New System.Windows.Forms.TextBox()
        Me.TextSPVolume = New System.Windows.Forms.TextBox()
        Me.OptionSPOffHook = New System.Windows.Forms.RadioButton()
        Me.OptionSPOnHook = New System.Windows.Forms.RadioButton()
        Me.LabelSPGain = New System.Windows.Forms.Label()
        Me.LabelSPVolume = New System.Windows.Forms.Label()
        Me.etRecord1 = New AxetTT37.AxetRecord()
        Me.CheckLoop = New System.Windows.Forms.CheckBox()
        Me.etPhone1 = New AxetTT37.AxetPhone()
        Me.etPlay1 = New AxetTT37.AxetPlay()
        Me.etLine1 = New AxetTT37.AxetLine()
        Me.CheckPhone = New System.Windows.Forms.CheckBox()
        Me.TextWaveFile = New System.Windows.Forms.TextBox()
        Me.CheckPlayOnConnect = New System.Windows.Forms.CheckBox()
        Me.CommandHangup = New System.Windows.Forms.Button()
        Me.CommandDial = New System.Windows.Forms.Button()
        Me.CommandDialtone = New System.Windows.Forms.Button()
        Me.TAPIDevice = New System.Windows.Forms.ComboBox()
        Me.LabelRecord = New System.Windows.Forms.Label()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Button9 = New System.Windows.Forms.Button()
        Me.CheckBoxLog = New System.Windows.Forms.CheckBox()
        Me.CheckBoxLock = New System.Windows.Forms.CheckBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Typ = New System.Windows.Forms.ComboBox()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.ApplicationMode = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.CheckActive = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GroupBoxTAPI = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Clear_Button = New System.Windows.Forms.Button()
        Me.CheckTAPI = New System.Windows.Forms.CheckBox()
        Me.CheckPyramid = New System.Windows.Forms.CheckBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBoxPyramid.SuspendLayout()
        CType(Me.PictureHandsetOnHook, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureHandsetOffHook, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FrameSpeakerphone.SuspendLayout()
        CType(Me.etRecord1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.etPhone1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.etPlay1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.etLine1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBoxTAPI.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBoxPyramid
        '
        Me.GroupBoxPyramid.Controls.Add(Me.Label7)
        Me.GroupBoxPyramid.Controls.Add(Me.Button1)
        Me.GroupBoxPyramid.Controls.Add(Me.TextPhoneNumber)
        Me.GroupBoxPyramid.Controls.Add(Me.TextNumberReceived)
        Me.GroupBoxPyramid.Enabled = False
        Me.GroupBoxPyramid.Location = New System.Drawing.Point(30, 313)
        Me.GroupBoxPyramid.Name = "GroupBoxPyramid"
        Me.GroupBoxPyramid.Size = New System.Drawing.Size(363, 97)
        Me.GroupBoxPyramid.TabIndex = 34
        Me.GroupBoxPyramid.TabStop = False
        Me.GroupBoxPyramid.Text = "Test mot Pyramid"
        '
        'Label7
        '
        Me.Label7.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label7.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(6, 22)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(170, 21)
        Me.Label7.TabIndex = 42
        Me.Label7.Text = "Utringande:"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.SystemColors.Control
        Me.Button1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Button1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Button1.Location = New System.Drawing.Point(6, 59)
        Me.Button1.Name = "Button1"
        Me.Button1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Button1.Size = New System.Drawing.Size(170, 23)
        Me.Button1.TabIndex = 23
        Me.Button1.Text = "Inkommande:"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'TextPhoneNumber
        '
        Me.TextPhoneNumber.AcceptsReturn = True
        Me.TextPhoneNumber.BackColor = System.Drawing.SystemColors.Window
        Me.TextPhoneNumber.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TextPhoneNumber.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextPhoneNumber.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TextPhoneNumber.Location = New System.Drawing.Point(188, 61)
        Me.TextPhoneNumber.MaxLength = 0
        Me.TextPhoneNumber.Name = "TextPhoneNumber"
        Me.TextPhoneNumber.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextPhoneNumber.Size = New System.Drawing.Size(151, 20)
        Me.TextPhoneNumber.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.TextPhoneNumber, "Testa serverfunktionen i Pyramid genom att skriva ett telefonnnummer här och klick" & _
                "a på ""Inkommande"". Kontrollera sedan att händelsen mottagits i Pyramid.")
        '
        'TextNumberReceived
        '
        Me.TextNumberReceived.BackColor = System.Drawing.Color.LightGray
        Me.TextNumberReceived.Location = New System.Drawing.Point(188, 23)
        Me.TextNumberReceived.Name = "TextNumberReceived"
        Me.TextNumberReceived.ReadOnly = True
        Me.TextNumberReceived.Size = New System.Drawing.Size(151, 20)
        Me.TextNumberReceived.TabIndex = 39
        Me.ToolTip1.SetToolTip(Me.TextNumberReceived, "Vid utringning från Pyramid visas numret här. Om ""Test mot TAPI-system"" är kryssat " & _
                "skickas händelsen vidare till TAPI-systemet och uppringning sker.")
        '
        'CBCallDirect
        '
        Me.CBCallDirect.AutoSize = True
        Me.CBCallDirect.Location = New System.Drawing.Point(-17, 415)
        Me.CBCallDirect.Name = "CBCallDirect"
        Me.CBCallDirect.Size = New System.Drawing.Size(152, 18)
        Me.CBCallDirect.TabIndex = 39
        Me.CBCallDirect.Text = "Ring nummer från Pyramid"
        Me.CBCallDirect.UseVisualStyleBackColor = True
        Me.CBCallDirect.Visible = False
        '
        'TextNumberToDial
        '
        Me.TextNumberToDial.AcceptsReturn = True
        Me.TextNumberToDial.BackColor = System.Drawing.SystemColors.Window
        Me.TextNumberToDial.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TextNumberToDial.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextNumberToDial.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TextNumberToDial.Location = New System.Drawing.Point(184, 21)
        Me.TextNumberToDial.MaxLength = 0
        Me.TextNumberToDial.Name = "TextNumberToDial"
        Me.TextNumberToDial.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextNumberToDial.Size = New System.Drawing.Size(151, 20)
        Me.TextNumberToDial.TabIndex = 38
        Me.ToolTip1.SetToolTip(Me.TextNumberToDial, "Testa utringning genom att skriva ett telefonnummer här och klicka på ""Ring ut""")
        '
        'TextStatus
        '
        Me.TextStatus.AcceptsReturn = True
        Me.TextStatus.BackColor = System.Drawing.SystemColors.Window
        Me.TextStatus.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.TextStatus.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextStatus.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TextStatus.Location = New System.Drawing.Point(415, 13)
        Me.TextStatus.MaxLength = 0
        Me.TextStatus.Multiline = True
        Me.TextStatus.Name = "TextStatus"
        Me.TextStatus.ReadOnly = True
        Me.TextStatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextStatus.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextStatus.Size = New System.Drawing.Size(436, 366)
        Me.TextStatus.TabIndex = 6
        Me.ToolTip1.SetToolTip(Me.TextStatus, "Här visas en logg över de händelser som genereras. Det mesta i loggen är detalje" & _
                "r som utgår från begrepp som definieras i TAPI.")
        Me.TextStatus.WordWrap = False
        '
        'textPyIP
        '
        Me.textPyIP.Location = New System.Drawing.Point(24, 84)
        Me.textPyIP.Name = "textPyIP"
        Me.textPyIP.Size = New System.Drawing.Size(98, 20)
        Me.textPyIP.TabIndex = 41
        Me.textPyIP.Text = "127.0.0.1"
        Me.ToolTip1.SetToolTip(Me.textPyIP, "Parametrar för Pyramid TCP/IP-server")
        '
        'TextBox1
        '
        Me.TextBox1.BackColor = System.Drawing.Color.LightGray
        Me.TextBox1.Location = New System.Drawing.Point(184, 63)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.Size = New System.Drawing.Size(151, 20)
        Me.TextBox1.TabIndex = 40
        Me.ToolTip1.SetToolTip(Me.TextBox1, "Här visas CallerID vid inringning. Om ""Test mot Pyramid"" är kryssat sänds automati" & _
                "skt motsvarande händelse till Pyramid.")
        '
        'textListenPort
        '
        Me.textListenPort.Location = New System.Drawing.Point(140, 84)
        Me.textListenPort.Name = "textListenPort"
        Me.textListenPort.Size = New System.Drawing.Size(41, 20)
        Me.textListenPort.TabIndex = 37
        Me.textListenPort.Text = "7890"
        Me.ToolTip1.SetToolTip(Me.textListenPort, "Parametrar för Pyramid TCP/IP-server")
        '
        'textPyPort
        '
        Me.textPyPort.Location = New System.Drawing.Point(223, 84)
        Me.textPyPort.Name = "textPyPort"
        Me.textPyPort.Size = New System.Drawing.Size(41, 20)
        Me.textPyPort.TabIndex = 39
        Me.textPyPort.Text = "7889"
        Me.ToolTip1.SetToolTip(Me.textPyPort, "Parametrar för Pyramid TCP/IP-server")
        '
        'PictureHandsetOnHook
        '
        Me.PictureHandsetOnHook.BackColor = System.Drawing.SystemColors.Control
        Me.PictureHandsetOnHook.Cursor = System.Windows.Forms.Cursors.Default
        Me.PictureHandsetOnHook.Enabled = False
        Me.PictureHandsetOnHook.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PictureHandsetOnHook.ForeColor = System.Drawing.SystemColors.ControlText
        Me.PictureHandsetOnHook.Image = CType(resources.GetObject("PictureHandsetOnHook.Image"), System.Drawing.Image)
        Me.PictureHandsetOnHook.Location = New System.Drawing.Point(176, -1)
        Me.PictureHandsetOnHook.Name = "PictureHandsetOnHook"
        Me.PictureHandsetOnHook.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.PictureHandsetOnHook.Size = New System.Drawing.Size(33, 33)
        Me.PictureHandsetOnHook.TabIndex = 23
        Me.PictureHandsetOnHook.TabStop = False
        Me.PictureHandsetOnHook.Visible = False
        '
        'PictureHandsetOffHook
        '
        Me.PictureHandsetOffHook.BackColor = System.Drawing.SystemColors.Control
        Me.PictureHandsetOffHook.Cursor = System.Windows.Forms.Cursors.Default
        Me.PictureHandsetOffHook.Enabled = False
        Me.PictureHandsetOffHook.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PictureHandsetOffHook.ForeColor = System.Drawing.SystemColors.ControlText
        Me.PictureHandsetOffHook.Image = CType(resources.GetObject("PictureHandsetOffHook.Image"), System.Drawing.Image)
        Me.PictureHandsetOffHook.Location = New System.Drawing.Point(163, 525)
        Me.PictureHandsetOffHook.Name = "PictureHandsetOffHook"
        Me.PictureHandsetOffHook.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.PictureHandsetOffHook.Size = New System.Drawing.Size(33, 33)
        Me.PictureHandsetOffHook.TabIndex = 24
        Me.PictureHandsetOffHook.TabStop = False
        Me.PictureHandsetOffHook.Visible = False
        '
        'TimerAutomatedAnsweringDevice
        '
        Me.TimerAutomatedAnsweringDevice.Interval = 5000
        '
        'CommandRecord
        '
        Me.CommandRecord.BackColor = System.Drawing.SystemColors.Control
        Me.CommandRecord.Cursor = System.Windows.Forms.Cursors.Default
        Me.CommandRecord.Enabled = False
        Me.CommandRecord.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CommandRecord.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CommandRecord.Location = New System.Drawing.Point(8, 586)
        Me.CommandRecord.Name = "CommandRecord"
        Me.CommandRecord.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CommandRecord.Size = New System.Drawing.Size(73, 25)
        Me.CommandRecord.TabIndex = 22
        Me.CommandRecord.Text = "Record"
        Me.CommandRecord.UseVisualStyleBackColor = False
        '
        'CommandAnswer
        '
        Me.CommandAnswer.BackColor = System.Drawing.SystemColors.Control
        Me.CommandAnswer.Cursor = System.Windows.Forms.Cursors.Default
        Me.CommandAnswer.Enabled = False
        Me.CommandAnswer.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CommandAnswer.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CommandAnswer.Location = New System.Drawing.Point(712, 483)
        Me.CommandAnswer.Name = "CommandAnswer"
        Me.CommandAnswer.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CommandAnswer.Size = New System.Drawing.Size(73, 25)
        Me.CommandAnswer.TabIndex = 21
        Me.CommandAnswer.Text = "Svara"
        Me.CommandAnswer.UseVisualStyleBackColor = False
        Me.CommandAnswer.Visible = False
        '
        'CommandClear
        '
        Me.CommandClear.BackColor = System.Drawing.SystemColors.Control
        Me.CommandClear.Cursor = System.Windows.Forms.Cursors.Default
        Me.CommandClear.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CommandClear.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CommandClear.Location = New System.Drawing.Point(88, 586)
        Me.CommandClear.Name = "CommandClear"
        Me.CommandClear.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CommandClear.Size = New System.Drawing.Size(73, 25)
        Me.CommandClear.TabIndex = 20
        Me.CommandClear.Text = "Clear"
        Me.CommandClear.UseVisualStyleBackColor = False
        '
        'FrameSpeakerphone
        '
        Me.FrameSpeakerphone.BackColor = System.Drawing.SystemColors.Control
        Me.FrameSpeakerphone.Controls.Add(Me.CommandSPGainApply)
        Me.FrameSpeakerphone.Controls.Add(Me.CommandSPVolumeApply)
        Me.FrameSpeakerphone.Controls.Add(Me.TextSPGain)
        Me.FrameSpeakerphone.Controls.Add(Me.TextSPVolume)
        Me.FrameSpeakerphone.Controls.Add(Me.OptionSPOffHook)
        Me.FrameSpeakerphone.Controls.Add(Me.OptionSPOnHook)
        Me.FrameSpeakerphone.Controls.Add(Me.LabelSPGain)
        Me.FrameSpeakerphone.Controls.Add(Me.LabelSPVolume)
        Me.FrameSpeakerphone.Controls.Add(Me.etRecord1)
        Me.FrameSpeakerphone.Controls.Add(Me.PictureHandsetOnHook)
        Me.FrameSpeakerphone.Controls.Add(Me.CheckLoop)
        Me.FrameSpeakerphone.Controls.Add(Me.etPhone1)
        Me.FrameSpeakerphone.Controls.Add(Me.etPlay1)
        Me.FrameSpeakerphone.Controls.Add(Me.etLine1)
        Me.FrameSpeakerphone.Enabled = False
        Me.FrameSpeakerphone.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FrameSpeakerphone.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FrameSpeakerphone.Location = New System.Drawing.Point(400, 522)
        Me.FrameSpeakerphone.Name = "FrameSpeakerphone"
        Me.FrameSpeakerphone.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.FrameSpeakerphone.Size = New System.Drawing.Size(284, 65)
        Me.FrameSpeakerphone.TabIndex = 11
        Me.FrameSpeakerphone.TabStop = False
        Me.FrameSpeakerphone.Text = "Speakerphone"
        '
        'CommandSPGainApply
        '
        Me.CommandSPGainApply.BackColor = System.Drawing.SystemColors.Control
        Me.CommandSPGainApply.Cursor = System.Windows.Forms.Cursors.Default
        Me.CommandSPGainApply.Enabled = False
        Me.CommandSPGainApply.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CommandSPGainApply.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CommandSPGainApply.Location = New System.Drawing.Point(224, 40)
        Me.CommandSPGainApply.Name = "CommandSPGainApply"
        Me.CommandSPGainApply.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CommandSPGainApply.Size = New System.Drawing.Size(41, 17)
        Me.CommandSPGainApply.TabIndex = 19
        Me.CommandSPGainApply.Text = "Apply"
        Me.CommandSPGainApply.UseVisualStyleBackColor = False
        '
        'CommandSPVolumeApply
        '
        Me.CommandSPVolumeApply.BackColor = System.Drawing.SystemColors.Control
        Me.CommandSPVolumeApply.Cursor = System.Windows.Forms.Cursors.Default
        Me.CommandSPVolumeApply.Enabled = False
        Me.CommandSPVolumeApply.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CommandSPVolumeApply.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CommandSPVolumeApply.Location = New System.Drawing.Point(224, 16)
        Me.CommandSPVolumeApply.Name = "CommandSPVolumeApply"
        Me.CommandSPVolumeApply.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CommandSPVolumeApply.Size = New System.Drawing.Size(41, 17)
        Me.CommandSPVolumeApply.TabIndex = 18
        Me.CommandSPVolumeApply.Text = "Apply"
        Me.CommandSPVolumeApply.UseVisualStyleBackColor = False
        '
        'TextSPGain
        '
        Me.TextSPGain.AcceptsReturn = True
        Me.TextSPGain.BackColor = System.Drawing.SystemColors.Window
        Me.TextSPGain.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TextSPGain.Enabled = False
        Me.TextSPGain.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextSPGain.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TextSPGain.Location = New System.Drawing.Point(176, 40)
        Me.TextSPGain.MaxLength = 0
        Me.TextSPGain.Name = "TextSPGain"
        Me.TextSPGain.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextSPGain.Size = New System.Drawing.Size(41, 20)
        Me.TextSPGain.TabIndex = 17
        Me.TextSPGain.Text = "0"
        '
        'TextSPVolume
        '
        Me.TextSPVolume.AcceptsReturn = True
        Me.TextSPVolume.BackColor = System.Drawing.SystemColors.Window
        Me.TextSPVolume.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TextSPVolume.Enabled = False
        Me.TextSPVolume.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextSPVolume.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TextSPVolume.Location = New System.Drawing.Point(176, 16)
        Me.TextSPVolume.MaxLength = 0
        Me.TextSPVolume.Name = "TextSPVolume"
        Me.TextSPVolume.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextSPVolume.Size = New System.Drawing.Size(41, 20)
        Me.TextSPVolume.TabIndex = 15
        Me.TextSPVolume.Text = "0"
        '
        'OptionSPOffHook
        '
        Me.OptionSPOffHook.BackColor = System.Drawing.SystemColors.Control
        Me.OptionSPOffHook.Cursor = System.Windows.Forms.Cursors.Default
        Me.OptionSPOffHook.Enabled = False
        Me.OptionSPOffHook.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OptionSPOffHook.ForeColor = System.Drawing.SystemColors.ControlText
        Me.OptionSPOffHook.Location = New System.Drawing.Point(8, 40)
        Me.OptionSPOffHook.Name = "OptionSPOffHook"
        Me.OptionSPOffHook.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.OptionSPOffHook.Size = New System.Drawing.Size(73, 17)
        Me.OptionSPOffHook.TabIndex = 13
        Me.OptionSPOffHook.TabStop = True
        Me.OptionSPOffHook.Text = "Off Hook"
        Me.OptionSPOffHook.UseVisualStyleBackColor = False
        '
        'OptionSPOnHook
        '
        Me.OptionSPOnHook.BackColor = System.Drawing.SystemColors.Control
        Me.OptionSPOnHook.Cursor = System.Windows.Forms.Cursors.Default
        Me.OptionSPOnHook.Enabled = False
        Me.OptionSPOnHook.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OptionSPOnHook.ForeColor = System.Drawing.SystemColors.ControlText
        Me.OptionSPOnHook.Location = New System.Drawing.Point(8, 11)
        Me.OptionSPOnHook.Name = "OptionSPOnHook"
        Me.OptionSPOnHook.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.OptionSPOnHook.Size = New System.Drawing.Size(73, 17)
        Me.OptionSPOnHook.TabIndex = 12
        Me.OptionSPOnHook.TabStop = True
        Me.OptionSPOnHook.Text = "On Hook"
        Me.OptionSPOnHook.UseVisualStyleBackColor = False
        '
        'LabelSPGain
        '
        Me.LabelSPGain.BackColor = System.Drawing.SystemColors.Control
        Me.LabelSPGain.Cursor = System.Windows.Forms.Cursors.Default
        Me.LabelSPGain.Enabled = False
        Me.LabelSPGain.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelSPGain.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LabelSPGain.Location = New System.Drawing.Point(128, 40)
        Me.LabelSPGain.Name = "LabelSPGain"
        Me.LabelSPGain.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LabelSPGain.Size = New System.Drawing.Size(49, 17)
        Me.LabelSPGain.TabIndex = 16
        Me.LabelSPGain.Text = "Gain"
        '
        'LabelSPVolume
        '
        Me.LabelSPVolume.BackColor = System.Drawing.SystemColors.Control
        Me.LabelSPVolume.Cursor = System.Windows.Forms.Cursors.Default
        Me.LabelSPVolume.Enabled = False
        Me.LabelSPVolume.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelSPVolume.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LabelSPVolume.Location = New System.Drawing.Point(121, 23)
        Me.LabelSPVolume.Name = "LabelSPVolume"
        Me.LabelSPVolume.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LabelSPVolume.Size = New System.Drawing.Size(49, 17)
        Me.LabelSPVolume.TabIndex = 14
        Me.LabelSPVolume.Text = "Volume"
        '
        'etRecord1
        '
        Me.etRecord1.Location = New System.Drawing.Point(253, 8)
        Me.etRecord1.Name = "etRecord1"
        Me.etRecord1.OcxState = CType(resources.GetObject("etRecord1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.etRecord1.Size = New System.Drawing.Size(24, 24)
        Me.etRecord1.TabIndex = 32
        '
        'CheckLoop
        '
        Me.CheckLoop.BackColor = System.Drawing.SystemColors.Control
        Me.CheckLoop.Cursor = System.Windows.Forms.Cursors.Default
        Me.CheckLoop.Enabled = False
        Me.CheckLoop.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckLoop.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckLoop.Location = New System.Drawing.Point(207, 3)
        Me.CheckLoop.Name = "CheckLoop"
        Me.CheckLoop.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CheckLoop.Size = New System.Drawing.Size(10, 17)
        Me.CheckLoop.TabIndex = 9
        Me.CheckLoop.Text = "Loop"
        Me.CheckLoop.UseVisualStyleBackColor = False
        '
        'etPhone1
        '
        Me.etPhone1.Location = New System.Drawing.Point(253, 8)
        Me.etPhone1.Name = "etPhone1"
        Me.etPhone1.OcxState = CType(resources.GetObject("etPhone1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.etPhone1.Size = New System.Drawing.Size(24, 24)
        Me.etPhone1.TabIndex = 30
        '
        'etPlay1
        '
        Me.etPlay1.Location = New System.Drawing.Point(229, 8)
        Me.etPlay1.Name = "etPlay1"
        Me.etPlay1.OcxState = CType(resources.GetObject("etPlay1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.etPlay1.Size = New System.Drawing.Size(24, 24)
        Me.etPlay1.TabIndex = 31
        '
        'etLine1
        '
        Me.etLine1.Location = New System.Drawing.Point(181, 8)
        Me.etLine1.Name = "etLine1"
        Me.etLine1.OcxState = CType(resources.GetObject("etLine1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.etLine1.Size = New System.Drawing.Size(24, 24)
        Me.etLine1.TabIndex = 29
        '
        'CheckPhone
        '
        Me.CheckPhone.BackColor = System.Drawing.SystemColors.Control
        Me.CheckPhone.Cursor = System.Windows.Forms.Cursors.Default
        Me.CheckPhone.Enabled = False
        Me.CheckPhone.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckPhone.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckPhone.Location = New System.Drawing.Point(8, 546)
        Me.CheckPhone.Name = "CheckPhone"
        Me.CheckPhone.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CheckPhone.Size = New System.Drawing.Size(121, 17)
        Me.CheckPhone.TabIndex = 10
        Me.CheckPhone.Text = "Phone Device"
        Me.CheckPhone.UseVisualStyleBackColor = False
        '
        'TextWaveFile
        '
        Me.TextWaveFile.AcceptsReturn = True
        Me.TextWaveFile.BackColor = System.Drawing.SystemColors.Window
        Me.TextWaveFile.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TextWaveFile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextWaveFile.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TextWaveFile.Location = New System.Drawing.Point(128, 522)
        Me.TextWaveFile.MaxLength = 0
        Me.TextWaveFile.Name = "TextWaveFile"
        Me.TextWaveFile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextWaveFile.Size = New System.Drawing.Size(241, 20)
        Me.TextWaveFile.TabIndex = 8
        Me.TextWaveFile.Text = "Play this wave file when etLine.OnConnect fires!"
        '
        'CheckPlayOnConnect
        '
        Me.CheckPlayOnConnect.BackColor = System.Drawing.SystemColors.Control
        Me.CheckPlayOnConnect.Cursor = System.Windows.Forms.Cursors.Default
        Me.CheckPlayOnConnect.Enabled = False
        Me.CheckPlayOnConnect.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckPlayOnConnect.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CheckPlayOnConnect.Location = New System.Drawing.Point(8, 522)
        Me.CheckPlayOnConnect.Name = "CheckPlayOnConnect"
        Me.CheckPlayOnConnect.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CheckPlayOnConnect.Size = New System.Drawing.Size(113, 17)
        Me.CheckPlayOnConnect.TabIndex = 7
        Me.CheckPlayOnConnect.Text = "Play OnConnect"
        Me.CheckPlayOnConnect.UseVisualStyleBackColor = False
        '
        'CommandHangup
        '
        Me.CommandHangup.BackColor = System.Drawing.SystemColors.Control
        Me.CommandHangup.Cursor = System.Windows.Forms.Cursors.Default
        Me.CommandHangup.Enabled = False
        Me.CommandHangup.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CommandHangup.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CommandHangup.Location = New System.Drawing.Point(659, 479)
        Me.CommandHangup.Name = "CommandHangup"
        Me.CommandHangup.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CommandHangup.Size = New System.Drawing.Size(73, 25)
        Me.CommandHangup.TabIndex = 5
        Me.CommandHangup.Text = "Lägg på"
        Me.CommandHangup.UseVisualStyleBackColor = False
        Me.CommandHangup.Visible = False
        '
        'CommandDial
        '
        Me.CommandDial.BackColor = System.Drawing.SystemColors.Control
        Me.CommandDial.Cursor = System.Windows.Forms.Cursors.Default
        Me.CommandDial.Enabled = False
        Me.CommandDial.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CommandDial.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CommandDial.Location = New System.Drawing.Point(2, 19)
        Me.CommandDial.Name = "CommandDial"
        Me.CommandDial.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CommandDial.Size = New System.Drawing.Size(170, 23)
        Me.CommandDial.TabIndex = 3
        Me.CommandDial.Text = "Ring ut:"
        Me.CommandDial.UseVisualStyleBackColor = False
        '
        'CommandDialtone
        '
        Me.CommandDialtone.BackColor = System.Drawing.SystemColors.Control
        Me.CommandDialtone.Cursor = System.Windows.Forms.Cursors.Default
        Me.CommandDialtone.Enabled = False
        Me.CommandDialtone.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CommandDialtone.ForeColor = System.Drawing.SystemColors.ControlText
        Me.CommandDialtone.Location = New System.Drawing.Point(791, 479)
        Me.CommandDialtone.Name = "CommandDialtone"
        Me.CommandDialtone.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CommandDialtone.Size = New System.Drawing.Size(94, 25)
        Me.CommandDialtone.TabIndex = 2
        Me.CommandDialtone.Text = "Kopplingston?"
        Me.CommandDialtone.UseVisualStyleBackColor = False
        Me.CommandDialtone.Visible = False
        '
        'TAPIDevice
        '
        Me.TAPIDevice.BackColor = System.Drawing.SystemColors.Window
        Me.TAPIDevice.Cursor = System.Windows.Forms.Cursors.Default
        Me.TAPIDevice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TAPIDevice.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TAPIDevice.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TAPIDevice.Location = New System.Drawing.Point(23, 122)
        Me.TAPIDevice.Name = "TAPIDevice"
        Me.TAPIDevice.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TAPIDevice.Size = New System.Drawing.Size(226, 22)
        Me.TAPIDevice.TabIndex = 0
        '
        'LabelRecord
        '
        Me.LabelRecord.Location = New System.Drawing.Point(8, 570)
        Me.LabelRecord.Name = "LabelRecord"
        Me.LabelRecord.Size = New System.Drawing.Size(112, 16)
        Me.LabelRecord.TabIndex = 33
        Me.LabelRecord.Text = "Hold down to record!"
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "Pyramid CTI"
        Me.NotifyIcon1.Visible = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.ToolStripMenuItem2})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(145, 48)
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(144, 22)
        Me.ToolStripMenuItem1.Text = "Inställningar"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(144, 22)
        Me.ToolStripMenuItem2.Text = "Avsluta"
        '
        'Button5
        '
        Me.Button5.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Button5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button5.Location = New System.Drawing.Point(499, 143)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(78, 21)
        Me.Button5.TabIndex = 40
        Me.Button5.Text = "Utringande:"
        Me.Button5.UseVisualStyleBackColor = False
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Button9)
        Me.GroupBox3.Controls.Add(Me.CheckBoxLog)
        Me.GroupBox3.Controls.Add(Me.CheckBoxLock)
        Me.GroupBox3.Controls.Add(Me.Label8)
        Me.GroupBox3.Controls.Add(Me.Typ)
        Me.GroupBox3.Controls.Add(Me.Button8)
        Me.GroupBox3.Controls.Add(Me.Button7)
        Me.GroupBox3.Controls.Add(Me.textListenPort)
        Me.GroupBox3.Controls.Add(Me.Label6)
        Me.GroupBox3.Controls.Add(Me.ApplicationMode)
        Me.GroupBox3.Controls.Add(Me.textPyIP)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Controls.Add(Me.TAPIDevice)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.CheckActive)
        Me.GroupBox3.Controls.Add(Me.Label5)
        Me.GroupBox3.Controls.Add(Me.textPyPort)
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Location = New System.Drawing.Point(8, 6)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(386, 192)
        Me.GroupBox3.TabIndex = 38
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Inställningar"
        '
        'Button9
        '
        Me.Button9.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button9.Location = New System.Drawing.Point(351, 167)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(20, 19)
        Me.Button9.TabIndex = 51
        Me.Button9.Text = "?"
        Me.Button9.UseVisualStyleBackColor = True
        '
        'CheckBoxLog
        '
        Me.CheckBoxLog.AutoSize = True
        Me.CheckBoxLog.Location = New System.Drawing.Point(271, 169)
        Me.CheckBoxLog.Name = "CheckBoxLog"
        Me.CheckBoxLog.Size = New System.Drawing.Size(81, 18)
        Me.CheckBoxLog.TabIndex = 50
        Me.CheckBoxLog.Text = "Skriv loggfil"
        Me.CheckBoxLog.UseVisualStyleBackColor = True
        '
        'CheckBoxLock
        '
        Me.CheckBoxLock.AutoSize = True
        Me.CheckBoxLock.Location = New System.Drawing.Point(271, 147)
        Me.CheckBoxLock.Name = "CheckBoxLock"
        Me.CheckBoxLock.Size = New System.Drawing.Size(74, 18)
        Me.CheckBoxLock.TabIndex = 49
        Me.CheckBoxLock.Text = "Lås enhet"
        Me.CheckBoxLock.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(20, 146)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(25, 14)
        Me.Label8.TabIndex = 48
        Me.Label8.Text = "Typ"
        '
        'Typ
        '
        Me.Typ.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.Typ.FormattingEnabled = True
        Me.Typ.Items.AddRange(New Object() {"Typ 1", "Typ 2", "Typ 3"})
        Me.Typ.Location = New System.Drawing.Point(23, 163)
        Me.Typ.Name = "Typ"
        Me.Typ.Size = New System.Drawing.Size(225, 22)
        Me.Typ.TabIndex = 47
        '
        'Button8
        '
        Me.Button8.Location = New System.Drawing.Point(272, 47)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(80, 19)
        Me.Button8.TabIndex = 46
        Me.Button8.Text = "Button8"
        Me.Button8.UseVisualStyleBackColor = True
        Me.Button8.Visible = False
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(272, 18)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(75, 23)
        Me.Button7.TabIndex = 45
        Me.Button7.Text = "Button7"
        Me.Button7.UseVisualStyleBackColor = True
        Me.Button7.Visible = False
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(23, 24)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(47, 14)
        Me.Label6.TabIndex = 44
        Me.Label6.Text = "Driftläge"
        '
        'ApplicationMode
        '
        Me.ApplicationMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ApplicationMode.FormattingEnabled = True
        Me.ApplicationMode.Items.AddRange(New Object() {"Normaldrift", "Testläge"})
        Me.ApplicationMode.Location = New System.Drawing.Point(24, 41)
        Me.ApplicationMode.Name = "ApplicationMode"
        Me.ApplicationMode.Size = New System.Drawing.Size(225, 22)
        Me.ApplicationMode.TabIndex = 43
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(138, 69)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(80, 14)
        Me.Label3.TabIndex = 36
        Me.Label3.Text = "Lyssna på port"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(21, 108)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(66, 14)
        Me.Label2.TabIndex = 35
        Me.Label2.Text = "TAPI - enhet"
        '
        'CheckActive
        '
        Me.CheckActive.AutoSize = True
        Me.CheckActive.Location = New System.Drawing.Point(271, 125)
        Me.CheckActive.Name = "CheckActive"
        Me.CheckActive.Size = New System.Drawing.Size(50, 18)
        Me.CheckActive.TabIndex = 42
        Me.CheckActive.Text = "Aktiv"
        Me.CheckActive.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(23, 69)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(94, 14)
        Me.Label5.TabIndex = 40
        Me.Label5.Text = "Pyramid IP-adress"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(220, 69)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(69, 14)
        Me.Label4.TabIndex = 38
        Me.Label4.Text = "Sänd på port"
        '
        'GroupBoxTAPI
        '
        Me.GroupBoxTAPI.Controls.Add(Me.TextNumberToDial)
        Me.GroupBoxTAPI.Controls.Add(Me.TextBox1)
        Me.GroupBoxTAPI.Controls.Add(Me.CommandDial)
        Me.GroupBoxTAPI.Controls.Add(Me.Label1)
        Me.GroupBoxTAPI.Enabled = False
        Me.GroupBoxTAPI.Location = New System.Drawing.Point(30, 207)
        Me.GroupBoxTAPI.Name = "GroupBoxTAPI"
        Me.GroupBoxTAPI.Size = New System.Drawing.Size(363, 97)
        Me.GroupBoxTAPI.TabIndex = 36
        Me.GroupBoxTAPI.TabStop = False
        Me.GroupBoxTAPI.Text = "Test mot TAPI-system"
        '
        'Label1
        '
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(2, 62)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(170, 21)
        Me.Label1.TabIndex = 41
        Me.Label1.Text = "Inringande:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Button6
        '
        Me.Button6.Enabled = False
        Me.Button6.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Button6.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button6.Location = New System.Drawing.Point(512, 194)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(66, 21)
        Me.Button6.TabIndex = 39
        Me.Button6.Text = "Inringande:"
        Me.Button6.UseVisualStyleBackColor = False
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(626, 385)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(97, 23)
        Me.Button2.TabIndex = 37
        Me.Button2.Text = "Visa händelser >"
        Me.Button2.UseVisualStyleBackColor = True
        Me.Button2.Visible = False
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(295, 448)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(77, 23)
        Me.Button3.TabIndex = 38
        Me.Button3.Text = "Ok"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(520, 385)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(97, 23)
        Me.Button4.TabIndex = 39
        Me.Button4.Text = "< Dölj"
        Me.Button4.UseVisualStyleBackColor = True
        Me.Button4.Visible = False
        '
        'Clear_Button
        '
        Me.Clear_Button.Location = New System.Drawing.Point(415, 387)
        Me.Clear_Button.Name = "Clear_Button"
        Me.Clear_Button.Size = New System.Drawing.Size(77, 23)
        Me.Clear_Button.TabIndex = 40
        Me.Clear_Button.Text = "Töm"
        Me.Clear_Button.UseVisualStyleBackColor = True
        '
        'CheckTAPI
        '
        Me.CheckTAPI.AutoSize = True
        Me.CheckTAPI.Location = New System.Drawing.Point(9, 207)
        Me.CheckTAPI.Name = "CheckTAPI"
        Me.CheckTAPI.Size = New System.Drawing.Size(15, 14)
        Me.CheckTAPI.TabIndex = 41
        Me.CheckTAPI.UseVisualStyleBackColor = True
        '
        'CheckPyramid
        '
        Me.CheckPyramid.AutoSize = True
        Me.CheckPyramid.Location = New System.Drawing.Point(9, 313)
        Me.CheckPyramid.Name = "CheckPyramid"
        Me.CheckPyramid.Size = New System.Drawing.Size(15, 14)
        Me.CheckPyramid.TabIndex = 42
        Me.CheckPyramid.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Interval = 5000
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(863, 428)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.CheckPyramid)
        Me.Controls.Add(Me.TextStatus)
        Me.Controls.Add(Me.CheckTAPI)
        Me.Controls.Add(Me.CommandDialtone)
        Me.Controls.Add(Me.CBCallDirect)
        Me.Controls.Add(Me.Clear_Button)
        Me.Controls.Add(Me.LabelRecord)
        Me.Controls.Add(Me.CommandRecord)
        Me.Controls.Add(Me.PictureHandsetOffHook)
        Me.Controls.Add(Me.CommandHangup)
        Me.Controls.Add(Me.FrameSpeakerphone)
        Me.Controls.Add(Me.CommandAnswer)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.CommandClear)
        Me.Controls.Add(Me.CheckPhone)
        Me.Controls.Add(Me.TextWaveFile)
        Me.Controls.Add(Me.CheckPlayOnConnect)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.Button5)
        Me.Controls.Add(Me.Button6)
        Me.Controls.Add(Me.GroupBoxPyramid)
        Me.Controls.Add(Me.GroupBoxTAPI)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(76, 101)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Pyramid CTI"
        Me.GroupBoxPyramid.ResumeLayout(False)
        Me.GroupBoxPyramid.PerformLayout()
        CType(Me.PictureHandsetOnHook, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureHandsetOffHook, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FrameSpeakerphone.ResumeLayout(False)
        Me.FrameSpeakerphone.PerformLayout()
        CType(Me.etRecord1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.etPhone1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.etPlay1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.etLine1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBoxTAPI.ResumeLayout(False)
        Me.GroupBoxTAPI.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region
End Class
