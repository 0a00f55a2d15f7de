''' <summary>
''' Dialog that sends one typed command to the device with SendCommandWithEcho and shows the
''' reply. The connection is opened on Load and closed when the form closes.
''' </summary>
Public Class frmSendData

    ''' <summary>
    ''' Must be set before the form loads, since Load connects to it.
    ''' </summary>
    Private currentDevice As Pribero.Devices.IDevice

    Friend Property Device() As Pribero.Devices.IDevice
        Get
            Return currentDevice
        End Get
        Set(ByVal value As Pribero.Devices.IDevice)
            currentDevice = value
        End Set
    End Property

    Private Sub frmSendData_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            txtReply.Text = ""
            currentDevice.Connection.Connect()

            If currentDevice.Connection.IsConnected = False Then
                MsgBox("WelroVan Dashboard is not able to communicate with the selected device.  Confirm device is not being used by another application.")
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub frmSendData_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            currentDevice.Connection.Disconnect()
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Dim reply As String = ""

        Try
            ' The reply length is not known for a typed command, so no extra characters are
            ' awaited; the device's reply comes back with its echo, or "timeout" after 1 second.
            reply = currentDevice.SendCommandWithEcho(txtCommand.Text, 0, 1000)
            ' NUL characters are removed so the reply shows as plain text.
            txtReply.Text = reply.Replace(vbNullChar, "")
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

End Class
