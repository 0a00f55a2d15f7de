<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRemoteStorage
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
        Me.lblLevel = New System.Windows.Forms.Label()
        Me.rbLevelLow = New System.Windows.Forms.RadioButton()
        Me.rbLevelHigh = New System.Windows.Forms.RadioButton()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblLevel
        '
        Me.lblLevel.AutoSize = True
        Me.lblLevel.Location = New System.Drawing.Point(12, 12)
        Me.lblLevel.Name = "lblLevel"
        Me.lblLevel.Size = New System.Drawing.Size(135, 13)
        Me.lblLevel.TabIndex = 0
        Me.lblLevel.Text = "Remote storage input level"
        '
        'rbLevelLow
        '
        Me.rbLevelLow.AutoSize = True
        Me.rbLevelLow.Location = New System.Drawing.Point(15, 35)
        Me.rbLevelLow.Name = "rbLevelLow"
        Me.rbLevelLow.Size = New System.Drawing.Size(45, 17)
        Me.rbLevelLow.TabIndex = 1
        Me.rbLevelLow.Text = "Low"
        Me.rbLevelLow.UseVisualStyleBackColor = True
        '
        'rbLevelHigh
        '
        Me.rbLevelHigh.AutoSize = True
        Me.rbLevelHigh.Location = New System.Drawing.Point(100, 35)
        Me.rbLevelHigh.Name = "rbLevelHigh"
        Me.rbLevelHigh.Size = New System.Drawing.Size(47, 17)
        Me.rbLevelHigh.TabIndex = 2
        Me.rbLevelHigh.Text = "High"
        Me.rbLevelHigh.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(66, 65)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(147, 65)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmRemoteStorage
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(234, 100)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.rbLevelHigh)
        Me.Controls.Add(Me.rbLevelLow)
        Me.Controls.Add(Me.lblLevel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRemoteStorage"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Remote Storage"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblLevel As System.Windows.Forms.Label
    Friend WithEvents rbLevelLow As System.Windows.Forms.RadioButton
    Friend WithEvents rbLevelHigh As System.Windows.Forms.RadioButton
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
