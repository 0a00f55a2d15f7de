<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConfigAnalogChannel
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
        Me.lblInputRange = New System.Windows.Forms.Label()
        Me.cmbInputRange = New System.Windows.Forms.ComboBox()
        Me.lblM = New System.Windows.Forms.Label()
        Me.txtM = New System.Windows.Forms.TextBox()
        Me.lblB = New System.Windows.Forms.Label()
        Me.txtB = New System.Windows.Forms.TextBox()
        Me.lblUnits = New System.Windows.Forms.Label()
        Me.txtUnits = New System.Windows.Forms.TextBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblInputRange
        '
        Me.lblInputRange.AutoSize = True
        Me.lblInputRange.Location = New System.Drawing.Point(12, 15)
        Me.lblInputRange.Name = "lblInputRange"
        Me.lblInputRange.Size = New System.Drawing.Size(62, 13)
        Me.lblInputRange.TabIndex = 0
        Me.lblInputRange.Text = "Input range"
        '
        'cmbInputRange
        '
        Me.cmbInputRange.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbInputRange.FormattingEnabled = True
        Me.cmbInputRange.Location = New System.Drawing.Point(110, 12)
        Me.cmbInputRange.Name = "cmbInputRange"
        Me.cmbInputRange.Size = New System.Drawing.Size(160, 21)
        Me.cmbInputRange.TabIndex = 1
        '
        'lblM
        '
        Me.lblM.AutoSize = True
        Me.lblM.Location = New System.Drawing.Point(12, 44)
        Me.lblM.Name = "lblM"
        Me.lblM.Size = New System.Drawing.Size(51, 13)
        Me.lblM.TabIndex = 2
        Me.lblM.Text = "Scale (m)"
        '
        'txtM
        '
        Me.txtM.Location = New System.Drawing.Point(110, 41)
        Me.txtM.Name = "txtM"
        Me.txtM.Size = New System.Drawing.Size(160, 20)
        Me.txtM.TabIndex = 3
        '
        'lblB
        '
        Me.lblB.AutoSize = True
        Me.lblB.Location = New System.Drawing.Point(12, 70)
        Me.lblB.Name = "lblB"
        Me.lblB.Size = New System.Drawing.Size(54, 13)
        Me.lblB.TabIndex = 4
        Me.lblB.Text = "Offset (b)"
        '
        'txtB
        '
        Me.txtB.Location = New System.Drawing.Point(110, 67)
        Me.txtB.Name = "txtB"
        Me.txtB.Size = New System.Drawing.Size(160, 20)
        Me.txtB.TabIndex = 5
        '
        'lblUnits
        '
        Me.lblUnits.AutoSize = True
        Me.lblUnits.Location = New System.Drawing.Point(12, 96)
        Me.lblUnits.Name = "lblUnits"
        Me.lblUnits.Size = New System.Drawing.Size(31, 13)
        Me.lblUnits.TabIndex = 6
        Me.lblUnits.Text = "Units"
        '
        'txtUnits
        '
        Me.txtUnits.Location = New System.Drawing.Point(110, 93)
        Me.txtUnits.Name = "txtUnits"
        Me.txtUnits.Size = New System.Drawing.Size(160, 20)
        Me.txtUnits.TabIndex = 7
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(114, 125)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 8
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(195, 125)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 9
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmConfigAnalogChannel
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(284, 160)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtUnits)
        Me.Controls.Add(Me.lblUnits)
        Me.Controls.Add(Me.txtB)
        Me.Controls.Add(Me.lblB)
        Me.Controls.Add(Me.txtM)
        Me.Controls.Add(Me.lblM)
        Me.Controls.Add(Me.cmbInputRange)
        Me.Controls.Add(Me.lblInputRange)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfigAnalogChannel"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Configure Analog Channel"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblInputRange As System.Windows.Forms.Label
    Friend WithEvents cmbInputRange As System.Windows.Forms.ComboBox
    Friend WithEvents lblM As System.Windows.Forms.Label
    Friend WithEvents txtM As System.Windows.Forms.TextBox
    Friend WithEvents lblB As System.Windows.Forms.Label
    Friend WithEvents txtB As System.Windows.Forms.TextBox
    Friend WithEvents lblUnits As System.Windows.Forms.Label
    Friend WithEvents txtUnits As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
