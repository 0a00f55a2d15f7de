''' <summary>
''' Dialog that edits the remote storage level of the device (header byte 109, bit 7). OK writes it
''' to the device's IStorage.RemoteStorageLevel; Cancel writes nothing.
''' </summary>
Public Class frmRemoteStorage

    ''' <summary>
    ''' Must be set before the form loads, since Load reads the current level from it.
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

    Private Sub frmRemoteStorage_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The level is a single bit: 1 is High, anything else shows as Low.
            If CType(currentDevice, Pribero.Storage.IStorage).RemoteStorageLevel = 1 Then
                rbLevelHigh.Checked = True
            Else
                rbLevelLow.Checked = True
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            If rbLevelHigh.Checked Then
                CType(currentDevice, Pribero.Storage.IStorage).RemoteStorageLevel = 1
            Else
                CType(currentDevice, Pribero.Storage.IStorage).RemoteStorageLevel = 0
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
