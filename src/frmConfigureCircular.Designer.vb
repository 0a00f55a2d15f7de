<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfigureCircular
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
        Me.lblPreTriggerLength = New System.Windows.Forms.Label()
        Me.txtScanCount = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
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
        CType(Me.lblPreSeconds, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblPreMinutes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblPreHours, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.lblPreDays, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpPreTrigger.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblPreTriggerLength
        '
        Me.lblPreTriggerLength.AutoSize = True
        Me.lblPreTriggerLength.Location = New System.Drawing.Point(32, 74)
        Me.lblPreTriggerLength.Name = "lblPreTriggerLength"
        Me.lblPreTriggerLength.Size = New System.Drawing.Size(88, 13)
        Me.lblPreTriggerLength.TabIndex = 8
        Me.lblPreTriggerLength.Text = "Scans to record="
        '
        'txtScanCount
        '
        Me.txtScanCount.Location = New System.Drawing.Point(154, 71)
        Me.txtScanCount.Name = "txtScanCount"
        Me.txtScanCount.Size = New System.Drawing.Size(82, 20)
        Me.txtScanCount.TabIndex = 9
        Me.txtScanCount.Text = "0"
        Me.txtScanCount.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(69, 181)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 13
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(177, 181)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 14
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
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
        Me.Label5.Location = New System.Drawing.Point(111, 129)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(44, 13)
        Me.Label5.TabIndex = 32
        Me.Label5.Text = "File size"
        '
        'lblFileSize
        '
        Me.lblFileSize.AutoSize = True
        Me.lblFileSize.Location = New System.Drawing.Point(115, 147)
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
        Me.grpPreTrigger.Controls.Add(Me.txtScanCount)
        Me.grpPreTrigger.Controls.Add(Me.lblPreTriggerLength)
        Me.grpPreTrigger.Location = New System.Drawing.Point(23, 12)
        Me.grpPreTrigger.Name = "grpPreTrigger"
        Me.grpPreTrigger.Size = New System.Drawing.Size(270, 100)
        Me.grpPreTrigger.TabIndex = 34
        Me.grpPreTrigger.TabStop = False
        Me.grpPreTrigger.Text = "Recording length"
        '
        'frmConfigureCircular
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(316, 230)
        Me.Controls.Add(Me.grpPreTrigger)
        Me.Controls.Add(Me.lblFileSize)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Name = "frmConfigureCircular"
        Me.Text = "File Storage"
        CType(Me.lblPreSeconds, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblPreMinutes, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblPreHours, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.lblPreDays, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpPreTrigger.ResumeLayout(False)
        Me.grpPreTrigger.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblPreTriggerLength As System.Windows.Forms.Label
    Friend WithEvents txtScanCount As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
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
End Class
