' Gives callers get and set access to the form's currentDevice field, and wraps closing the form
' in a private helper.
Imports WindowsApplication1.Pribero.Devices
Partial Public Class frmStandaloneSetup
    Inherits System.Windows.Forms.Form

    Friend Property Device As Pribero.Devices.IDevice
        Get
            Return currentDevice
        End Get
        Set(value As Pribero.Devices.IDevice)
            currentDevice = value
        End Set
    End Property

    Private Sub CloseMe()
        Me.Close()
    End Sub
End Class
