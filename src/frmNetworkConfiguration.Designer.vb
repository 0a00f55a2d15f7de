<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNetworkConfiguration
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
        Me.rbStaticIP = New System.Windows.Forms.RadioButton()
        Me.rbDHCP = New System.Windows.Forms.RadioButton()
        Me.lblIPAddress = New System.Windows.Forms.Label()
        Me.txtIPAddress = New System.Windows.Forms.TextBox()
        Me.txtNetmask = New System.Windows.Forms.TextBox()
        Me.lblNetmask = New System.Windows.Forms.Label()
        Me.txtGateway = New System.Windows.Forms.TextBox()
        Me.lblGateway = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'rbStaticIP
        '
        Me.rbStaticIP.AutoSize = True
        Me.rbStaticIP.Checked = True
        Me.rbStaticIP.Location = New System.Drawing.Point(25, 24)
        Me.rbStaticIP.Name = "rbStaticIP"
        Me.rbStaticIP.Size = New System.Drawing.Size(128, 17)
        Me.rbStaticIP.TabIndex = 0
        Me.rbStaticIP.TabStop = True
        Me.rbStaticIP.Text = "Specify an IP address"
        Me.rbStaticIP.UseVisualStyleBackColor = True
        '
        'rbDHCP
        '
        Me.rbDHCP.AutoSize = True
        Me.rbDHCP.Location = New System.Drawing.Point(180, 24)
        Me.rbDHCP.Name = "rbDHCP"
        Me.rbDHCP.Size = New System.Drawing.Size(55, 17)
        Me.rbDHCP.TabIndex = 1
        Me.rbDHCP.Text = "DHCP"
        Me.rbDHCP.UseVisualStyleBackColor = True
        '
        'lblIPAddress
        '
        Me.lblIPAddress.AutoSize = True
        Me.lblIPAddress.Location = New System.Drawing.Point(22, 65)
        Me.lblIPAddress.Name = "lblIPAddress"
        Me.lblIPAddress.Size = New System.Drawing.Size(61, 13)
        Me.lblIPAddress.TabIndex = 2
        Me.lblIPAddress.Text = "IP Address:"
        '
        'txtIPAddress
        '
        Me.txtIPAddress.Location = New System.Drawing.Point(89, 62)
        Me.txtIPAddress.Name = "txtIPAddress"
        Me.txtIPAddress.Size = New System.Drawing.Size(146, 20)
        Me.txtIPAddress.TabIndex = 3
        Me.txtIPAddress.Text = "test"
        '
        'txtNetmask
        '
        Me.txtNetmask.Location = New System.Drawing.Point(89, 99)
        Me.txtNetmask.Name = "txtNetmask"
        Me.txtNetmask.Size = New System.Drawing.Size(146, 20)
        Me.txtNetmask.TabIndex = 5
        '
        'lblNetmask
        '
        Me.lblNetmask.AutoSize = True
        Me.lblNetmask.Location = New System.Drawing.Point(22, 102)
        Me.lblNetmask.Name = "lblNetmask"
        Me.lblNetmask.Size = New System.Drawing.Size(52, 13)
        Me.lblNetmask.TabIndex = 4
        Me.lblNetmask.Text = "Netmask:"
        '
        'txtGateway
        '
        Me.txtGateway.Location = New System.Drawing.Point(89, 136)
        Me.txtGateway.Name = "txtGateway"
        Me.txtGateway.Size = New System.Drawing.Size(146, 20)
        Me.txtGateway.TabIndex = 7
        '
        'lblGateway
        '
        Me.lblGateway.AutoSize = True
        Me.lblGateway.Location = New System.Drawing.Point(22, 139)
        Me.lblGateway.Name = "lblGateway"
        Me.lblGateway.Size = New System.Drawing.Size(52, 13)
        Me.lblGateway.TabIndex = 6
        Me.lblGateway.Text = "Gateway:"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(25, 185)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 8
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(160, 185)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmNetworkConfiguration
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(266, 235)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtGateway)
        Me.Controls.Add(Me.lblGateway)
        Me.Controls.Add(Me.txtNetmask)
        Me.Controls.Add(Me.lblNetmask)
        Me.Controls.Add(Me.txtIPAddress)
        Me.Controls.Add(Me.lblIPAddress)
        Me.Controls.Add(Me.rbDHCP)
        Me.Controls.Add(Me.rbStaticIP)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.HelpButton = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmNetworkConfiguration"
        Me.Text = "Network Configuration"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents rbStaticIP As System.Windows.Forms.RadioButton
    Friend WithEvents rbDHCP As System.Windows.Forms.RadioButton
    Friend WithEvents lblIPAddress As System.Windows.Forms.Label
    Friend WithEvents txtIPAddress As System.Windows.Forms.TextBox
    Friend WithEvents txtNetmask As System.Windows.Forms.TextBox
    Friend WithEvents lblNetmask As System.Windows.Forms.Label
    Friend WithEvents txtGateway As System.Windows.Forms.TextBox
    Friend WithEvents lblGateway As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
