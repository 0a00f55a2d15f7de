''' <summary>
''' Dialog that takes an unlock code for the device and checks it with the same decode check the
''' standalone setup uses (frmStandaloneSetup.GetStandAloneUnlockedFlag). It returns
''' DialogResult.OK only when the code passes that check, and Cancel otherwise.
''' </summary>
Public Class frmUnlockCode

    ''' <summary>
    ''' Must be set before OK is clicked, since the code is checked against its first serial number.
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

    Private Sub frmUnlockCode_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtUnlockCode.Text = ""
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim unlockedFlag As Boolean = False

        Try
            ' A failed decode (for example a missing teadll.dll) is logged inside the check and
            ' leaves the flag False; anything thrown out of it refuses the code as well.
            unlockedFlag = frmStandaloneSetup.GetStandAloneUnlockedFlag(txtUnlockCode.Text.Trim, currentDevice.SerialNumber(0))
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite?.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            unlockedFlag = False
        End Try

        If unlockedFlag Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            MsgBox("The unlock code is not valid for this device.")
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

End Class
