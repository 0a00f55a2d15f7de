<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDigitalDirection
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
        Me.lblD0 = New System.Windows.Forms.Label
        Me.lblD1 = New System.Windows.Forms.Label
        Me.lblD2 = New System.Windows.Forms.Label
        Me.lblD3 = New System.Windows.Forms.Label
        Me.lblD4 = New System.Windows.Forms.Label
        Me.lblD5 = New System.Windows.Forms.Label
        Me.lblD6 = New System.Windows.Forms.Label
        Me.lblD7 = New System.Windows.Forms.Label
        Me.btnConfigureDigitalIO = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.cmbD0 = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmbD1 = New System.Windows.Forms.ComboBox
        Me.cmbD2 = New System.Windows.Forms.ComboBox
        Me.cmbD3 = New System.Windows.Forms.ComboBox
        Me.cmbD4 = New System.Windows.Forms.ComboBox
        Me.cmbD5 = New System.Windows.Forms.ComboBox
        Me.cmbD6 = New System.Windows.Forms.ComboBox
        Me.cmbD7 = New System.Windows.Forms.ComboBox
        Me.SuspendLayout()
        '
        'lblD0
        '
        Me.lblD0.AutoSize = True
        Me.lblD0.Location = New System.Drawing.Point(50, 34)
        Me.lblD0.Name = "lblD0"
        Me.lblD0.Size = New System.Drawing.Size(21, 13)
        Me.lblD0.TabIndex = 0
        Me.lblD0.Text = "D0"
        '
        'lblD1
        '
        Me.lblD1.AutoSize = True
        Me.lblD1.Location = New System.Drawing.Point(50, 64)
        Me.lblD1.Name = "lblD1"
        Me.lblD1.Size = New System.Drawing.Size(21, 13)
        Me.lblD1.TabIndex = 1
        Me.lblD1.Text = "D1"
        '
        'lblD2
        '
        Me.lblD2.AutoSize = True
        Me.lblD2.Location = New System.Drawing.Point(50, 94)
        Me.lblD2.Name = "lblD2"
        Me.lblD2.Size = New System.Drawing.Size(21, 13)
        Me.lblD2.TabIndex = 2
        Me.lblD2.Text = "D2"
        '
        'lblD3
        '
        Me.lblD3.AutoSize = True
        Me.lblD3.Location = New System.Drawing.Point(50, 124)
        Me.lblD3.Name = "lblD3"
        Me.lblD3.Size = New System.Drawing.Size(21, 13)
        Me.lblD3.TabIndex = 3
        Me.lblD3.Text = "D3"
        '
        'lblD4
        '
        Me.lblD4.AutoSize = True
        Me.lblD4.Location = New System.Drawing.Point(50, 154)
        Me.lblD4.Name = "lblD4"
        Me.lblD4.Size = New System.Drawing.Size(21, 13)
        Me.lblD4.TabIndex = 4
        Me.lblD4.Text = "D4"
        '
        'lblD5
        '
        Me.lblD5.AutoSize = True
        Me.lblD5.Location = New System.Drawing.Point(50, 184)
        Me.lblD5.Name = "lblD5"
        Me.lblD5.Size = New System.Drawing.Size(21, 13)
        Me.lblD5.TabIndex = 5
        Me.lblD5.Text = "D5"
        '
        'lblD6
        '
        Me.lblD6.AutoSize = True
        Me.lblD6.Location = New System.Drawing.Point(50, 214)
        Me.lblD6.Name = "lblD6"
        Me.lblD6.Size = New System.Drawing.Size(21, 13)
        Me.lblD6.TabIndex = 6
        Me.lblD6.Text = "D6"
        '
        'lblD7
        '
        Me.lblD7.AutoSize = True
        Me.lblD7.Location = New System.Drawing.Point(50, 244)
        Me.lblD7.Name = "lblD7"
        Me.lblD7.Size = New System.Drawing.Size(21, 13)
        Me.lblD7.TabIndex = 7
        Me.lblD7.Text = "D7"
        '
        'btnConfigureDigitalIO
        '
        Me.btnConfigureDigitalIO.Location = New System.Drawing.Point(29, 287)
        Me.btnConfigureDigitalIO.Name = "btnConfigureDigitalIO"
        Me.btnConfigureDigitalIO.Size = New System.Drawing.Size(80, 23)
        Me.btnConfigureDigitalIO.TabIndex = 20
        Me.btnConfigureDigitalIO.Text = "OK"
        Me.btnConfigureDigitalIO.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(133, 287)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 23)
        Me.btnCancel.TabIndex = 24
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'cmbD0
        '
        Me.cmbD0.BackColor = System.Drawing.SystemColors.Window
        Me.cmbD0.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbD0.FormattingEnabled = True
        Me.cmbD0.Items.AddRange(New Object() {"Input", "Switch"})
        Me.cmbD0.Location = New System.Drawing.Point(88, 31)
        Me.cmbD0.Name = "cmbD0"
        Me.cmbD0.Size = New System.Drawing.Size(91, 21)
        Me.cmbD0.TabIndex = 25
        Me.cmbD0.Tag = "0"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(105, 7)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(48, 13)
        Me.Label1.TabIndex = 26
        Me.Label1.Text = "Function"
        '
        'cmbD1
        '
        Me.cmbD1.BackColor = System.Drawing.SystemColors.Window
        Me.cmbD1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbD1.FormattingEnabled = True
        Me.cmbD1.Items.AddRange(New Object() {"Input", "Switch"})
        Me.cmbD1.Location = New System.Drawing.Point(88, 61)
        Me.cmbD1.Name = "cmbD1"
        Me.cmbD1.Size = New System.Drawing.Size(91, 21)
        Me.cmbD1.TabIndex = 27
        Me.cmbD1.Tag = "1"
        '
        'cmbD2
        '
        Me.cmbD2.BackColor = System.Drawing.SystemColors.Window
        Me.cmbD2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbD2.FormattingEnabled = True
        Me.cmbD2.Items.AddRange(New Object() {"Input", "Switch"})
        Me.cmbD2.Location = New System.Drawing.Point(88, 91)
        Me.cmbD2.Name = "cmbD2"
        Me.cmbD2.Size = New System.Drawing.Size(91, 21)
        Me.cmbD2.TabIndex = 28
        Me.cmbD2.Tag = "2"
        '
        'cmbD3
        '
        Me.cmbD3.BackColor = System.Drawing.SystemColors.Window
        Me.cmbD3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbD3.FormattingEnabled = True
        Me.cmbD3.Items.AddRange(New Object() {"Input", "Switch"})
        Me.cmbD3.Location = New System.Drawing.Point(88, 121)
        Me.cmbD3.Name = "cmbD3"
        Me.cmbD3.Size = New System.Drawing.Size(91, 21)
        Me.cmbD3.TabIndex = 29
        Me.cmbD3.Tag = "3"
        '
        'cmbD4
        '
        Me.cmbD4.BackColor = System.Drawing.SystemColors.Window
        Me.cmbD4.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbD4.FormattingEnabled = True
        Me.cmbD4.Items.AddRange(New Object() {"Input", "Switch"})
        Me.cmbD4.Location = New System.Drawing.Point(88, 151)
        Me.cmbD4.Name = "cmbD4"
        Me.cmbD4.Size = New System.Drawing.Size(91, 21)
        Me.cmbD4.TabIndex = 30
        Me.cmbD4.Tag = "4"
        '
        'cmbD5
        '
        Me.cmbD5.BackColor = System.Drawing.SystemColors.Window
        Me.cmbD5.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbD5.FormattingEnabled = True
        Me.cmbD5.Items.AddRange(New Object() {"Input", "Switch"})
        Me.cmbD5.Location = New System.Drawing.Point(88, 181)
        Me.cmbD5.Name = "cmbD5"
        Me.cmbD5.Size = New System.Drawing.Size(91, 21)
        Me.cmbD5.TabIndex = 31
        Me.cmbD5.Tag = "5"
        '
        'cmbD6
        '
        Me.cmbD6.BackColor = System.Drawing.SystemColors.Window
        Me.cmbD6.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbD6.FormattingEnabled = True
        Me.cmbD6.Items.AddRange(New Object() {"Input", "Switch"})
        Me.cmbD6.Location = New System.Drawing.Point(88, 211)
        Me.cmbD6.Name = "cmbD6"
        Me.cmbD6.Size = New System.Drawing.Size(91, 21)
        Me.cmbD6.TabIndex = 32
        Me.cmbD6.Tag = "6"
        '
        'cmbD7
        '
        Me.cmbD7.BackColor = System.Drawing.SystemColors.Window
        Me.cmbD7.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbD7.FormattingEnabled = True
        Me.cmbD7.Items.AddRange(New Object() {"Input", "Switch"})
        Me.cmbD7.Location = New System.Drawing.Point(88, 241)
        Me.cmbD7.Name = "cmbD7"
        Me.cmbD7.Size = New System.Drawing.Size(91, 21)
        Me.cmbD7.TabIndex = 33
        Me.cmbD7.Tag = "7"
        '
        'frmDigitalDirection
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(240, 338)
        Me.Controls.Add(Me.cmbD7)
        Me.Controls.Add(Me.cmbD6)
        Me.Controls.Add(Me.cmbD5)
        Me.Controls.Add(Me.cmbD4)
        Me.Controls.Add(Me.cmbD3)
        Me.Controls.Add(Me.cmbD2)
        Me.Controls.Add(Me.cmbD1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmbD0)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnConfigureDigitalIO)
        Me.Controls.Add(Me.lblD7)
        Me.Controls.Add(Me.lblD6)
        Me.Controls.Add(Me.lblD5)
        Me.Controls.Add(Me.lblD4)
        Me.Controls.Add(Me.lblD3)
        Me.Controls.Add(Me.lblD2)
        Me.Controls.Add(Me.lblD1)
        Me.Controls.Add(Me.lblD0)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDigitalDirection"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Setup digital I/O direction"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblD0 As System.Windows.Forms.Label
    Friend WithEvents lblD1 As System.Windows.Forms.Label
    Friend WithEvents lblD2 As System.Windows.Forms.Label
    Friend WithEvents lblD3 As System.Windows.Forms.Label
    Friend WithEvents lblD4 As System.Windows.Forms.Label
    Friend WithEvents lblD5 As System.Windows.Forms.Label
    Friend WithEvents lblD6 As System.Windows.Forms.Label
    Friend WithEvents lblD7 As System.Windows.Forms.Label
    Friend WithEvents btnConfigureDigitalIO As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents cmbD0 As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbD1 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbD2 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbD3 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbD4 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbD5 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbD6 As System.Windows.Forms.ComboBox
    Friend WithEvents cmbD7 As System.Windows.Forms.ComboBox
End Class
