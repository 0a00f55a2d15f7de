Partial Class frmStandaloneSetup
    Inherits System.Windows.Forms.Form

    Friend WithEvents chkAnalog1 As System.Windows.Forms.CheckBox
    Friend WithEvents chkAnalog2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkAnalog3 As System.Windows.Forms.CheckBox
    Friend WithEvents chkAnalog4 As System.Windows.Forms.CheckBox
    Friend WithEvents chkAnalog5 As System.Windows.Forms.CheckBox
    Friend WithEvents chkAnalog6 As System.Windows.Forms.CheckBox
    Friend WithEvents chkAnalog7 As System.Windows.Forms.CheckBox
    Friend WithEvents chkAnalog8 As System.Windows.Forms.CheckBox
    Friend WithEvents btnConfigAnalog1 As System.Windows.Forms.Button
    Friend WithEvents btnConfigAnalog2 As System.Windows.Forms.Button
    Friend WithEvents btnConfigAnalog3 As System.Windows.Forms.Button
    Friend WithEvents btnConfigAnalog4 As System.Windows.Forms.Button
    Friend WithEvents btnConfigAnalog5 As System.Windows.Forms.Button
    Friend WithEvents btnConfigAnalog6 As System.Windows.Forms.Button
    Friend WithEvents btnConfigAnalog7 As System.Windows.Forms.Button
    Friend WithEvents btnConfigAnalog8 As System.Windows.Forms.Button
    Friend WithEvents btnConfigureDevice As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents chkDigital1 As System.Windows.Forms.CheckBox
    Friend WithEvents chkDigital2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkDigital3 As System.Windows.Forms.CheckBox
    Friend WithEvents chkDigital4 As System.Windows.Forms.CheckBox
    Friend WithEvents chkDigital5 As System.Windows.Forms.CheckBox
    Friend WithEvents chkDigital6 As System.Windows.Forms.CheckBox
    Friend WithEvents chkDigital7 As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents txtSampleRate As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnConfigureTrigger As System.Windows.Forms.Button
    Friend WithEvents chkDegreesF As System.Windows.Forms.CheckBox
    Friend WithEvents cmbIntervalUnits As System.Windows.Forms.ComboBox
    Friend WithEvents lblIntervalRange As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents grpFileStorageMode As System.Windows.Forms.GroupBox
    Friend WithEvents rbCircularMode As System.Windows.Forms.RadioButton
    Friend WithEvents rbNonTriggerMode As System.Windows.Forms.RadioButton
    Friend WithEvents rbTriggerMode As System.Windows.Forms.RadioButton
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenReferenceFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveReferenceToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmbCh9 As System.Windows.Forms.ComboBox
    Friend WithEvents btnConfigDigital5 As System.Windows.Forms.Button
    Friend WithEvents chkDigital0 As System.Windows.Forms.CheckBox
    Friend WithEvents btnConfigDigital7 As System.Windows.Forms.Button
    Friend WithEvents btnConfigDigital6 As System.Windows.Forms.Button
    Friend WithEvents btnConfigDigital4 As System.Windows.Forms.Button

End Class
