' Declares part of a Windows Forms setup dialog: its designer-managed controls, its private setup
' state, a native entry point, and its construction and disposal. The constructor calls
' InitializeComponent first, and Dispose releases the designer's component container before
' disposing of the base form.
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero.Trigger
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmStandaloneSetup
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses attach event handlers to these controls, and Friend makes
    ''' them reachable from other code in the same assembly.
    ''' </summary>
    Friend WithEvents btnConfigDigital3 As System.Windows.Forms.Button
    Friend WithEvents btnConfigDigital2 As System.Windows.Forms.Button
    Friend WithEvents btnConfigDigital1 As System.Windows.Forms.Button
    Friend WithEvents btnConfigDigital0 As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents grpFileStorageFormat As System.Windows.Forms.GroupBox
    Friend WithEvents rbWelrovanFormat As System.Windows.Forms.RadioButton
    Friend WithEvents rbCSVformat As System.Windows.Forms.RadioButton
    Friend WithEvents chkRecordOnStartup As System.Windows.Forms.CheckBox
    Friend WithEvents btnStartRecord As System.Windows.Forms.Button
    Friend WithEvents btnConfigureTimedStorage As System.Windows.Forms.Button
    Friend WithEvents chkTimedStorage As System.Windows.Forms.CheckBox
    Friend WithEvents lblSR As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents ResetToFactoryDefaultToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnConfigRemoteStorage As System.Windows.Forms.Button
    Friend WithEvents chkRemoteStorage As System.Windows.Forms.CheckBox
    Friend WithEvents chkLocalTime As System.Windows.Forms.CheckBox

    ''' <summary>
    ''' These fields are typed by interface, so they can hold any IDevice or ITrigger
    ''' implementation, and both stay Nothing until they are assigned.
    ''' </summary>
    Private currentDevice As IDevice
    Private currentTrigger As ITrigger 'Reference to the header of the user-programmed trigger object
    Private myByteArray() As Byte
    Private myConstants As New Header.Constants
    Private channelsEnabled As Integer
    Private bCircularFile As Boolean = False
    Private IODirection As Integer = 0 'This variable indicates if the digital channel is an input or output.  By default it is zero, meaning input
    ''' <summary>
    ''' Unlike the neighbouring state fields, this is Friend, so other code in the assembly can read
    ''' or set it; it starts as False.
    ''' </summary>
    Friend bstandAloneUnlocked As Boolean = False
    ''' <summary>
    ''' The field initializer creates the list when the form is constructed, so it is empty but
    ''' never Nothing.
    ''' </summary>
    Private i8bModuleList As New List(Of Integer)
    Private formLoaded As Boolean = False
    Private bRecordOnPowerUp As Boolean = False
    Private bChangingChecked As Boolean = False
    Private iInvertTriggerSlope As Integer = 0

    ''' <summary>
    ''' The runtime forwards each call to the exported Decode function in teadll.dll, which is why
    ''' the body is empty; a missing DLL only raises an exception at the first call.
    ''' </summary>
    <DllImport("teadll.dll", EntryPoint:="Decode")> _
    Public Shared Function Decode(ByVal key() As Byte) As Integer
    End Function

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block still runs the base disposal if components.Dispose throws.
        Try
            ' The disposing check skips managed cleanup when the call comes from the finalizer,
            ' and the Nothing check covers a form that has no designer components.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
