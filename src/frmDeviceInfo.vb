''' <summary>
''' Shows the identity of the instrument in Device. Device must be set before the form loads,
''' because Load reads it at once.
''' </summary>
Public Class frmDeviceInfo
    Friend Property [Device]() As Pribero.Devices.IDevice
        Get
            Return currentDevice
        End Get
        Set(value As Pribero.Devices.IDevice)
            currentDevice = value
        End Set
    End Property

    Private currentDevice As Pribero.Devices.IDevice
    Private utcFlag As Boolean = True
    Private utcFlagInitial As Boolean = True
    Private timezoneOffset As Integer

    Private Sub frmDeviceInfo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim modelstring As String
        Dim mnstring As String
        Dim hwString As String
        Dim fwString As String
        Dim serialString As String
        Dim mcuDate As DateTime
        Dim unlockString As String
        Dim unlockCode As String

        ' Reference point for converting Unix time values
        Dim dateUnix As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)


        Try
            ' Connect can return without throwing yet leave the link closed, so IsConnected is
            ' checked as well. When Connect returns, the reads below run whether or not it
            ' connected; the message box does not stop the load. If Connect throws, the load stops.
            device.Connection.Connect()
            If device.Connection.IsConnected = False Then
                MsgBox("WelroVan Dashboard is not able to communicate with the selected device.  " +
                    "Confirm device is not being used by another application.")
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            MsgBox("WelroVan Dashboard is not able to communicate with the selected device.  " +
                "Confirm device is not being used by another application.")
            Exit Sub
        End Try


        modelstring = device.ModelNumber

        lblModelNumber.Text = modelstring
        mnstring = device.SerialNumber(0)
        ' Needs a serial string of at least 8 characters. A shorter one throws
        ' ArgumentOutOfRangeException here, outside the Try.
        lblSerialNumber.Text = mnstring.Substring(0, 8)
        hwstring = device.HardwareRev
        lblHardwareRev.Text = hwstring
        fwstring = device.FirmwareRev
        lblFirmwareRev.Text = fwstring


        'SEND INFO COMMAND TO DEVICE TO RETRIEVE CAL DATE

        serialString = device.SendCommandWithEcho("info 7", 0, 100) 'Get Cal Date as Unix time

        ' The reply is hex seconds since 1970. NUL and CR are removed so Val reads only the
        ' digits, e.g. "3C" gives 60 seconds, 1970-01-01 00:01:00. An empty reply gives 0, which
        ' shows 1970-01-01.
        serialString = serialString.Replace(Chr(0), "")
        serialString = serialString.Replace(vbCr, "")

        'After cleaning up raw string, convert Unix calDay to DateTime format

        mcuDate = dateUnix.AddSeconds(Val("&H" + serialString))  'Unix calDay is supposed to be absolute. Do not AdjustForUTCOffset()


        ' The value is shown as UTC in the current culture's format, with no local-time
        ' conversion.
        lblCalDate.Text = mcuDate.ToString


        'SEND INFO COMMAND TO DEVICE TO RETRIEVE UNLOCK CODE

        unlockString = device.SendCommandWithEcho("info 4", 0, 100) 'Query Device for Unlock Code
        unlockString = unlockString.Replace(Chr(0), "")

        unlockString = unlockString.Replace(vbCr, "")
        unlockCode = unlockString

        ' Upper-casing is for display only. unlockCode keeps the device's case.
        lblUnlockCode.Text = unlockCode.ToUpper


    End Sub

    Private Sub frmDeviceInfo_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try

            ' Errors while disconnecting are logged, not raised, so the form always closes.
            device.Connection.Disconnect()

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)

        End Try

    End Sub

    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub Label6_Click(sender As System.Object, e As System.EventArgs) Handles Label6.Click

    End Sub

    Private Sub Label2_Click(sender As System.Object, e As System.EventArgs) Handles lblUnlockCode.Click

    End Sub
End Class
