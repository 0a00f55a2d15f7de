''' <summary>
''' When the form loads, it writes one block to the log file for each Wi-Fi or Ethernet interface:
''' its type, name, description and operational status, then the address and mask of each IPv4
''' unicast address. Each line is put in the shared logText and passed to SaveToLogFile. The Device
''' property only stores and returns a reference, and the load handler never reads it.
''' </summary>
Public Class frmChangeAdapter

    Friend Property [Device]() As Pribero.Devices.IDevice
        Get
            Return currentDevice
        End Get
        Set(value As Pribero.Devices.IDevice)
            currentDevice = value
        End Set
    End Property

    Private currentDevice As Pribero.Devices.IDevice

    Private Sub frmChangeAdapter_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Show available IPV4 network interfaces (adapters) and their IP addresses in the log file.


        Try
            Dim allInterfaces As System.Net.NetworkInformation.NetworkInterface() = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()

            For Each netInterface In allInterfaces
                If netInterface.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Wireless80211 Then
                    logText = "Wireless interface"
                    SaveToLogFile(logFileName, logText)
                ElseIf netInterface.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Ethernet Then
                    logText = "Ethernet interface"
                    SaveToLogFile(logFileName, logText)
                Else
                    ' Skipping here leaves nothing in the log for loopback or any other interface
                    ' type, not even its name.
                    Continue For ' We are looking at only wifi and ethernet.
                End If

                logText = netInterface.Name
                SaveToLogFile(logFileName, logText)

                logText = netInterface.Description
                SaveToLogFile(logFileName, logText)
                logText = "Status: " & netInterface.OperationalStatus.ToString()
                SaveToLogFile(logFileName, logText)
                For Each addrInfo As System.Net.NetworkInformation.UnicastIPAddressInformation In netInterface.GetIPProperties().UnicastAddresses
                    ' IPv6 addresses on the same interface fail this test and are not logged.
                    If addrInfo.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                        logText = "IP address: " & addrInfo.Address.ToString
                        SaveToLogFile(logFileName, logText)
                        logText = "Mask: " & addrInfo.IPv4Mask.ToString
                        SaveToLogFile(logFileName, logText)
                    End If
                Next
            Next
        Catch ex As Exception
            ' An exception ends the whole loop, so interfaces after the failing one are not
            ' logged.
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try


    End Sub

End Class
