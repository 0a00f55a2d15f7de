' Reads a device's IP address, netmask and gateway over its connection when the form loads,
' decides from the reply whether the device uses DHCP or a static address, and fills and enables
' the address boxes to match. The radio-button handlers keep those boxes enabled only in static
' mode. The OK handler validates the boxes and writes the settings back with device commands, and
' every close path goes through FormClosing, which disconnects. The Device property must be
' assigned before the form is shown, because load, save and close all work through it.
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero.Connections
Public Class frmNetworkConfiguration
    ''' <summary>
    ''' Shared by every handler and set only through Device, so it must hold a device with a usable
    ''' Connection before Load runs.
    ''' </summary>
    Dim currentDevice As IDevice
    Friend Property Device As IDevice
        Get
            Return currentDevice
        End Get
        Set(value As IDevice)
            currentDevice = value
        End Set
    End Property

    Private Sub frmNetworkConfiguration_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim arrTrimChars() As Char = {Chr(0), Chr(13), " "}

        Try
            currentDevice.Connection.Connect()

            ' let's first get whether it's dhcp or ipaddress
            Dim configvalue As String
            Dim index As Integer
            Dim command As String

            ' A failure to connect is only logged here and the reads below still run; if they then
            ' throw, the outer Catch shows the user a message.
            Try

                If Not currentDevice.Connection.IsConnected Then
                    currentDevice.Connection.Connect()

                    If Not currentDevice.Connection.IsConnected Then
                        MsgBox("WelroVan Dashboard is not able to communicate with the selected device.  Confirm device is not being used by another application.")
                    End If
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                               ex.Message & vbCrLf & _
                               ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try


            command = "ipaddr"
            configvalue = ""
            index = 0
            configvalue = currentDevice.SendCommandWithEcho(command, 7, 200)
            configvalue = configvalue.Trim(arrTrimChars)
            index = configvalue.Length

            command = "netmask"
            Dim netmask As String = currentDevice.SendCommandWithEcho(command, 7, 200).Trim(arrTrimChars)

            command = "gateway"
            Dim gateway As String = currentDevice.SendCommandWithEcho(command, 7, 200).Trim(arrTrimChars)

            Dim ip As System.Net.IPAddress = Nothing
            Dim ipTest As Boolean = System.Net.IPAddress.TryParse(configvalue, ip)
            If Not System.Net.IPAddress.TryParse(configvalue, ip) Or configvalue = "0.0.0.0" Or configvalue = "255.255.255.255" Then
                rbDHCP.Checked = True
                configvalue = ""
                netmask = ""
                gateway = ""
            Else
                rbStaticIP.Checked = True
            End If

            ' Setting the radio button above also raises its CheckedChanged handler, and this
            ' block sets the same enabled state and fills the boxes with text.
            If rbDHCP.Checked = True Then

                lblIPAddress.Enabled = False
                lblNetmask.Enabled = False
                lblGateway.Enabled = False
                txtIPAddress.Enabled = False
                txtNetmask.Enabled = False
                txtGateway.Enabled = False

                ' let's get the ip address from the device
                If TypeOf currentDevice.Connection Is UDPConnection Then

                    ' With no static address reported, element 0 of the UDP connection's IPAddress
                    ' is shown as the address in use, while netmask and gateway stay blank.
                    txtIPAddress.Text = DirectCast(currentDevice.Connection, UDPConnection).IPAddress(0)
                    txtNetmask.Text = ""
                    txtGateway.Text = ""

                Else
                    txtIPAddress.Text = ""
                    txtNetmask.Text = ""
                    txtGateway.Text = ""
                End If
            Else

                lblIPAddress.Enabled = True
                lblNetmask.Enabled = True
                lblGateway.Enabled = True
                txtIPAddress.Enabled = True
                txtNetmask.Enabled = True
                txtGateway.Enabled = True
                ' In static mode the trimmed replies from the three queries are shown unchanged
                ' for editing.
                txtIPAddress.Text = configvalue
                txtNetmask.Text = netmask
                txtGateway.Text = gateway
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
           ex.Message & vbCrLf & _
           ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim str As String = ex.Message
            MsgBox("Unable to read the network settings from the device." & vbCrLf & str)
        End Try
    End Sub

    ''' <summary>
    ''' The address labels and boxes are editable only while DHCP is not selected.
    ''' </summary>
    Private Sub rbDHCP_CheckedChanged(sender As Object, e As EventArgs) Handles rbDHCP.CheckedChanged
        If rbDHCP.Checked Then
            lblIPAddress.Enabled = False
            lblNetmask.Enabled = False
            lblGateway.Enabled = False
            txtIPAddress.Enabled = False
            txtNetmask.Enabled = False
            txtGateway.Enabled = False
        Else
            lblIPAddress.Enabled = True
            lblNetmask.Enabled = True
            lblGateway.Enabled = True
            txtIPAddress.Enabled = True
            txtNetmask.Enabled = True
            txtGateway.Enabled = True

        End If
    End Sub

    ''' <summary>
    ''' Also keyed on rbDHCP. Because the two buttons are exclusive, either handler produces the
    ''' same enabled state.
    ''' </summary>
    Private Sub rbStaticIP_CheckedChanged(sender As Object, e As EventArgs) Handles rbStaticIP.CheckedChanged
        If rbDHCP.Checked Then
            lblIPAddress.Enabled = False
            lblNetmask.Enabled = False
            lblGateway.Enabled = False
            txtIPAddress.Enabled = False
            txtNetmask.Enabled = False
            txtGateway.Enabled = False
        Else
            lblIPAddress.Enabled = True
            lblNetmask.Enabled = True
            lblGateway.Enabled = True
            txtIPAddress.Enabled = True
            txtNetmask.Enabled = True
            txtGateway.Enabled = True

        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim arrTrimChars() As Char = {Chr(0), Chr(13), " "}
        Dim configparam As String = "ipaddr"
        Dim ipaddress As String = ""
        Dim netmask As String = ""
        Dim gateway As String = ""
        Dim index As Integer = 0
        Dim ip As System.Net.IPAddress = Nothing

        Try
            If rbDHCP.Checked Then
                configparam = "ipaddr 0.0.0.0"
                Dim returnvalue As String = currentDevice.SendCommandWithEcho(configparam, 1, 200)

            Else
                ipaddress = txtIPAddress.Text
                ' All three fields are validated before any command is sent, so a bad entry
                ' returns with the device unchanged and the form still open. ip serves only as the
                ' TryParse output.
                Dim valid As Boolean = System.Net.IPAddress.TryParse(ipaddress, ip)
                If Not valid Then
                    MsgBox("invalid ip address")
                    Return
                End If

                netmask = txtNetmask.Text

                valid = System.Net.IPAddress.TryParse(netmask, ip)
                If Not valid Then
                    MsgBox("invalid netmask")
                    Return
                End If


                gateway = txtGateway.Text
                valid = System.Net.IPAddress.TryParse(gateway, ip)
                If Not valid Then
                    MsgBox("invalid gateway")
                    Return
                End If

                ' The three settings go out in this order. If one send throws, the settings
                ' already sent stay applied and the rest are skipped.
                configparam = "ipaddr " & ipaddress
                Dim returnvalue As String = currentDevice.SendCommandWithEcho(configparam, 7, 200)

                configparam = "netmask " & netmask
                returnvalue = currentDevice.SendCommandWithEcho(configparam, 7, 200)


                configparam = "gateway " & gateway
                returnvalue = currentDevice.SendCommandWithEcho(configparam, 7, 200)


            End If
        Catch ex As Exception
            ' Returning here keeps the form and its connection open so the user can retry or
            ' cancel.
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
           ex.Message & vbCrLf & _
           ex.StackTrace
            SaveToLogFile(logFileName, logText)
            MsgBox("Unable to save the network settings to the device." & vbCrLf & ex.Message)
            Return
        End Try

        ' Reached after sending; closing raises FormClosing, which
        ' disconnects.
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs for OK, Cancel and the window's close box. A disconnect error is only logged, so it
    ''' never stops the form from closing.
    ''' </summary>
    Private Sub frmEventRecorderSetup_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            currentDevice.Connection.Disconnect()
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
          ex.Message & vbCrLf & _
          ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub frmNetworkConfiguration_HelpButtonClicked(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.HelpButtonClicked
        MsgBox("Need help file here")
    End Sub

End Class
