<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDeviceInfo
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
        Me.btnOK = New System.Windows.Forms.Button()
        Me.lblModel = New System.Windows.Forms.Label()
        Me.lblModelNumber = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblSerialNumber = New System.Windows.Forms.Label()
        Me.lblHardwareRev = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblFirmwareRev = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblCalDate = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblUnlockCode = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(104, 190)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'lblModel
        '
        Me.lblModel.AutoSize = True
        Me.lblModel.Location = New System.Drawing.Point(25, 35)
        Me.lblModel.Name = "lblModel"
        Me.lblModel.Size = New System.Drawing.Size(43, 13)
        Me.lblModel.TabIndex = 1
        Me.lblModel.Text = "Model#"
        '
        'lblModelNumber
        '
        Me.lblModelNumber.AutoSize = True
        Me.lblModelNumber.Location = New System.Drawing.Point(131, 35)
        Me.lblModelNumber.Name = "lblModelNumber"
        Me.lblModelNumber.Size = New System.Drawing.Size(73, 13)
        Me.lblModelNumber.TabIndex = 2
        Me.lblModelNumber.Text = "ModelNumber"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(25, 55)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Serial#"
        '
        'lblSerialNumber
        '
        Me.lblSerialNumber.AutoSize = True
        Me.lblSerialNumber.Location = New System.Drawing.Point(131, 55)
        Me.lblSerialNumber.Name = "lblSerialNumber"
        Me.lblSerialNumber.Size = New System.Drawing.Size(70, 13)
        Me.lblSerialNumber.TabIndex = 2
        Me.lblSerialNumber.Text = "SerialNumber"
        '
        'lblHardwareRev
        '
        Me.lblHardwareRev.AutoSize = True
        Me.lblHardwareRev.Location = New System.Drawing.Point(131, 75)
        Me.lblHardwareRev.Name = "lblHardwareRev"
        Me.lblHardwareRev.Size = New System.Drawing.Size(76, 13)
        Me.lblHardwareRev.TabIndex = 4
        Me.lblHardwareRev.Text = "Hardware Rev"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(25, 75)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(76, 13)
        Me.Label3.TabIndex = 3
        Me.Label3.Text = "Hardware Rev"
        '
        'lblFirmwareRev
        '
        Me.lblFirmwareRev.AutoSize = True
        Me.lblFirmwareRev.Location = New System.Drawing.Point(131, 95)
        Me.lblFirmwareRev.Name = "lblFirmwareRev"
        Me.lblFirmwareRev.Size = New System.Drawing.Size(72, 13)
        Me.lblFirmwareRev.TabIndex = 6
        Me.lblFirmwareRev.Text = "Firmware Rev"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(25, 95)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(72, 13)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "Firmware Rev"
        '
        'lblCalDate
        '
        Me.lblCalDate.AutoSize = True
        Me.lblCalDate.Location = New System.Drawing.Point(131, 115)
        Me.lblCalDate.Name = "lblCalDate"
        Me.lblCalDate.Size = New System.Drawing.Size(48, 13)
        Me.lblCalDate.TabIndex = 8
        Me.lblCalDate.Text = "Cal Date"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(25, 115)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(82, 13)
        Me.Label5.TabIndex = 7
        Me.Label5.Text = "Calibration Date"
        '
        'lblUnlockCode
        '
        Me.lblUnlockCode.AutoSize = True
        Me.lblUnlockCode.Location = New System.Drawing.Point(131, 137)
        Me.lblUnlockCode.Name = "lblUnlockCode"
        Me.lblUnlockCode.Size = New System.Drawing.Size(69, 13)
        Me.lblUnlockCode.TabIndex = 10
        Me.lblUnlockCode.Text = "Unlock Code"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(25, 137)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(69, 13)
        Me.Label6.TabIndex = 9
        Me.Label6.Text = "Unlock Code"
        '
        'frmDeviceInfo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 225)
        Me.Controls.Add(Me.lblUnlockCode)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.lblCalDate)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.lblFirmwareRev)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.lblHardwareRev)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblSerialNumber)
        Me.Controls.Add(Me.lblModelNumber)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblModel)
        Me.Controls.Add(Me.btnOK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDeviceInfo"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Device Information"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents lblModel As System.Windows.Forms.Label
    Friend WithEvents lblModelNumber As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblSerialNumber As System.Windows.Forms.Label
    Friend WithEvents lblHardwareRev As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblFirmwareRev As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblCalDate As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lblUnlockCode As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
End Class
