''' <summary>
''' Dialog for the DI-2160 event recorder: shows the device's event channel type and sets the
''' chosen one on OK. Cancel writes nothing.
''' </summary>
Public Class frmEventRecorderSetup

    ''' <summary>
    ''' Must be set before the form loads, since Load reads the channel type from it.
    ''' </summary>
    Private currentDevice As Pribero.Devices.IDevice

    ' EVENT_CHANNEL_MODES entries 4-7 name the ChannelType values 4-7, so list position 0 is
    ' ChannelType 4.
    Private Const FIRST_CHANNEL_MODE As Integer = 4

    Friend Property Device() As Pribero.Devices.IDevice
        Get
            Return currentDevice
        End Get
        Set(ByVal value As Pribero.Devices.IDevice)
            currentDevice = value
        End Set
    End Property

    Private Sub frmEventRecorderSetup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim modeIndex As Integer

        Try
            cmbChannelType.Items.Clear()
            For modeIndex = FIRST_CHANNEL_MODE To EVENT_CHANNEL_MODES.Count - 1
                cmbChannelType.Items.Add(EVENT_CHANNEL_MODES(modeIndex))
            Next

            modeIndex = CInt(CType(currentDevice, Pribero.EventRecorder.IEventRecorder).ChannelType) - FIRST_CHANNEL_MODE
            If modeIndex >= 0 And modeIndex < cmbChannelType.Items.Count Then
                cmbChannelType.SelectedIndex = modeIndex
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            If cmbChannelType.SelectedIndex >= 0 Then
                CType(currentDevice, Pribero.EventRecorder.IEventRecorder).ChannelType = CType(cmbChannelType.SelectedIndex + FIRST_CHANNEL_MODE, Pribero.EventRecorder.ChannelType)
            End If
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

End Class
