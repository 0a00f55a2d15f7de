Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Timer1old = New System.Windows.Forms.Timer(Me.components)
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.Model = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.SerialNumber = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Status = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Family = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Address = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.btnStartWelroVan = New System.Windows.Forms.Button()
        Me.chkRunSynced = New System.Windows.Forms.CheckBox()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ConfigureToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SetClockToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConfigureEthernetToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AssignIPAddressToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SelectNetworkAdapterToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConfigureChannelsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeviceInfoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DigitalIODirectionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FileManagementToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChangeDescriptionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendDataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RestoreDefaultConfigurationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExpertModeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ViewStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DeviceInfoMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EnterUnlockCodeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.EnableDebuggingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenHardwareManualToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenDataFileLocationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CreateLogFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CheckForUpgradeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ConfigureDeviceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AboutHardwareManagerToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenDataFileLocationToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenHardwareManualToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConfigDeviceToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnUpdateList = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnStartRecording = New System.Windows.Forms.Button()
        Me.btnViewLiveData = New System.Windows.Forms.Button()
        Me.MenuStrip1.SuspendLayout()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ListView1
        '
        Me.ListView1.Alignment = System.Windows.Forms.ListViewAlignment.Default
        Me.ListView1.AutoArrange = False
        Me.ListView1.CheckBoxes = True
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.Model, Me.SerialNumber, Me.Status, Me.Family, Me.Address})
        Me.ListView1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListView1.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.ListView1.HideSelection = False
        Me.ListView1.Location = New System.Drawing.Point(0, 27)
        Me.ListView1.MultiSelect = False
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(451, 189)
        Me.ListView1.TabIndex = 10
        Me.ListView1.UseCompatibleStateImageBehavior = False
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'Model
        '
        Me.Model.Text = "Model"
        Me.Model.Width = 0
        '
        'SerialNumber
        '
        Me.SerialNumber.Text = "Serial Number"
        '
        'Status
        '
        Me.Status.Text = "Status"
        '
        'Family
        '
        Me.Family.Text = "Family"
        Me.Family.Width = 0
        '
        'Address
        '
        Me.Address.Text = ""
        Me.Address.Width = 0
        '
        'btnStartWelroVan
        '
        Me.btnStartWelroVan.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStartWelroVan.Location = New System.Drawing.Point(39, 233)
        Me.btnStartWelroVan.Name = "btnStartWelroVan"
        Me.btnStartWelroVan.Size = New System.Drawing.Size(107, 41)
        Me.btnStartWelroVan.TabIndex = 11
        Me.btnStartWelroVan.Text = "Start WelroVan Software"
        Me.btnStartWelroVan.UseVisualStyleBackColor = True
        '
        'chkRunSynced
        '
        Me.chkRunSynced.AutoSize = True
        Me.chkRunSynced.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.chkRunSynced.Checked = True
        Me.chkRunSynced.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRunSynced.Enabled = False
        Me.chkRunSynced.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkRunSynced.Location = New System.Drawing.Point(298, 256)
        Me.chkRunSynced.Name = "chkRunSynced"
        Me.chkRunSynced.Size = New System.Drawing.Size(153, 19)
        Me.chkRunSynced.TabIndex = 12
        Me.chkRunSynced.TabStop = False
        Me.chkRunSynced.Text = "Enable ChannelStretch"
        Me.chkRunSynced.UseVisualStyleBackColor = True
        Me.chkRunSynced.Visible = False
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ConfigureToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(451, 24)
        Me.MenuStrip1.TabIndex = 14
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ConfigureToolStripMenuItem
        '
        Me.ConfigureToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SetClockToolStripMenuItem, Me.ConfigureEthernetToolStripMenuItem, Me.ConfigureChannelsToolStripMenuItem, Me.DeviceInfoToolStripMenuItem, Me.DigitalIODirectionToolStripMenuItem, Me.FileManagementToolStripMenuItem, Me.ChangeDescriptionToolStripMenuItem, Me.SendDataToolStripMenuItem, Me.RestoreDefaultConfigurationToolStripMenuItem, Me.ExpertModeToolStripMenuItem})
        Me.ConfigureToolStripMenuItem.Name = "ConfigureToolStripMenuItem"
        Me.ConfigureToolStripMenuItem.Size = New System.Drawing.Size(72, 20)
        Me.ConfigureToolStripMenuItem.Text = "Configure"
        '
        'SetClockToolStripMenuItem
        '
        Me.SetClockToolStripMenuItem.Name = "SetClockToolStripMenuItem"
        Me.SetClockToolStripMenuItem.Size = New System.Drawing.Size(261, 22)
        Me.SetClockToolStripMenuItem.Text = "Set Clock"
        '
        'ConfigureEthernetToolStripMenuItem
        '
        Me.ConfigureEthernetToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AssignIPAddressToolStripMenuItem, Me.SelectNetworkAdapterToolStripMenuItem})
        Me.ConfigureEthernetToolStripMenuItem.Name = "ConfigureEthernetToolStripMenuItem"
        Me.ConfigureEthernetToolStripMenuItem.Size = New System.Drawing.Size(261, 22)
        Me.ConfigureEthernetToolStripMenuItem.Text = "Ethernet Settings"
        '
        'AssignIPAddressToolStripMenuItem
        '
        Me.AssignIPAddressToolStripMenuItem.Name = "AssignIPAddressToolStripMenuItem"
        Me.AssignIPAddressToolStripMenuItem.Size = New System.Drawing.Size(198, 22)
        Me.AssignIPAddressToolStripMenuItem.Text = "Assign IP Address"
        '
        'SelectNetworkAdapterToolStripMenuItem
        '
        Me.SelectNetworkAdapterToolStripMenuItem.Enabled = False
        Me.SelectNetworkAdapterToolStripMenuItem.Name = "SelectNetworkAdapterToolStripMenuItem"
        Me.SelectNetworkAdapterToolStripMenuItem.Size = New System.Drawing.Size(198, 22)
        Me.SelectNetworkAdapterToolStripMenuItem.Text = "Select Network Adapter"
        Me.SelectNetworkAdapterToolStripMenuItem.Visible = False
        '
        'ConfigureChannelsToolStripMenuItem
        '
        Me.ConfigureChannelsToolStripMenuItem.Name = "ConfigureChannelsToolStripMenuItem"
        Me.ConfigureChannelsToolStripMenuItem.Size = New System.Drawing.Size(261, 22)
        Me.ConfigureChannelsToolStripMenuItem.Text = "Stand Alone Setup"
        '
        'DeviceInfoToolStripMenuItem
        '
        Me.DeviceInfoToolStripMenuItem.Name = "DeviceInfoToolStripMenuItem"
        Me.DeviceInfoToolStripMenuItem.Size = New System.Drawing.Size(261, 22)
        Me.DeviceInfoToolStripMenuItem.Text = "Device Information"
        Me.DeviceInfoToolStripMenuItem.Visible = False
        '
        'DigitalIODirectionToolStripMenuItem
        '
        Me.DigitalIODirectionToolStripMenuItem.Name = "DigitalIODirectionToolStripMenuItem"
        Me.DigitalIODirectionToolStripMenuItem.Size = New System.Drawing.Size(261, 22)
        Me.DigitalIODirectionToolStripMenuItem.Text = "Set Digiall I/O Direction"
        Me.DigitalIODirectionToolStripMenuItem.Visible = False
        '
        'FileManagementToolStripMenuItem
        '
        Me.FileManagementToolStripMenuItem.Name = "FileManagementToolStripMenuItem"
        Me.FileManagementToolStripMenuItem.Size = New System.Drawing.Size(261, 22)
        Me.FileManagementToolStripMenuItem.Text = "File Management (Removable Disk)"
        '
        'ChangeDescriptionToolStripMenuItem
        '
        Me.ChangeDescriptionToolStripMenuItem.Enabled = False
        Me.ChangeDescriptionToolStripMenuItem.Name = "ChangeDescriptionToolStripMenuItem"
        Me.ChangeDescriptionToolStripMenuItem.Size = New System.Drawing.Size(261, 22)
        Me.ChangeDescriptionToolStripMenuItem.Text = "Change Description"
        Me.ChangeDescriptionToolStripMenuItem.Visible = False
        '
        'SendDataToolStripMenuItem
        '
        Me.SendDataToolStripMenuItem.Enabled = False
        Me.SendDataToolStripMenuItem.Name = "SendDataToolStripMenuItem"
        Me.SendDataToolStripMenuItem.Size = New System.Drawing.Size(261, 22)
        Me.SendDataToolStripMenuItem.Text = "Send Command"
        Me.SendDataToolStripMenuItem.Visible = False
        '
        'RestoreDefaultConfigurationToolStripMenuItem
        '
        Me.RestoreDefaultConfigurationToolStripMenuItem.Name = "RestoreDefaultConfigurationToolStripMenuItem"
        Me.RestoreDefaultConfigurationToolStripMenuItem.Size = New System.Drawing.Size(261, 22)
        Me.RestoreDefaultConfigurationToolStripMenuItem.Text = "Restore Default Configuration"
        Me.RestoreDefaultConfigurationToolStripMenuItem.Visible = False
        '
        'ExpertModeToolStripMenuItem
        '
        Me.ExpertModeToolStripMenuItem.CheckOnClick = True
        Me.ExpertModeToolStripMenuItem.Name = "ExpertModeToolStripMenuItem"
        Me.ExpertModeToolStripMenuItem.Size = New System.Drawing.Size(261, 22)
        Me.ExpertModeToolStripMenuItem.Text = "Expert Mode"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ViewStripMenuItem, Me.DeviceInfoMenuItem, Me.EnterUnlockCodeToolStripMenuItem, Me.ToolStripMenuItem1, Me.EnableDebuggingToolStripMenuItem, Me.OpenHardwareManualToolStripMenuItem, Me.OpenDataFileLocationToolStripMenuItem, Me.CreateLogFileToolStripMenuItem, Me.CheckForUpgradeToolStripMenuItem, Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'ViewStripMenuItem
        '
        Me.ViewStripMenuItem.Name = "ViewStripMenuItem"
        Me.ViewStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.ViewStripMenuItem.Text = "View Help"
        '
        'DeviceInfoMenuItem
        '
        Me.DeviceInfoMenuItem.Name = "DeviceInfoMenuItem"
        Me.DeviceInfoMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.DeviceInfoMenuItem.Text = "Device Info"
        '
        'EnterUnlockCodeToolStripMenuItem
        '
        Me.EnterUnlockCodeToolStripMenuItem.Name = "EnterUnlockCodeToolStripMenuItem"
        Me.EnterUnlockCodeToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.EnterUnlockCodeToolStripMenuItem.Text = "Unlock device"
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Enabled = False
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(212, 22)
        Me.ToolStripMenuItem1.Text = "Open quick start guide"
        Me.ToolStripMenuItem1.Visible = False
        '
        'EnableDebuggingToolStripMenuItem
        '
        Me.EnableDebuggingToolStripMenuItem.Name = "EnableDebuggingToolStripMenuItem"
        Me.EnableDebuggingToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.EnableDebuggingToolStripMenuItem.Text = "Enable debug messages"
        '
        'OpenHardwareManualToolStripMenuItem
        '
        Me.OpenHardwareManualToolStripMenuItem.Enabled = False
        Me.OpenHardwareManualToolStripMenuItem.Name = "OpenHardwareManualToolStripMenuItem"
        Me.OpenHardwareManualToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.OpenHardwareManualToolStripMenuItem.Text = "Open Hardware Manual"
        Me.OpenHardwareManualToolStripMenuItem.Visible = False
        '
        'OpenDataFileLocationToolStripMenuItem
        '
        Me.OpenDataFileLocationToolStripMenuItem.Name = "OpenDataFileLocationToolStripMenuItem"
        Me.OpenDataFileLocationToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.OpenDataFileLocationToolStripMenuItem.Text = "Open Data File Location"
        '
        'CreateLogFileToolStripMenuItem
        '
        Me.CreateLogFileToolStripMenuItem.Name = "CreateLogFileToolStripMenuItem"
        Me.CreateLogFileToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.CreateLogFileToolStripMenuItem.Text = "Create log file"
        '
        'CheckForUpgradeToolStripMenuItem
        '
        Me.CheckForUpgradeToolStripMenuItem.Enabled = False
        Me.CheckForUpgradeToolStripMenuItem.Name = "CheckForUpgradeToolStripMenuItem"
        Me.CheckForUpgradeToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.CheckForUpgradeToolStripMenuItem.Text = "Check for upgrade"
        Me.CheckForUpgradeToolStripMenuItem.Visible = False
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(212, 22)
        Me.AboutToolStripMenuItem.Text = "About WelroVan Dashboard"
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ConfigureDeviceToolStripMenuItem, Me.AboutHardwareManagerToolStripMenuItem, Me.OpenDataFileLocationToolStripMenuItem2, Me.ToolStripMenuItem2, Me.OpenHardwareManualToolStripMenuItem2})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(199, 114)
        '
        'ConfigureDeviceToolStripMenuItem
        '
        Me.ConfigureDeviceToolStripMenuItem.Name = "ConfigureDeviceToolStripMenuItem"
        Me.ConfigureDeviceToolStripMenuItem.Size = New System.Drawing.Size(198, 22)
        Me.ConfigureDeviceToolStripMenuItem.Text = "Configure Device"
        '
        'AboutHardwareManagerToolStripMenuItem
        '
        Me.AboutHardwareManagerToolStripMenuItem.Name = "AboutHardwareManagerToolStripMenuItem"
        Me.AboutHardwareManagerToolStripMenuItem.Size = New System.Drawing.Size(198, 22)
        Me.AboutHardwareManagerToolStripMenuItem.Text = "Retrieve setup file"
        '
        'OpenDataFileLocationToolStripMenuItem2
        '
        Me.OpenDataFileLocationToolStripMenuItem2.Name = "OpenDataFileLocationToolStripMenuItem2"
        Me.OpenDataFileLocationToolStripMenuItem2.Size = New System.Drawing.Size(198, 22)
        Me.OpenDataFileLocationToolStripMenuItem2.Text = "Open data file folder"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(198, 22)
        Me.ToolStripMenuItem2.Text = "Open quick start guide"
        Me.ToolStripMenuItem2.Visible = False
        '
        'OpenHardwareManualToolStripMenuItem2
        '
        Me.OpenHardwareManualToolStripMenuItem2.Name = "OpenHardwareManualToolStripMenuItem2"
        Me.OpenHardwareManualToolStripMenuItem2.Size = New System.Drawing.Size(198, 22)
        Me.OpenHardwareManualToolStripMenuItem2.Text = "Open hardware manual"
        '
        'ConfigDeviceToolStripMenuItem
        '
        Me.ConfigDeviceToolStripMenuItem.Name = "ConfigDeviceToolStripMenuItem"
        Me.ConfigDeviceToolStripMenuItem.Size = New System.Drawing.Size(32, 19)
        '
        'btnUpdateList
        '
        Me.btnUpdateList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUpdateList.Location = New System.Drawing.Point(310, 233)
        Me.btnUpdateList.Name = "btnUpdateList"
        Me.btnUpdateList.Size = New System.Drawing.Size(75, 37)
        Me.btnUpdateList.TabIndex = 15
        Me.btnUpdateList.TabStop = False
        Me.btnUpdateList.Text = "Update List"
        Me.btnUpdateList.UseVisualStyleBackColor = True
        Me.btnUpdateList.Visible = False
        '
        'Button1
        '
        Me.Button1.Enabled = False
        Me.Button1.Location = New System.Drawing.Point(167, 338)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 16
        Me.Button1.TabStop = False
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'TextBox1
        '
        Me.TextBox1.Enabled = False
        Me.TextBox1.Location = New System.Drawing.Point(61, 341)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(100, 20)
        Me.TextBox1.TabIndex = 17
        Me.TextBox1.TabStop = False
        Me.TextBox1.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Enabled = False
        Me.Label1.Location = New System.Drawing.Point(58, 364)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(39, 13)
        Me.Label1.TabIndex = 18
        Me.Label1.Text = "Label1"
        Me.Label1.Visible = False
        '
        'btnStartRecording
        '
        Me.btnStartRecording.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStartRecording.Location = New System.Drawing.Point(172, 234)
        Me.btnStartRecording.Name = "btnStartRecording"
        Me.btnStartRecording.Size = New System.Drawing.Size(107, 41)
        Me.btnStartRecording.TabIndex = 19
        Me.btnStartRecording.Text = "Start Stand Alone Recording"
        Me.btnStartRecording.UseVisualStyleBackColor = True
        '
        'btnViewLiveData
        '
        Me.btnViewLiveData.Enabled = False
        Me.btnViewLiveData.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnViewLiveData.Location = New System.Drawing.Point(310, 234)
        Me.btnViewLiveData.Name = "btnViewLiveData"
        Me.btnViewLiveData.Size = New System.Drawing.Size(107, 41)
        Me.btnViewLiveData.TabIndex = 20
        Me.btnViewLiveData.Text = "View Live Data"
        Me.btnViewLiveData.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(451, 285)
        Me.Controls.Add(Me.btnViewLiveData)
        Me.Controls.Add(Me.btnStartRecording)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.btnUpdateList)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.chkRunSynced)
        Me.Controls.Add(Me.btnStartWelroVan)
        Me.Controls.Add(Me.ListView1)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "WelroVan Dashboard"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnStartWelroVan As System.Windows.Forms.Button
    Friend WithEvents Model As System.Windows.Forms.ColumnHeader
    Friend WithEvents SerialNumber As System.Windows.Forms.ColumnHeader
    Friend WithEvents chkRunSynced As System.Windows.Forms.CheckBox
    Friend WithEvents Status As System.Windows.Forms.ColumnHeader
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents AboutHardwareManagerToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConfigDeviceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Family As System.Windows.Forms.ColumnHeader
    Friend WithEvents ListView1 As System.Windows.Forms.ListView

End Class
