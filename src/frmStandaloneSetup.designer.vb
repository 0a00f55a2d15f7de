Partial Class frmStandaloneSetup
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chkAnalog1 = New System.Windows.Forms.CheckBox()
        Me.chkAnalog2 = New System.Windows.Forms.CheckBox()
        Me.chkAnalog3 = New System.Windows.Forms.CheckBox()
        Me.chkAnalog4 = New System.Windows.Forms.CheckBox()
        Me.chkAnalog5 = New System.Windows.Forms.CheckBox()
        Me.chkAnalog6 = New System.Windows.Forms.CheckBox()
        Me.chkAnalog7 = New System.Windows.Forms.CheckBox()
        Me.chkAnalog8 = New System.Windows.Forms.CheckBox()
        Me.btnConfigAnalog1 = New System.Windows.Forms.Button()
        Me.btnConfigAnalog2 = New System.Windows.Forms.Button()
        Me.btnConfigAnalog3 = New System.Windows.Forms.Button()
        Me.btnConfigAnalog4 = New System.Windows.Forms.Button()
        Me.btnConfigAnalog5 = New System.Windows.Forms.Button()
        Me.btnConfigAnalog6 = New System.Windows.Forms.Button()
        Me.btnConfigAnalog7 = New System.Windows.Forms.Button()
        Me.btnConfigAnalog8 = New System.Windows.Forms.Button()
        Me.btnConfigureDevice = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.cmbCh9 = New System.Windows.Forms.ComboBox()
        Me.btnConfigDigital5 = New System.Windows.Forms.Button()
        Me.chkDigital0 = New System.Windows.Forms.CheckBox()
        Me.btnConfigDigital7 = New System.Windows.Forms.Button()
        Me.chkDigital1 = New System.Windows.Forms.CheckBox()
        Me.btnConfigDigital6 = New System.Windows.Forms.Button()
        Me.chkDigital2 = New System.Windows.Forms.CheckBox()
        Me.chkDigital3 = New System.Windows.Forms.CheckBox()
        Me.btnConfigDigital4 = New System.Windows.Forms.Button()
        Me.chkDigital4 = New System.Windows.Forms.CheckBox()
        Me.btnConfigDigital3 = New System.Windows.Forms.Button()
        Me.chkDigital5 = New System.Windows.Forms.CheckBox()
        Me.btnConfigDigital2 = New System.Windows.Forms.Button()
        Me.chkDigital6 = New System.Windows.Forms.CheckBox()
        Me.btnConfigDigital1 = New System.Windows.Forms.Button()
        Me.chkDigital7 = New System.Windows.Forms.CheckBox()
        Me.btnConfigDigital0 = New System.Windows.Forms.Button()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.lblSR = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblIntervalRange = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbIntervalUnits = New System.Windows.Forms.ComboBox()
        Me.txtSampleRate = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnConfigureTrigger = New System.Windows.Forms.Button()
        Me.chkDegreesF = New System.Windows.Forms.CheckBox()
        Me.grpFileStorageMode = New System.Windows.Forms.GroupBox()
        Me.btnConfigRemoteStorage = New System.Windows.Forms.Button()
        Me.chkRemoteStorage = New System.Windows.Forms.CheckBox()
        Me.btnConfigureTimedStorage = New System.Windows.Forms.Button()
        Me.chkTimedStorage = New System.Windows.Forms.CheckBox()
        Me.rbNonTriggerMode = New System.Windows.Forms.RadioButton()
        Me.rbTriggerMode = New System.Windows.Forms.RadioButton()
        Me.rbCircularMode = New System.Windows.Forms.RadioButton()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenReferenceFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveReferenceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ResetToFactoryDefaultToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.grpFileStorageFormat = New System.Windows.Forms.GroupBox()
        Me.chkLocalTime = New System.Windows.Forms.CheckBox()
        Me.rbWelrovanFormat = New System.Windows.Forms.RadioButton()
        Me.rbCSVformat = New System.Windows.Forms.RadioButton()
        Me.chkRecordOnStartup = New System.Windows.Forms.CheckBox()
        Me.btnStartRecord = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.grpFileStorageMode.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.grpFileStorageFormat.SuspendLayout()
        Me.SuspendLayout()
        '
        'chkAnalog1
        '
        Me.chkAnalog1.AutoCheck = False
        Me.chkAnalog1.AutoSize = True
        Me.chkAnalog1.Location = New System.Drawing.Point(16, 32)
        Me.chkAnalog1.Name = "chkAnalog1"
        Me.chkAnalog1.Size = New System.Drawing.Size(47, 17)
        Me.chkAnalog1.TabIndex = 0
        Me.chkAnalog1.Tag = "0"
        Me.chkAnalog1.Text = "CH1"
        Me.chkAnalog1.UseVisualStyleBackColor = True
        '
        'chkAnalog2
        '
        Me.chkAnalog2.AutoCheck = False
        Me.chkAnalog2.AutoSize = True
        Me.chkAnalog2.Location = New System.Drawing.Point(16, 61)
        Me.chkAnalog2.Name = "chkAnalog2"
        Me.chkAnalog2.Size = New System.Drawing.Size(47, 17)
        Me.chkAnalog2.TabIndex = 1
        Me.chkAnalog2.Tag = "1"
        Me.chkAnalog2.Text = "CH2"
        Me.chkAnalog2.UseVisualStyleBackColor = True
        '
        'chkAnalog3
        '
        Me.chkAnalog3.AutoCheck = False
        Me.chkAnalog3.AutoSize = True
        Me.chkAnalog3.Location = New System.Drawing.Point(16, 90)
        Me.chkAnalog3.Name = "chkAnalog3"
        Me.chkAnalog3.Size = New System.Drawing.Size(47, 17)
        Me.chkAnalog3.TabIndex = 2
        Me.chkAnalog3.Tag = "2"
        Me.chkAnalog3.Text = "CH3"
        Me.chkAnalog3.UseVisualStyleBackColor = True
        '
        'chkAnalog4
        '
        Me.chkAnalog4.AutoCheck = False
        Me.chkAnalog4.AutoSize = True
        Me.chkAnalog4.Location = New System.Drawing.Point(16, 119)
        Me.chkAnalog4.Name = "chkAnalog4"
        Me.chkAnalog4.Size = New System.Drawing.Size(47, 17)
        Me.chkAnalog4.TabIndex = 3
        Me.chkAnalog4.Tag = "3"
        Me.chkAnalog4.Text = "CH4"
        Me.chkAnalog4.UseVisualStyleBackColor = True
        '
        'chkAnalog5
        '
        Me.chkAnalog5.AutoCheck = False
        Me.chkAnalog5.AutoSize = True
        Me.chkAnalog5.Location = New System.Drawing.Point(16, 150)
        Me.chkAnalog5.Name = "chkAnalog5"
        Me.chkAnalog5.Size = New System.Drawing.Size(47, 17)
        Me.chkAnalog5.TabIndex = 4
        Me.chkAnalog5.Tag = "4"
        Me.chkAnalog5.Text = "CH5"
        Me.chkAnalog5.UseVisualStyleBackColor = True
        '
        'chkAnalog6
        '
        Me.chkAnalog6.AutoCheck = False
        Me.chkAnalog6.AutoSize = True
        Me.chkAnalog6.Location = New System.Drawing.Point(16, 179)
        Me.chkAnalog6.Name = "chkAnalog6"
        Me.chkAnalog6.Size = New System.Drawing.Size(47, 17)
        Me.chkAnalog6.TabIndex = 5
        Me.chkAnalog6.Tag = "5"
        Me.chkAnalog6.Text = "CH6"
        Me.chkAnalog6.UseVisualStyleBackColor = True
        '
        'chkAnalog7
        '
        Me.chkAnalog7.AutoCheck = False
        Me.chkAnalog7.AutoSize = True
        Me.chkAnalog7.Location = New System.Drawing.Point(16, 208)
        Me.chkAnalog7.Name = "chkAnalog7"
        Me.chkAnalog7.Size = New System.Drawing.Size(47, 17)
        Me.chkAnalog7.TabIndex = 6
        Me.chkAnalog7.Tag = "6"
        Me.chkAnalog7.Text = "CH7"
        Me.chkAnalog7.UseVisualStyleBackColor = True
        '
        'chkAnalog8
        '
        Me.chkAnalog8.AutoCheck = False
        Me.chkAnalog8.AutoSize = True
        Me.chkAnalog8.Location = New System.Drawing.Point(16, 237)
        Me.chkAnalog8.Name = "chkAnalog8"
        Me.chkAnalog8.Size = New System.Drawing.Size(47, 17)
        Me.chkAnalog8.TabIndex = 7
        Me.chkAnalog8.Tag = "7"
        Me.chkAnalog8.Text = "CH8"
        Me.chkAnalog8.UseVisualStyleBackColor = True
        '
        'btnConfigAnalog1
        '
        Me.btnConfigAnalog1.Location = New System.Drawing.Point(69, 28)
        Me.btnConfigAnalog1.Name = "btnConfigAnalog1"
        Me.btnConfigAnalog1.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigAnalog1.TabIndex = 11
        Me.btnConfigAnalog1.Tag = "0"
        Me.btnConfigAnalog1.Text = "Configure"
        Me.btnConfigAnalog1.UseVisualStyleBackColor = True
        '
        'btnConfigAnalog2
        '
        Me.btnConfigAnalog2.Location = New System.Drawing.Point(69, 57)
        Me.btnConfigAnalog2.Name = "btnConfigAnalog2"
        Me.btnConfigAnalog2.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigAnalog2.TabIndex = 12
        Me.btnConfigAnalog2.Tag = "1"
        Me.btnConfigAnalog2.Text = "Configure"
        Me.btnConfigAnalog2.UseVisualStyleBackColor = True
        '
        'btnConfigAnalog3
        '
        Me.btnConfigAnalog3.Location = New System.Drawing.Point(69, 86)
        Me.btnConfigAnalog3.Name = "btnConfigAnalog3"
        Me.btnConfigAnalog3.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigAnalog3.TabIndex = 13
        Me.btnConfigAnalog3.Tag = "2"
        Me.btnConfigAnalog3.Text = "Configure"
        Me.btnConfigAnalog3.UseVisualStyleBackColor = True
        '
        'btnConfigAnalog4
        '
        Me.btnConfigAnalog4.Location = New System.Drawing.Point(69, 115)
        Me.btnConfigAnalog4.Name = "btnConfigAnalog4"
        Me.btnConfigAnalog4.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigAnalog4.TabIndex = 14
        Me.btnConfigAnalog4.Tag = "3"
        Me.btnConfigAnalog4.Text = "Configure"
        Me.btnConfigAnalog4.UseVisualStyleBackColor = True
        '
        'btnConfigAnalog5
        '
        Me.btnConfigAnalog5.Location = New System.Drawing.Point(69, 144)
        Me.btnConfigAnalog5.Name = "btnConfigAnalog5"
        Me.btnConfigAnalog5.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigAnalog5.TabIndex = 15
        Me.btnConfigAnalog5.Tag = "4"
        Me.btnConfigAnalog5.Text = "Configure"
        Me.btnConfigAnalog5.UseVisualStyleBackColor = True
        '
        'btnConfigAnalog6
        '
        Me.btnConfigAnalog6.Location = New System.Drawing.Point(69, 173)
        Me.btnConfigAnalog6.Name = "btnConfigAnalog6"
        Me.btnConfigAnalog6.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigAnalog6.TabIndex = 16
        Me.btnConfigAnalog6.Tag = "5"
        Me.btnConfigAnalog6.Text = "Configure"
        Me.btnConfigAnalog6.UseVisualStyleBackColor = True
        '
        'btnConfigAnalog7
        '
        Me.btnConfigAnalog7.Location = New System.Drawing.Point(69, 202)
        Me.btnConfigAnalog7.Name = "btnConfigAnalog7"
        Me.btnConfigAnalog7.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigAnalog7.TabIndex = 17
        Me.btnConfigAnalog7.Tag = "6"
        Me.btnConfigAnalog7.Text = "Configure"
        Me.btnConfigAnalog7.UseVisualStyleBackColor = True
        '
        'btnConfigAnalog8
        '
        Me.btnConfigAnalog8.Location = New System.Drawing.Point(69, 231)
        Me.btnConfigAnalog8.Name = "btnConfigAnalog8"
        Me.btnConfigAnalog8.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigAnalog8.TabIndex = 18
        Me.btnConfigAnalog8.Tag = "7"
        Me.btnConfigAnalog8.Text = "Configure"
        Me.btnConfigAnalog8.UseVisualStyleBackColor = True
        '
        'btnConfigureDevice
        '
        Me.btnConfigureDevice.Location = New System.Drawing.Point(139, 551)
        Me.btnConfigureDevice.Name = "btnConfigureDevice"
        Me.btnConfigureDevice.Size = New System.Drawing.Size(102, 23)
        Me.btnConfigureDevice.TabIndex = 19
        Me.btnConfigureDevice.Text = "OK"
        Me.btnConfigureDevice.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnConfigAnalog6)
        Me.GroupBox1.Controls.Add(Me.chkAnalog1)
        Me.GroupBox1.Controls.Add(Me.btnConfigAnalog8)
        Me.GroupBox1.Controls.Add(Me.chkAnalog2)
        Me.GroupBox1.Controls.Add(Me.btnConfigAnalog7)
        Me.GroupBox1.Controls.Add(Me.chkAnalog3)
        Me.GroupBox1.Controls.Add(Me.chkAnalog4)
        Me.GroupBox1.Controls.Add(Me.btnConfigAnalog5)
        Me.GroupBox1.Controls.Add(Me.chkAnalog5)
        Me.GroupBox1.Controls.Add(Me.btnConfigAnalog4)
        Me.GroupBox1.Controls.Add(Me.chkAnalog6)
        Me.GroupBox1.Controls.Add(Me.btnConfigAnalog3)
        Me.GroupBox1.Controls.Add(Me.chkAnalog7)
        Me.GroupBox1.Controls.Add(Me.btnConfigAnalog2)
        Me.GroupBox1.Controls.Add(Me.chkAnalog8)
        Me.GroupBox1.Controls.Add(Me.btnConfigAnalog1)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 37)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(227, 266)
        Me.GroupBox1.TabIndex = 20
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Analog Channel Setup"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cmbCh9)
        Me.GroupBox2.Controls.Add(Me.btnConfigDigital5)
        Me.GroupBox2.Controls.Add(Me.chkDigital0)
        Me.GroupBox2.Controls.Add(Me.btnConfigDigital7)
        Me.GroupBox2.Controls.Add(Me.chkDigital1)
        Me.GroupBox2.Controls.Add(Me.btnConfigDigital6)
        Me.GroupBox2.Controls.Add(Me.chkDigital2)
        Me.GroupBox2.Controls.Add(Me.chkDigital3)
        Me.GroupBox2.Controls.Add(Me.btnConfigDigital4)
        Me.GroupBox2.Controls.Add(Me.chkDigital4)
        Me.GroupBox2.Controls.Add(Me.btnConfigDigital3)
        Me.GroupBox2.Controls.Add(Me.chkDigital5)
        Me.GroupBox2.Controls.Add(Me.btnConfigDigital2)
        Me.GroupBox2.Controls.Add(Me.chkDigital6)
        Me.GroupBox2.Controls.Add(Me.btnConfigDigital1)
        Me.GroupBox2.Controls.Add(Me.chkDigital7)
        Me.GroupBox2.Controls.Add(Me.btnConfigDigital0)
        Me.GroupBox2.Location = New System.Drawing.Point(273, 37)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(227, 266)
        Me.GroupBox2.TabIndex = 21
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Tag = "13"
        Me.GroupBox2.Text = "Digital Channel Setup"
        '
        'cmbCh9
        '
        Me.cmbCh9.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCh9.Enabled = False
        Me.cmbCh9.FormattingEnabled = True
        Me.cmbCh9.Location = New System.Drawing.Point(122, 55)
        Me.cmbCh9.Name = "cmbCh9"
        Me.cmbCh9.Size = New System.Drawing.Size(80, 21)
        Me.cmbCh9.TabIndex = 19
        Me.cmbCh9.Tag = "9"
        '
        'btnConfigDigital5
        '
        Me.btnConfigDigital5.Location = New System.Drawing.Point(122, 171)
        Me.btnConfigDigital5.Name = "btnConfigDigital5"
        Me.btnConfigDigital5.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigDigital5.TabIndex = 16
        Me.btnConfigDigital5.Tag = "13"
        Me.btnConfigDigital5.Text = "Configure"
        Me.btnConfigDigital5.UseVisualStyleBackColor = True
        '
        'chkDigital0
        '
        Me.chkDigital0.AutoCheck = False
        Me.chkDigital0.AutoSize = True
        Me.chkDigital0.Location = New System.Drawing.Point(19, 30)
        Me.chkDigital0.Name = "chkDigital0"
        Me.chkDigital0.Size = New System.Drawing.Size(95, 17)
        Me.chkDigital0.TabIndex = 0
        Me.chkDigital0.Tag = "8"
        Me.chkDigital0.Text = "CH9 (Discrete)"
        Me.chkDigital0.UseVisualStyleBackColor = True
        '
        'btnConfigDigital7
        '
        Me.btnConfigDigital7.Location = New System.Drawing.Point(122, 229)
        Me.btnConfigDigital7.Name = "btnConfigDigital7"
        Me.btnConfigDigital7.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigDigital7.TabIndex = 18
        Me.btnConfigDigital7.Tag = "15"
        Me.btnConfigDigital7.Text = "Configure"
        Me.btnConfigDigital7.UseVisualStyleBackColor = True
        '
        'chkDigital1
        '
        Me.chkDigital1.AutoCheck = False
        Me.chkDigital1.AutoSize = True
        Me.chkDigital1.Location = New System.Drawing.Point(19, 59)
        Me.chkDigital1.Name = "chkDigital1"
        Me.chkDigital1.Size = New System.Drawing.Size(85, 17)
        Me.chkDigital1.TabIndex = 1
        Me.chkDigital1.Tag = "9"
        Me.chkDigital1.Text = "CH10 (Rate)"
        Me.chkDigital1.UseVisualStyleBackColor = True
        '
        'btnConfigDigital6
        '
        Me.btnConfigDigital6.Location = New System.Drawing.Point(122, 200)
        Me.btnConfigDigital6.Name = "btnConfigDigital6"
        Me.btnConfigDigital6.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigDigital6.TabIndex = 17
        Me.btnConfigDigital6.Tag = "14"
        Me.btnConfigDigital6.Text = "Configure"
        Me.btnConfigDigital6.UseVisualStyleBackColor = True
        '
        'chkDigital2
        '
        Me.chkDigital2.AutoCheck = False
        Me.chkDigital2.AutoSize = True
        Me.chkDigital2.Location = New System.Drawing.Point(19, 88)
        Me.chkDigital2.Name = "chkDigital2"
        Me.chkDigital2.Size = New System.Drawing.Size(90, 17)
        Me.chkDigital2.TabIndex = 2
        Me.chkDigital2.Tag = "10"
        Me.chkDigital2.Text = "CH11 (Count)"
        Me.chkDigital2.UseVisualStyleBackColor = True
        '
        'chkDigital3
        '
        Me.chkDigital3.AutoCheck = False
        Me.chkDigital3.AutoSize = True
        Me.chkDigital3.Location = New System.Drawing.Point(19, 117)
        Me.chkDigital3.Name = "chkDigital3"
        Me.chkDigital3.Size = New System.Drawing.Size(53, 17)
        Me.chkDigital3.TabIndex = 3
        Me.chkDigital3.Tag = "11"
        Me.chkDigital3.Text = "CH12"
        Me.chkDigital3.UseVisualStyleBackColor = True
        '
        'btnConfigDigital4
        '
        Me.btnConfigDigital4.Location = New System.Drawing.Point(122, 142)
        Me.btnConfigDigital4.Name = "btnConfigDigital4"
        Me.btnConfigDigital4.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigDigital4.TabIndex = 15
        Me.btnConfigDigital4.Tag = "12"
        Me.btnConfigDigital4.Text = "Configure"
        Me.btnConfigDigital4.UseVisualStyleBackColor = True
        '
        'chkDigital4
        '
        Me.chkDigital4.AutoCheck = False
        Me.chkDigital4.AutoSize = True
        Me.chkDigital4.Location = New System.Drawing.Point(19, 148)
        Me.chkDigital4.Name = "chkDigital4"
        Me.chkDigital4.Size = New System.Drawing.Size(53, 17)
        Me.chkDigital4.TabIndex = 4
        Me.chkDigital4.Tag = "12"
        Me.chkDigital4.Text = "CH13"
        Me.chkDigital4.UseVisualStyleBackColor = True
        '
        'btnConfigDigital3
        '
        Me.btnConfigDigital3.Location = New System.Drawing.Point(122, 113)
        Me.btnConfigDigital3.Name = "btnConfigDigital3"
        Me.btnConfigDigital3.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigDigital3.TabIndex = 14
        Me.btnConfigDigital3.Tag = "11"
        Me.btnConfigDigital3.Text = "Configure"
        Me.btnConfigDigital3.UseVisualStyleBackColor = True
        '
        'chkDigital5
        '
        Me.chkDigital5.AutoCheck = False
        Me.chkDigital5.AutoSize = True
        Me.chkDigital5.Location = New System.Drawing.Point(19, 177)
        Me.chkDigital5.Name = "chkDigital5"
        Me.chkDigital5.Size = New System.Drawing.Size(53, 17)
        Me.chkDigital5.TabIndex = 5
        Me.chkDigital5.Tag = "13"
        Me.chkDigital5.Text = "CH14"
        Me.chkDigital5.UseVisualStyleBackColor = True
        '
        'btnConfigDigital2
        '
        Me.btnConfigDigital2.Location = New System.Drawing.Point(122, 84)
        Me.btnConfigDigital2.Name = "btnConfigDigital2"
        Me.btnConfigDigital2.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigDigital2.TabIndex = 13
        Me.btnConfigDigital2.Tag = "10"
        Me.btnConfigDigital2.Text = "Configure"
        Me.btnConfigDigital2.UseVisualStyleBackColor = True
        '
        'chkDigital6
        '
        Me.chkDigital6.AutoCheck = False
        Me.chkDigital6.AutoSize = True
        Me.chkDigital6.Location = New System.Drawing.Point(19, 206)
        Me.chkDigital6.Name = "chkDigital6"
        Me.chkDigital6.Size = New System.Drawing.Size(53, 17)
        Me.chkDigital6.TabIndex = 6
        Me.chkDigital6.Tag = "14"
        Me.chkDigital6.Text = "CH15"
        Me.chkDigital6.UseVisualStyleBackColor = True
        '
        'btnConfigDigital1
        '
        Me.btnConfigDigital1.Location = New System.Drawing.Point(122, 55)
        Me.btnConfigDigital1.Name = "btnConfigDigital1"
        Me.btnConfigDigital1.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigDigital1.TabIndex = 12
        Me.btnConfigDigital1.Tag = "9"
        Me.btnConfigDigital1.Text = "Configure"
        Me.btnConfigDigital1.UseVisualStyleBackColor = True
        '
        'chkDigital7
        '
        Me.chkDigital7.AutoCheck = False
        Me.chkDigital7.AutoSize = True
        Me.chkDigital7.Location = New System.Drawing.Point(19, 235)
        Me.chkDigital7.Name = "chkDigital7"
        Me.chkDigital7.Size = New System.Drawing.Size(53, 17)
        Me.chkDigital7.TabIndex = 7
        Me.chkDigital7.Tag = "15"
        Me.chkDigital7.Text = "CH16"
        Me.chkDigital7.UseVisualStyleBackColor = True
        '
        'btnConfigDigital0
        '
        Me.btnConfigDigital0.Location = New System.Drawing.Point(122, 26)
        Me.btnConfigDigital0.Name = "btnConfigDigital0"
        Me.btnConfigDigital0.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigDigital0.TabIndex = 11
        Me.btnConfigDigital0.Tag = "8"
        Me.btnConfigDigital0.Text = "Configure"
        Me.btnConfigDigital0.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.lblSR)
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Controls.Add(Me.lblIntervalRange)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.cmbIntervalUnits)
        Me.GroupBox3.Controls.Add(Me.txtSampleRate)
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Location = New System.Drawing.Point(273, 314)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(227, 117)
        Me.GroupBox3.TabIndex = 22
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Sampling Interval "
        '
        'lblSR
        '
        Me.lblSR.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.lblSR.Location = New System.Drawing.Point(129, 30)
        Me.lblSR.Name = "lblSR"
        Me.lblSR.Size = New System.Drawing.Size(49, 13)
        Me.lblSR.TabIndex = 30
        Me.lblSR.Text = "1000"
        Me.lblSR.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label4
        '
        Me.Label4.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(177, 30)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(42, 13)
        Me.Label4.TabIndex = 29
        Me.Label4.Text = "S/s/Ch"
        '
        'lblIntervalRange
        '
        Me.lblIntervalRange.Location = New System.Drawing.Point(110, 65)
        Me.lblIntervalRange.Name = "lblIntervalRange"
        Me.lblIntervalRange.Size = New System.Drawing.Size(102, 18)
        Me.lblIntervalRange.TabIndex = 28
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 65)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(92, 13)
        Me.Label2.TabIndex = 26
        Me.Label2.Text = "Selectable Range"
        '
        'cmbIntervalUnits
        '
        Me.cmbIntervalUnits.FormattingEnabled = True
        Me.cmbIntervalUnits.Items.AddRange(New Object() {"S", "mS", "µS"})
        Me.cmbIntervalUnits.Location = New System.Drawing.Point(82, 27)
        Me.cmbIntervalUnits.Name = "cmbIntervalUnits"
        Me.cmbIntervalUnits.Size = New System.Drawing.Size(41, 21)
        Me.cmbIntervalUnits.TabIndex = 25
        '
        'txtSampleRate
        '
        Me.txtSampleRate.Location = New System.Drawing.Point(19, 27)
        Me.txtSampleRate.Name = "txtSampleRate"
        Me.txtSampleRate.Size = New System.Drawing.Size(57, 20)
        Me.txtSampleRate.TabIndex = 24
        Me.txtSampleRate.Text = "10"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(138, 52)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 13)
        Me.Label1.TabIndex = 23
        Me.Label1.Text = "Per channel"
        Me.Label1.Visible = False
        '
        'btnCancel
        '
        Me.btnCancel.AllowDrop = True
        Me.btnCancel.Location = New System.Drawing.Point(273, 551)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(102, 23)
        Me.btnCancel.TabIndex = 23
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnConfigureTrigger
        '
        Me.btnConfigureTrigger.Location = New System.Drawing.Point(127, 28)
        Me.btnConfigureTrigger.Name = "btnConfigureTrigger"
        Me.btnConfigureTrigger.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigureTrigger.TabIndex = 24
        Me.btnConfigureTrigger.Text = "Configure Trigger"
        Me.btnConfigureTrigger.UseVisualStyleBackColor = True
        '
        'chkDegreesF
        '
        Me.chkDegreesF.AutoSize = True
        Me.chkDegreesF.Location = New System.Drawing.Point(292, 465)
        Me.chkDegreesF.Name = "chkDegreesF"
        Me.chkDegreesF.Size = New System.Drawing.Size(180, 17)
        Me.chkDegreesF.TabIndex = 26
        Me.chkDegreesF.TabStop = False
        Me.chkDegreesF.Tag = "8"
        Me.chkDegreesF.Text = "Display temperature in degrees F"
        Me.chkDegreesF.UseVisualStyleBackColor = True
        Me.chkDegreesF.Visible = False
        '
        'grpFileStorageMode
        '
        Me.grpFileStorageMode.Controls.Add(Me.btnConfigRemoteStorage)
        Me.grpFileStorageMode.Controls.Add(Me.chkRemoteStorage)
        Me.grpFileStorageMode.Controls.Add(Me.btnConfigureTimedStorage)
        Me.grpFileStorageMode.Controls.Add(Me.chkTimedStorage)
        Me.grpFileStorageMode.Controls.Add(Me.rbNonTriggerMode)
        Me.grpFileStorageMode.Controls.Add(Me.rbTriggerMode)
        Me.grpFileStorageMode.Controls.Add(Me.rbCircularMode)
        Me.grpFileStorageMode.Controls.Add(Me.btnConfigureTrigger)
        Me.grpFileStorageMode.Location = New System.Drawing.Point(12, 314)
        Me.grpFileStorageMode.Name = "grpFileStorageMode"
        Me.grpFileStorageMode.Size = New System.Drawing.Size(227, 142)
        Me.grpFileStorageMode.TabIndex = 19
        Me.grpFileStorageMode.TabStop = False
        Me.grpFileStorageMode.Text = "File Storage Mode"
        '
        'btnConfigRemoteStorage
        '
        Me.btnConfigRemoteStorage.Location = New System.Drawing.Point(126, 112)
        Me.btnConfigRemoteStorage.Name = "btnConfigRemoteStorage"
        Me.btnConfigRemoteStorage.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigRemoteStorage.TabIndex = 28
        Me.btnConfigRemoteStorage.Text = "Configure "
        Me.btnConfigRemoteStorage.UseVisualStyleBackColor = True
        '
        'chkRemoteStorage
        '
        Me.chkRemoteStorage.AutoSize = True
        Me.chkRemoteStorage.Location = New System.Drawing.Point(15, 115)
        Me.chkRemoteStorage.Name = "chkRemoteStorage"
        Me.chkRemoteStorage.Size = New System.Drawing.Size(103, 17)
        Me.chkRemoteStorage.TabIndex = 27
        Me.chkRemoteStorage.Text = "Remote Storage"
        Me.chkRemoteStorage.UseVisualStyleBackColor = True
        '
        'btnConfigureTimedStorage
        '
        Me.btnConfigureTimedStorage.Location = New System.Drawing.Point(127, 85)
        Me.btnConfigureTimedStorage.Name = "btnConfigureTimedStorage"
        Me.btnConfigureTimedStorage.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigureTimedStorage.TabIndex = 26
        Me.btnConfigureTimedStorage.Text = "Configure "
        Me.btnConfigureTimedStorage.UseVisualStyleBackColor = True
        '
        'chkTimedStorage
        '
        Me.chkTimedStorage.AutoSize = True
        Me.chkTimedStorage.Location = New System.Drawing.Point(16, 88)
        Me.chkTimedStorage.Name = "chkTimedStorage"
        Me.chkTimedStorage.Size = New System.Drawing.Size(95, 17)
        Me.chkTimedStorage.TabIndex = 25
        Me.chkTimedStorage.Text = "Timed Storage"
        Me.chkTimedStorage.UseVisualStyleBackColor = True
        '
        'rbNonTriggerMode
        '
        Me.rbNonTriggerMode.AutoSize = True
        Me.rbNonTriggerMode.Location = New System.Drawing.Point(16, 65)
        Me.rbNonTriggerMode.Name = "rbNonTriggerMode"
        Me.rbNonTriggerMode.Size = New System.Drawing.Size(111, 17)
        Me.rbNonTriggerMode.TabIndex = 2
        Me.rbNonTriggerMode.Text = "Non circular mode"
        Me.rbNonTriggerMode.UseVisualStyleBackColor = True
        '
        'rbTriggerMode
        '
        Me.rbTriggerMode.AutoSize = True
        Me.rbTriggerMode.Location = New System.Drawing.Point(15, 19)
        Me.rbTriggerMode.Name = "rbTriggerMode"
        Me.rbTriggerMode.Size = New System.Drawing.Size(99, 17)
        Me.rbTriggerMode.TabIndex = 1
        Me.rbTriggerMode.Text = "Triggered mode"
        Me.rbTriggerMode.UseVisualStyleBackColor = True
        '
        'rbCircularMode
        '
        Me.rbCircularMode.AutoSize = True
        Me.rbCircularMode.Checked = True
        Me.rbCircularMode.Location = New System.Drawing.Point(16, 42)
        Me.rbCircularMode.Name = "rbCircularMode"
        Me.rbCircularMode.Size = New System.Drawing.Size(89, 17)
        Me.rbCircularMode.TabIndex = 0
        Me.rbCircularMode.TabStop = True
        Me.rbCircularMode.Text = "Circular mode"
        Me.rbCircularMode.UseVisualStyleBackColor = True
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(510, 24)
        Me.MenuStrip1.TabIndex = 27
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenReferenceFileToolStripMenuItem, Me.SaveReferenceToolStripMenuItem, Me.ResetToFactoryDefaultToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        Me.FileToolStripMenuItem.Visible = False
        '
        'OpenReferenceFileToolStripMenuItem
        '
        Me.OpenReferenceFileToolStripMenuItem.Name = "OpenReferenceFileToolStripMenuItem"
        Me.OpenReferenceFileToolStripMenuItem.Size = New System.Drawing.Size(201, 22)
        Me.OpenReferenceFileToolStripMenuItem.Text = "Open Configuration File"
        '
        'SaveReferenceToolStripMenuItem
        '
        Me.SaveReferenceToolStripMenuItem.Name = "SaveReferenceToolStripMenuItem"
        Me.SaveReferenceToolStripMenuItem.Size = New System.Drawing.Size(201, 22)
        Me.SaveReferenceToolStripMenuItem.Text = "Save Configuration File"
        '
        'ResetToFactoryDefaultToolStripMenuItem
        '
        Me.ResetToFactoryDefaultToolStripMenuItem.Name = "ResetToFactoryDefaultToolStripMenuItem"
        Me.ResetToFactoryDefaultToolStripMenuItem.Size = New System.Drawing.Size(201, 22)
        Me.ResetToFactoryDefaultToolStripMenuItem.Text = "Reset to Factory Default"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'grpFileStorageFormat
        '
        Me.grpFileStorageFormat.Controls.Add(Me.chkLocalTime)
        Me.grpFileStorageFormat.Controls.Add(Me.rbWelrovanFormat)
        Me.grpFileStorageFormat.Controls.Add(Me.rbCSVformat)
        Me.grpFileStorageFormat.Location = New System.Drawing.Point(12, 471)
        Me.grpFileStorageFormat.Name = "grpFileStorageFormat"
        Me.grpFileStorageFormat.Size = New System.Drawing.Size(227, 74)
        Me.grpFileStorageFormat.TabIndex = 28
        Me.grpFileStorageFormat.TabStop = False
        Me.grpFileStorageFormat.Text = "File Storage Format"
        '
        'chkLocalTime
        '
        Me.chkLocalTime.AutoSize = True
        Me.chkLocalTime.Location = New System.Drawing.Point(115, 43)
        Me.chkLocalTime.Name = "chkLocalTime"
        Me.chkLocalTime.Size = New System.Drawing.Size(107, 17)
        Me.chkLocalTime.TabIndex = 2
        Me.chkLocalTime.Text = "Display UTC time"
        Me.chkLocalTime.UseVisualStyleBackColor = True
        '
        'rbWelrovanFormat
        '
        Me.rbWelrovanFormat.AutoSize = True
        Me.rbWelrovanFormat.Checked = True
        Me.rbWelrovanFormat.Location = New System.Drawing.Point(15, 19)
        Me.rbWelrovanFormat.Name = "rbWelrovanFormat"
        Me.rbWelrovanFormat.Size = New System.Drawing.Size(96, 17)
        Me.rbWelrovanFormat.TabIndex = 1
        Me.rbWelrovanFormat.TabStop = True
        Me.rbWelrovanFormat.Text = "WelroVan format"
        Me.rbWelrovanFormat.UseVisualStyleBackColor = True
        '
        'rbCSVformat
        '
        Me.rbCSVformat.AutoSize = True
        Me.rbCSVformat.Location = New System.Drawing.Point(16, 42)
        Me.rbCSVformat.Name = "rbCSVformat"
        Me.rbCSVformat.Size = New System.Drawing.Size(78, 17)
        Me.rbCSVformat.TabIndex = 0
        Me.rbCSVformat.Text = "CSV format"
        Me.rbCSVformat.UseVisualStyleBackColor = True
        '
        'chkRecordOnStartup
        '
        Me.chkRecordOnStartup.AutoSize = True
        Me.chkRecordOnStartup.Location = New System.Drawing.Point(292, 496)
        Me.chkRecordOnStartup.Name = "chkRecordOnStartup"
        Me.chkRecordOnStartup.Size = New System.Drawing.Size(146, 17)
        Me.chkRecordOnStartup.TabIndex = 29
        Me.chkRecordOnStartup.TabStop = False
        Me.chkRecordOnStartup.Tag = "8"
        Me.chkRecordOnStartup.Text = "Record on Power Startup"
        Me.chkRecordOnStartup.UseVisualStyleBackColor = True
        '
        'btnStartRecord
        '
        Me.btnStartRecord.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStartRecord.Location = New System.Drawing.Point(395, 551)
        Me.btnStartRecord.Name = "btnStartRecord"
        Me.btnStartRecord.Size = New System.Drawing.Size(102, 23)
        Me.btnStartRecord.TabIndex = 30
        Me.btnStartRecord.Text = "Start Recording"
        Me.btnStartRecord.UseVisualStyleBackColor = True
        Me.btnStartRecord.Visible = False
        '
        'frmStandaloneSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(510, 592)
        Me.Controls.Add(Me.btnStartRecord)
        Me.Controls.Add(Me.chkRecordOnStartup)
        Me.Controls.Add(Me.grpFileStorageFormat)
        Me.Controls.Add(Me.grpFileStorageMode)
        Me.Controls.Add(Me.chkDegreesF)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnConfigureDevice)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.HelpButton = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmStandaloneSetup"
        Me.Text = "Stand alone setup"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.grpFileStorageMode.ResumeLayout(False)
        Me.grpFileStorageMode.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.grpFileStorageFormat.ResumeLayout(False)
        Me.grpFileStorageFormat.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
