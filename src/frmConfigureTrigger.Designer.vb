<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfigureTrigger
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmbTriggerChannel = New System.Windows.Forms.ComboBox()
        Me.lblTriggerChannel = New System.Windows.Forms.Label()
        Me.lblTriggerLevel = New System.Windows.Forms.Label()
        Me.lblUnits = New System.Windows.Forms.Label()
        Me.txtTriggerLevel = New System.Windows.Forms.TextBox()
        Me.rbSlopePos = New System.Windows.Forms.RadioButton()
        Me.grpSlope = New System.Windows.Forms.GroupBox()
        Me.rbSlopeNeg = New System.Windows.Forms.RadioButton()
        Me.lblPreTriggerLength = New System.Windows.Forms.Label()
        Me.txtPreTriggerLength = New System.Windows.Forms.TextBox()
        Me.chkRe_arm = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblHysteresis = New System.Windows.Forms.Label()
        Me.cmbHysteresis = New System.Windows.Forms.ComboBox()
        Me.lblHysteresisUnits = New System.Windows.Forms.Label()
        Me.lblPreSeconds = New System.Windows.Forms.NumericUpDown()
        Me.lblPreMinutes = New System.Windows.Forms.NumericUpDown()
        Me.lblPreHours = New System.Windows.Forms.NumericUpDown()
        Me.lblPreDays = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblFileSize = New System.Windows.Forms.Label()
        Me.grpPreTrigger = New System.Windows.Forms.GroupBox()
        Me.grpPostTrigger = New System.Windows.Forms.GroupBox()
        Me.lblPostHours = New System.Windows.Forms.NumericUpDown()
        Me.lblPostSeconds = New System.Windows.Forms.NumericUpDown()
        Me.lblPostMinutes = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.lblPostDays = New System.Windows.Forms.NumericUpDown()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtPostTriggerLength = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.grpSlope.SuspendLayout()
        CType(Me.lblPreSeconds, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblPreMinutes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblPreHours, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblPreDays, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpPreTrigger.SuspendLayout()
        Me.grpPostTrigger.SuspendLayout()
        CType(Me.lblPostHours, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblPostSeconds, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblPostMinutes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblPostDays, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmbTriggerChannel
        '
        Me.cmbTriggerChannel.FormattingEnabled = True
        Me.cmbTriggerChannel.Location = New System.Drawing.Point(111, 9)
        Me.cmbTriggerChannel.Name = "cmbTriggerChannel"
        Me.cmbTriggerChannel.Size = New System.Drawing.Size(82, 21)
        Me.cmbTriggerChannel.TabIndex = 0
        '
        'lblTriggerChannel
        '
        Me.lblTriggerChannel.AutoSize = True
        Me.lblTriggerChannel.Location = New System.Drawing.Point(12, 12)
        Me.lblTriggerChannel.Name = "lblTriggerChannel"
        Me.lblTriggerChannel.Size = New System.Drawing.Size(90, 13)
        Me.lblTriggerChannel.TabIndex = 1
        Me.lblTriggerChannel.Text = "Trigger channel ="
        '
        'lblTriggerLevel
        '
        Me.lblTriggerLevel.AutoSize = True
        Me.lblTriggerLevel.Location = New System.Drawing.Point(12, 40)
        Me.lblTriggerLevel.Name = "lblTriggerLevel"
        Me.lblTriggerLevel.Size = New System.Drawing.Size(74, 13)
        Me.lblTriggerLevel.TabIndex = 2
        Me.lblTriggerLevel.Text = "Trigger level ="
        '
        'lblUnits
        '
        Me.lblUnits.Location = New System.Drawing.Point(209, 40)
        Me.lblUnits.Name = "lblUnits"
        Me.lblUnits.Size = New System.Drawing.Size(39, 13)
        Me.lblUnits.TabIndex = 3
        '
        'txtTriggerLevel
        '
        Me.txtTriggerLevel.Location = New System.Drawing.Point(111, 36)
        Me.txtTriggerLevel.Name = "txtTriggerLevel"
        Me.txtTriggerLevel.Size = New System.Drawing.Size(82, 20)
        Me.txtTriggerLevel.TabIndex = 4
        Me.txtTriggerLevel.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'rbSlopePos
        '
        Me.rbSlopePos.AutoSize = True
        Me.rbSlopePos.Checked = True
        Me.rbSlopePos.Location = New System.Drawing.Point(16, 28)
        Me.rbSlopePos.Name = "rbSlopePos"
        Me.rbSlopePos.Size = New System.Drawing.Size(31, 17)
        Me.rbSlopePos.TabIndex = 6
        Me.rbSlopePos.TabStop = True
        Me.rbSlopePos.Text = "+"
        Me.rbSlopePos.UseVisualStyleBackColor = True
        '
        'grpSlope
        '
        Me.grpSlope.Controls.Add(Me.rbSlopeNeg)
        Me.grpSlope.Controls.Add(Me.rbSlopePos)
        Me.grpSlope.Location = New System.Drawing.Point(15, 106)
        Me.grpSlope.Name = "grpSlope"
        Me.grpSlope.Size = New System.Drawing.Size(88, 87)
        Me.grpSlope.TabIndex = 7
        Me.grpSlope.TabStop = False
        Me.grpSlope.Text = "Trigger slope"
        '
        'rbSlopeNeg
        '
        Me.rbSlopeNeg.AutoSize = True
        Me.rbSlopeNeg.Location = New System.Drawing.Point(16, 51)
        Me.rbSlopeNeg.Name = "rbSlopeNeg"
        Me.rbSlopeNeg.Size = New System.Drawing.Size(28, 17)
        Me.rbSlopeNeg.TabIndex = 7
        Me.rbSlopeNeg.Text = "-"
        Me.rbSlopeNeg.UseVisualStyleBackColor = True
        '
        'lblPreTriggerLength
        '
        Me.lblPreTriggerLength.AutoSize = True
        Me.lblPreTriggerLength.Location = New System.Drawing.Point(32, 74)
        Me.lblPreTriggerLength.Name = "lblPreTriggerLength"
        Me.lblPreTriggerLength.Size = New System.Drawing.Size(111, 13)
        Me.lblPreTriggerLength.TabIndex = 8
        Me.lblPreTriggerLength.Text = "Scans before trigger ="
        '
        'txtPreTriggerLength
        '
        Me.txtPreTriggerLength.Location = New System.Drawing.Point(154, 71)
        Me.txtPreTriggerLength.Name = "txtPreTriggerLength"
        Me.txtPreTriggerLength.Size = New System.Drawing.Size(82, 20)
        Me.txtPreTriggerLength.TabIndex = 9
        Me.txtPreTriggerLength.Text = "0"
        Me.txtPreTriggerLength.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'chkRe_arm
        '
        Me.chkRe_arm.AutoSize = True
        Me.chkRe_arm.Location = New System.Drawing.Point(15, 216)
        Me.chkRe_arm.Name = "chkRe_arm"
        Me.chkRe_arm.Size = New System.Drawing.Size(116, 17)
        Me.chkRe_arm.TabIndex = 12
        Me.chkRe_arm.Text = "Re-arm after trigger"
        Me.chkRe_arm.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(186, 265)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 13
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(273, 266)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 14
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblHysteresis
        '
        Me.lblHysteresis.AutoSize = True
        Me.lblHysteresis.Location = New System.Drawing.Point(12, 67)
        Me.lblHysteresis.Name = "lblHysteresis"
        Me.lblHysteresis.Size = New System.Drawing.Size(64, 13)
        Me.lblHysteresis.TabIndex = 16
        Me.lblHysteresis.Text = "Hysteresis ="
        '
        'cmbHysteresis
        '
        Me.cmbHysteresis.FormattingEnabled = True
        Me.cmbHysteresis.Location = New System.Drawing.Point(111, 64)
        Me.cmbHysteresis.Name = "cmbHysteresis"
        Me.cmbHysteresis.Size = New System.Drawing.Size(82, 21)
        Me.cmbHysteresis.TabIndex = 15
        '
        'lblHysteresisUnits
        '
        Me.lblHysteresisUnits.Location = New System.Drawing.Point(209, 67)
        Me.lblHysteresisUnits.Name = "lblHysteresisUnits"
        Me.lblHysteresisUnits.Size = New System.Drawing.Size(39, 13)
        Me.lblHysteresisUnits.TabIndex = 17
        '
        'lblPreSeconds
        '
        Me.lblPreSeconds.Location = New System.Drawing.Point(197, 40)
        Me.lblPreSeconds.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.lblPreSeconds.Name = "lblPreSeconds"
        Me.lblPreSeconds.Size = New System.Drawing.Size(39, 20)
        Me.lblPreSeconds.TabIndex = 20
        '
        'lblPreMinutes
        '
        Me.lblPreMinutes.Location = New System.Drawing.Point(145, 40)
        Me.lblPreMinutes.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.lblPreMinutes.Name = "lblPreMinutes"
        Me.lblPreMinutes.Size = New System.Drawing.Size(39, 20)
        Me.lblPreMinutes.TabIndex = 21
        '
        'lblPreHours
        '
        Me.lblPreHours.Location = New System.Drawing.Point(91, 38)
        Me.lblPreHours.Maximum = New Decimal(New Integer() {23, 0, 0, 0})
        Me.lblPreHours.Name = "lblPreHours"
        Me.lblPreHours.Size = New System.Drawing.Size(39, 20)
        Me.lblPreHours.TabIndex = 22
        '
        'lblPreDays
        '
        Me.lblPreDays.Location = New System.Drawing.Point(38, 38)
        Me.lblPreDays.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.lblPreDays.Name = "lblPreDays"
        Me.lblPreDays.Size = New System.Drawing.Size(39, 20)
        Me.lblPreDays.TabIndex = 23
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(35, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(31, 13)
        Me.Label1.TabIndex = 28
        Me.Label1.Text = "Days"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(88, 22)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(35, 13)
        Me.Label2.TabIndex = 29
        Me.Label2.Text = "Hours"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(142, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(44, 13)
        Me.Label3.TabIndex = 30
        Me.Label3.Text = "Minutes"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(194, 24)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(49, 13)
        Me.Label4.TabIndex = 31
        Me.Label4.Text = "Seconds"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(389, 257)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(44, 13)
        Me.Label5.TabIndex = 32
        Me.Label5.Text = "File size"
        '
        'lblFileSize
        '
        Me.lblFileSize.AutoSize = True
        Me.lblFileSize.Location = New System.Drawing.Point(393, 275)
        Me.lblFileSize.Name = "lblFileSize"
        Me.lblFileSize.Size = New System.Drawing.Size(13, 13)
        Me.lblFileSize.TabIndex = 33
        Me.lblFileSize.Text = "0"
        '
        'grpPreTrigger
        '
        Me.grpPreTrigger.Controls.Add(Me.lblPreHours)
        Me.grpPreTrigger.Controls.Add(Me.lblPreSeconds)
        Me.grpPreTrigger.Controls.Add(Me.lblPreMinutes)
        Me.grpPreTrigger.Controls.Add(Me.Label4)
        Me.grpPreTrigger.Controls.Add(Me.lblPreDays)
        Me.grpPreTrigger.Controls.Add(Me.Label3)
        Me.grpPreTrigger.Controls.Add(Me.Label1)
        Me.grpPreTrigger.Controls.Add(Me.Label2)
        Me.grpPreTrigger.Controls.Add(Me.txtPreTriggerLength)
        Me.grpPreTrigger.Controls.Add(Me.lblPreTriggerLength)
        Me.grpPreTrigger.Location = New System.Drawing.Point(247, 19)
        Me.grpPreTrigger.Name = "grpPreTrigger"
        Me.grpPreTrigger.Size = New System.Drawing.Size(270, 100)
        Me.grpPreTrigger.TabIndex = 34
        Me.grpPreTrigger.TabStop = False
        Me.grpPreTrigger.Text = "Pre-trigger length"
        '
        'grpPostTrigger
        '
        Me.grpPostTrigger.Controls.Add(Me.lblPostHours)
        Me.grpPostTrigger.Controls.Add(Me.lblPostSeconds)
        Me.grpPostTrigger.Controls.Add(Me.lblPostMinutes)
        Me.grpPostTrigger.Controls.Add(Me.Label6)
        Me.grpPostTrigger.Controls.Add(Me.lblPostDays)
        Me.grpPostTrigger.Controls.Add(Me.Label7)
        Me.grpPostTrigger.Controls.Add(Me.Label8)
        Me.grpPostTrigger.Controls.Add(Me.Label9)
        Me.grpPostTrigger.Controls.Add(Me.txtPostTriggerLength)
        Me.grpPostTrigger.Controls.Add(Me.Label10)
        Me.grpPostTrigger.Location = New System.Drawing.Point(247, 134)
        Me.grpPostTrigger.Name = "grpPostTrigger"
        Me.grpPostTrigger.Size = New System.Drawing.Size(270, 100)
        Me.grpPostTrigger.TabIndex = 35
        Me.grpPostTrigger.TabStop = False
        Me.grpPostTrigger.Text = "Post-trigger length"
        '
        'lblPostHours
        '
        Me.lblPostHours.Location = New System.Drawing.Point(91, 37)
        Me.lblPostHours.Maximum = New Decimal(New Integer() {23, 0, 0, 0})
        Me.lblPostHours.Name = "lblPostHours"
        Me.lblPostHours.Size = New System.Drawing.Size(39, 20)
        Me.lblPostHours.TabIndex = 22
        '
        'lblPostSeconds
        '
        Me.lblPostSeconds.Location = New System.Drawing.Point(197, 39)
        Me.lblPostSeconds.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.lblPostSeconds.Name = "lblPostSeconds"
        Me.lblPostSeconds.Size = New System.Drawing.Size(39, 20)
        Me.lblPostSeconds.TabIndex = 20
        '
        'lblPostMinutes
        '
        Me.lblPostMinutes.Location = New System.Drawing.Point(145, 39)
        Me.lblPostMinutes.Maximum = New Decimal(New Integer() {59, 0, 0, 0})
        Me.lblPostMinutes.Name = "lblPostMinutes"
        Me.lblPostMinutes.Size = New System.Drawing.Size(39, 20)
        Me.lblPostMinutes.TabIndex = 21
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(194, 23)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(49, 13)
        Me.Label6.TabIndex = 31
        Me.Label6.Text = "Seconds"
        '
        'lblPostDays
        '
        Me.lblPostDays.Location = New System.Drawing.Point(38, 37)
        Me.lblPostDays.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.lblPostDays.Name = "lblPostDays"
        Me.lblPostDays.Size = New System.Drawing.Size(39, 20)
        Me.lblPostDays.TabIndex = 23
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(142, 23)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(44, 13)
        Me.Label7.TabIndex = 30
        Me.Label7.Text = "Minutes"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(35, 21)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(31, 13)
        Me.Label8.TabIndex = 28
        Me.Label8.Text = "Days"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(88, 21)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(35, 13)
        Me.Label9.TabIndex = 29
        Me.Label9.Text = "Hours"
        '
        'txtPostTriggerLength
        '
        Me.txtPostTriggerLength.Location = New System.Drawing.Point(154, 70)
        Me.txtPostTriggerLength.Name = "txtPostTriggerLength"
        Me.txtPostTriggerLength.Size = New System.Drawing.Size(82, 20)
        Me.txtPostTriggerLength.TabIndex = 9
        Me.txtPostTriggerLength.Text = "0"
        Me.txtPostTriggerLength.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(32, 73)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(102, 13)
        Me.Label10.TabIndex = 8
        Me.Label10.Text = "Scans after trigger ="
        '
        'frmConfigureTrigger
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(532, 308)
        Me.Controls.Add(Me.grpPostTrigger)
        Me.Controls.Add(Me.grpPreTrigger)
        Me.Controls.Add(Me.lblFileSize)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.lblHysteresisUnits)
        Me.Controls.Add(Me.lblHysteresis)
        Me.Controls.Add(Me.cmbHysteresis)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.chkRe_arm)
        Me.Controls.Add(Me.grpSlope)
        Me.Controls.Add(Me.txtTriggerLevel)
        Me.Controls.Add(Me.lblUnits)
        Me.Controls.Add(Me.lblTriggerLevel)
        Me.Controls.Add(Me.lblTriggerChannel)
        Me.Controls.Add(Me.cmbTriggerChannel)
        Me.Name = "frmConfigureTrigger"
        Me.Text = "Triggered Storage"
        Me.grpSlope.ResumeLayout(False)
        Me.grpSlope.PerformLayout()
        CType(Me.lblPreSeconds, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblPreMinutes, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblPreHours, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblPreDays, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpPreTrigger.ResumeLayout(False)
        Me.grpPreTrigger.PerformLayout()
        Me.grpPostTrigger.ResumeLayout(False)
        Me.grpPostTrigger.PerformLayout()
        CType(Me.lblPostHours, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblPostSeconds, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblPostMinutes, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblPostDays, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmbTriggerChannel As System.Windows.Forms.ComboBox
    Friend WithEvents lblTriggerChannel As System.Windows.Forms.Label
    Friend WithEvents lblTriggerLevel As System.Windows.Forms.Label
    Friend WithEvents lblUnits As System.Windows.Forms.Label
    Friend WithEvents txtTriggerLevel As System.Windows.Forms.TextBox
    Friend WithEvents rbSlopePos As System.Windows.Forms.RadioButton
    Friend WithEvents grpSlope As System.Windows.Forms.GroupBox
    Friend WithEvents rbSlopeNeg As System.Windows.Forms.RadioButton
    Friend WithEvents lblPreTriggerLength As System.Windows.Forms.Label
    Friend WithEvents txtPreTriggerLength As System.Windows.Forms.TextBox
    Friend WithEvents chkRe_arm As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblHysteresis As System.Windows.Forms.Label
    Friend WithEvents cmbHysteresis As System.Windows.Forms.ComboBox
    Friend WithEvents lblHysteresisUnits As System.Windows.Forms.Label
    Friend WithEvents lblPreSeconds As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblPreMinutes As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblPreHours As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblPreDays As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblFileSize As System.Windows.Forms.Label
    Friend WithEvents grpPreTrigger As System.Windows.Forms.GroupBox
    Friend WithEvents grpPostTrigger As System.Windows.Forms.GroupBox
    Friend WithEvents lblPostHours As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblPostSeconds As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblPostMinutes As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lblPostDays As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtPostTriggerLength As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
End Class
