' Finds devices on a local IPv4 network by broadcasting a UDP discovery message and collecting
' replies for a short window. Both DiscoverEthernet overloads follow the same path: log adapter
' details, bind a listener, broadcast a text message naming the listener's port, then poll the
' listener for 200 ms. Each reply is parsed into fields, and new senders become devices through
' ConfigureUDPDevice, while senders already seen (matched by MAC address) are refreshed. The
' overloads differ in where the broadcast goes and how results are held. Logging through
' SaveToLogFile happens only while the shared logFileDiscoverCount is zero, and an exception that
' escapes the inner handlers makes the call return Nothing.
Imports System
Imports System.Management
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero
Imports System.Timers
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net.NetworkInformation
Imports System.Diagnostics

Namespace Pribero.Connections
Partial Public NotInheritable Class Discovery
    ''' <summary>
    ''' Sends to the broadcast address obtained from adapterIP and subnetMask and returns the
    ''' replying devices keyed by their first serial number. It returns an empty dictionary when
    ''' nothing answers in time. Both arguments must be dotted IPv4 text, because IPAddress.Parse
    ''' throws otherwise and the outer Catch then returns Nothing.
    ''' </summary>
    Public Overloads Function DiscoverEthernet(ByVal adapterIP As String, ByVal subnetMask As String) As Dictionary(Of String, IDevice)
        Try

            ' The preferred listening endpoint is the adapter's own address on port 16241, so
            ' replies arrive on the chosen interface.
            Dim LocalEndPoint As New IPEndPoint(IPAddress.Parse(adapterIP), 16241)

            Dim discString As String = "probe47219053disc," & LocalEndPoint.Port.ToString
            Dim discLen As Integer = Len("probe47219053disc")
            Dim bytesToSend As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes("probe47219053disc")

            'ethernet discovery is handled via UDP broadcast
            '
            '   create a UDP socket
            Dim udpSocket As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Dim udpListener As New System.Net.IPEndPoint(IPAddress.Any, 0)

            ' GetBroadcastIP turns the adapter address and mask into the address that the
            ' discovery message is sent to on port 1235.
            Dim broadcastIP As String = Module1.GetBroadcastIP(adapterIP, subnetMask)
            Dim broadcastEndpoint As New System.Net.IPEndPoint(IPAddress.Parse(broadcastIP), 1235)

            Dim UDPport As Integer = 1235

            Dim deviceList As New Dictionary(Of String, IDevice)
            Dim terminatedDeviceList As New Dictionary(Of String, IDevice)
            Dim replyString As String
            Dim receiveArgs As New List(Of String)
            Dim terminatedDevice As IDevice

            ' Adapter diagnostics are written only while logFileDiscoverCount is zero.
            If logFileDiscoverCount = 0 Then
                logText = "DiscoverEthernet"
                SaveToLogFile(logFileName, logText)

                logText = "Get Ethernet adapter info"
                SaveToLogFile(logFileName, logText)

                ' Ethernet adapter info
                For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
                    ' Only Wi-Fi and wired Ethernet adapters are logged; every other interface
                    ' type is skipped by Continue For.
                    If adapter.NetworkInterfaceType = NetworkInterfaceType.Wireless80211 Then
                        logText = "Wireless interface"
                        SaveToLogFile(logFileName, logText)
                    ElseIf adapter.NetworkInterfaceType = NetworkInterfaceType.Ethernet Then
                        logText = "Ethernet interface"
                        SaveToLogFile(logFileName, logText)
                    Else
                        Continue For
                    End If

                    logText = adapter.Name
                    SaveToLogFile(logFileName, logText)

                    logText = adapter.Description
                    SaveToLogFile(logFileName, logText)

                    logText = "Status: " & adapter.OperationalStatus.ToString
                    SaveToLogFile(logFileName, logText)

                    ' Only IPv4 unicast addresses are logged with their masks, matching the IPv4
                    ' socket used for discovery.
                    For Each x As UnicastIPAddressInformation In adapter.GetIPProperties.UnicastAddresses
                        If (x.Address.AddressFamily = AddressFamily.InterNetwork) Then
                            logText = "IP address: " & x.Address.ToString
                            SaveToLogFile(logFileName, logText)

                            logText = "Mask: " & x.IPv4Mask.ToString
                            SaveToLogFile(logFileName, logText)
                        End If
                    Next

                Next
            End If

            ' create a UDP socket
            ' if LocalEndPoint is already in use, listen at any available port
            Dim listenerClient As UdpClient
            ' Binding fails if another socket already holds adapterIP:16241. The fallback binds to
            ' all addresses with an OS-assigned port, which is why the real port is read back from
            ' the socket below.
            Try
                listenerClient = New UdpClient(LocalEndPoint)
            Catch
                listenerClient = New UdpClient(0)
            End Try
            ' udpListener now holds the endpoint that was actually bound, and its port is what
            ' devices are told to reply to.
            udpListener = listenerClient.Client.LocalEndPoint

            If logFileDiscoverCount = 0 Then
                logText = "UDPListener endpoint: " & udpListener.Address.ToString & ":" & udpListener.Port.ToString
                SaveToLogFile(logFileName, logText)
            End If

            listenerClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)


            'send the broadcast message
            '
            Dim serial As String = ""

            Dim force As New IPEndPoint(IPAddress.Any, 16241)
            Dim receiver As New IPEndPoint(IPAddress.Any, udpListener.Port)

            ' Broadcast must be enabled on the sending socket, or SendTo a broadcast address
            ' raises a SocketException.
            udpSocket.EnableBroadcast = True

            ' A failed send is only logged; the receive loop still runs and simply finds no
            ' replies.
            Try
                ' The payload is the discovery text, a comma and the listener port. For example,
                ' it is "probe47219053disc,16241" when the preferred bind succeeded, or
                ' "probe47219053disc,50123" if the fallback got port 50123.
                discString = "probe47219053disc," & udpListener.Port

                bytesToSend = System.Text.ASCIIEncoding.ASCII.GetBytes(discString)
                udpSocket.SendTo(bytesToSend, broadcastEndpoint)

                If logFileDiscoverCount = 0 Then
                    logText = "Send discovery string to: " & broadcastEndpoint.Address.ToString & ":" & broadcastEndpoint.Port.ToString
                    SaveToLogFile(logFileName, logText)
                End If

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try


            'check for data recieved, if there is some, then read it.
            'This is an blocking call. But at this point, we have essentially no work to do
            Dim timeout As Integer = 1000
            ' The loop below listens for 200 ms measured by the stopwatch, not for the 1000 set
            ' just above.
            timeout = 200
            Dim sw As New Stopwatch
            Dim bytesavailable As Integer
            sw.Restart()

            While (sw.ElapsedMilliseconds() < timeout)
                ' Polling Available keeps the loop out of Receive while nothing has arrived, so it
                ' keeps checking until the 200 ms window closes.
                bytesavailable = listenerClient.Available

                ' A datagram is read only when more than 20 bytes are queued; smaller amounts stay
                ' queued and are not consumed by this loop.
                If bytesavailable > 20 Then
                    ' Receive returns one whole datagram and overwrites receiver with the sender's
                    ' endpoint.
                    Dim ReceiveByte As Byte() = listenerClient.Receive(receiver) 'this will block, but we know there is data
                    ' Replies shorter than three bytes are discarded before parsing.
                    If ReceiveByte.Count() < 3 Then
                        Continue While
                    End If

                    replyString = ASCIIEncoding.ASCII.GetString(ReceiveByte)

                    If logFileDiscoverCount = 0 Then
                        logText = "received: " & replyString
                        SaveToLogFile(logFileName, logText)
                    End If

                    Dim bFound As Boolean = False
                    Dim terminatedDeviceArgs As New List(Of String)

                    Dim bTerminate As Boolean = True
                    ' parseEthernetReply splits the reply text into receiveArgs. The fields are
                    ' used only when there are at least nine of them, and index 1 is compared
                    ' against the MAC addresses of devices already found.
                    bytesavailable = parseEthernetReply(replyString, receiveArgs)

                    If receiveArgs.Count > 8 Then
                        Dim bDuplicate As Boolean = False

                        If logFileDiscoverCount = 0 Then
                            logText = "Found " & deviceList.Count & " ethernet devices"
                            SaveToLogFile(logFileName, logText)
                        End If

                        ' If a reply's MAC address (field 1) matches a stored device, that device
                        ' is refreshed through ConfigureUDPDevice instead of getting a second
                        ' entry, so a device that answers twice within the window appears once.
                        For Each terminatedDevice In deviceList.Values
                            Try
                                If IsNothing(terminatedDevice) Then Continue For

                                If CType(terminatedDevice.Connection, UDPConnection).MACAddress = receiveArgs(1) Then
                                    bDuplicate = True

                                    ConfigureUDPDevice(terminatedDevice, receiveArgs.ToList)
                                    Exit For
                                End If

                            Catch ex As Exception
                                ' An error with one stored device, such as a connection that
                                ' cannot be cast to UDPConnection, is logged and the scan moves on
                                ' to the next device.
                                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                                SaveToLogFile(logFileName, logText)

                                replyString = ex.Message
                            End Try
                        Next

                        If bDuplicate = False Then
                            ' A new device is built from the fields; if ConfigureUDPDevice returns
                            ' Nothing, the reply is ignored and polling continues.
                            terminatedDevice = ConfigureUDPDevice(receiveArgs.ToList)

                            If IsNothing(terminatedDevice) Then Continue While

                            CType(terminatedDevice.Connection, UDPConnection)._LocalEndpoint = listenerClient.Client.LocalEndPoint.ToString

                            If logFileDiscoverCount = 0 Then
                                logText = "Found: " & terminatedDevice.SerialNumber(0) & " at " & CType(terminatedDevice.Connection, UDPConnection).IPAddress(0)
                                SaveToLogFile(logFileName, logText)

                                logText = "Adding " & terminatedDevice.SerialNumber(0) & " to list"
                                SaveToLogFile(logFileName, logText)

                            End If

                            ' Dictionary.Add throws if a device with a different MAC reports a
                            ' serial number already in the dictionary. That exception reaches the
                            ' outer Catch, and the whole call returns Nothing.
                            deviceList.Add(terminatedDevice.SerialNumber(0), terminatedDevice)
                        Else
                            logText = "Duplicate found: " & terminatedDevice.SerialNumber(0) & " at " & CType(terminatedDevice.Connection, UDPConnection).IPAddress(0)
                        End If
                    End If
                End If
            End While


            ' Closing the listener frees its port so a later call can bind 16241 again.
            listenerClient.Close()
            udpSocket.Close()

            Return deviceList

        Catch ex As System.Exception
            ' Any exception not handled above, such as bad address text, a socket creation error
            ' or a duplicate key, is logged with its stack trace, and the caller gets Nothing
            ' rather than a partial result.
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)

            Dim s As String = ex.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Performs the same discovery as the other overload, but sends to the limited broadcast
    ''' address and returns devices as a list in arrival order. Because there is no serial-number
    ''' key, two devices with the same serial can both be returned as long as their MAC addresses
    ''' differ.
    ''' </summary>
    Public Overloads Function DiscoverEthernet(ByVal adapterIP As String) As List(Of Devices.IDevice)
        Try

            Dim LocalEndPoint As New IPEndPoint(IPAddress.Parse(adapterIP), 16241)

            Dim discString As String = "probe47219053disc," & LocalEndPoint.Port.ToString
            Dim discLen As Integer = Len("probe47219053disc")
            Dim bytesToSend As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes("probe47219053disc")

            'ethernet discovery is handled via UDP broadcast
            '
            '   create a UDP socket
            Dim udpSocket As New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Dim udpListener As New System.Net.IPEndPoint(IPAddress.Any, 0)

            Dim broadcastIP As String = "255.255.255.255"
            Dim broadcastEndpoint As New System.Net.IPEndPoint(IPAddress.Parse(broadcastIP), 1235)

            Dim UDPport As Integer = 1235

            Dim deviceList As New List(Of Devices.IDevice)
            Dim replyString As String
            Dim receiveArgs As New List(Of String)
            Dim terminatedDevice As IDevice

            If logFileDiscoverCount = 0 Then
                logText = "DiscoverEthernet"
                SaveToLogFile(logFileName, logText)

                logText = "Get Ethernet adapter info"
                SaveToLogFile(logFileName, logText)

                ' Ethernet adapter info
                For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
                    If adapter.NetworkInterfaceType = NetworkInterfaceType.Wireless80211 Then
                        logText = "Wireless interface"
                        SaveToLogFile(logFileName, logText)
                    ElseIf adapter.NetworkInterfaceType = NetworkInterfaceType.Ethernet Then
                        logText = "Ethernet interface"
                        SaveToLogFile(logFileName, logText)
                    Else
                        Continue For
                    End If

                    logText = adapter.Name
                    SaveToLogFile(logFileName, logText)

                    logText = adapter.Description
                    SaveToLogFile(logFileName, logText)

                    logText = "Status: " & adapter.OperationalStatus.ToString
                    SaveToLogFile(logFileName, logText)

                    For Each x As UnicastIPAddressInformation In adapter.GetIPProperties.UnicastAddresses
                        If (x.Address.AddressFamily = AddressFamily.InterNetwork) Then
                            logText = "IP address: " & x.Address.ToString
                            SaveToLogFile(logFileName, logText)

                            logText = "Mask: " & x.IPv4Mask.ToString
                            SaveToLogFile(logFileName, logText)
                        End If
                    Next

                Next
            End If

            ' create a UDP socket
            ' if LocalEndPoint is already in use, listen at any available port
            Dim listenerClient As UdpClient
            ' Uses the same fallback: if adapterIP:16241 cannot be bound, an OS-chosen port on all
            ' addresses is used instead.
            Try
                listenerClient = New UdpClient(LocalEndPoint)
            Catch
                listenerClient = New UdpClient(0)
            End Try
            udpListener = listenerClient.Client.LocalEndPoint

            If logFileDiscoverCount = 0 Then
                logText = "UDPListener endpoint: " & udpListener.Address.ToString & ":" & udpListener.Port.ToString
                SaveToLogFile(logFileName, logText)
            End If


            listenerClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)

            'send the broadcast message
            '
            Dim serial As String = ""

            Dim force As New IPEndPoint(IPAddress.Any, 16241)
            Dim receiver As New IPEndPoint(IPAddress.Any, udpListener.Port)

            udpSocket.EnableBroadcast = True

            Try
                ' The port embedded here is the one actually bound, so replies reach this listener
                ' even after the fallback.
                discString = "probe47219053disc," & udpListener.Port

                bytesToSend = System.Text.ASCIIEncoding.ASCII.GetBytes(discString)
                udpSocket.SendTo(bytesToSend, broadcastEndpoint)

                If logFileDiscoverCount = 0 Then
                    logText = "Send discovery string to: " & broadcastEndpoint.Address.ToString & ":" & broadcastEndpoint.Port.ToString
                    SaveToLogFile(logFileName, logText)
                End If

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)

            End Try

            'check for data recieved, if there is some, then read it.
            'This is an blocking call. But at this point, we have essentially no work to do
            Dim timeout As Integer = 1000
            timeout = 200
            Dim sw As New Stopwatch
            Dim bytesavailable As Integer
            sw.Restart()


            ' Polls for 200 ms; devices that reply later are not returned by this call.
            While (sw.ElapsedMilliseconds() < timeout)
                bytesavailable = listenerClient.Available


                ' Reading starts only once more than 20 bytes are waiting, the same threshold as
                ' the other overload.
                If bytesavailable > 20 Then
                    Dim ReceiveByte As Byte() = listenerClient.Receive(receiver)    'this should not block, but we know there is data
                    If ReceiveByte.Count() < 3 Then
                        Continue While
                    End If

                    replyString = ASCIIEncoding.ASCII.GetString(ReceiveByte)

                    If logFileDiscoverCount = 0 Then
                        logText = "received: " & replyString
                        SaveToLogFile(logFileName, logText)
                    End If

                    Dim bFound As Boolean = False
                    Dim terminatedDeviceArgs As New List(Of String)

                    Dim bTerminate As Boolean = True
                    ' parseEthernetReply fills receiveArgs; a reply yielding fewer than nine
                    ' fields is dropped.
                    bytesavailable = parseEthernetReply(replyString, receiveArgs)

                    If receiveArgs.Count > 8 Then
                        Dim bDuplicate As Boolean = False

                        If logFileDiscoverCount = 0 Then
                            logText = "Found " & deviceList.Count & " ethernet devices"
                            SaveToLogFile(logFileName, logText)
                        End If

                        ' Duplicate detection compares MAC addresses only, so the list holds one
                        ' entry per MAC.
                        For Each terminatedDevice In deviceList
                            Try
                                If IsNothing(terminatedDevice) Then Continue For

                                If CType(terminatedDevice.Connection, UDPConnection).MACAddress = receiveArgs(1) Then
                                    bDuplicate = True

                                    ConfigureUDPDevice(terminatedDevice, receiveArgs.ToList)
                                    Exit For
                                End If

                            Catch ex As Exception
                                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                                SaveToLogFile(logFileName, logText)

                                replyString = ex.Message
                            End Try
                        Next

                        If bDuplicate = False Then
                            terminatedDevice = ConfigureUDPDevice(receiveArgs.ToList)

                            ' A reply that ConfigureUDPDevice cannot turn into a device is skipped
                            ' without ending the loop.
                            If IsNothing(terminatedDevice) Then Continue While

                            CType(terminatedDevice.Connection, UDPConnection)._LocalEndpoint = listenerClient.Client.LocalEndPoint.ToString

                            If logFileDiscoverCount = 0 Then
                                logText = "Found: " & terminatedDevice.SerialNumber(0) & " at " & CType(terminatedDevice.Connection, UDPConnection).IPAddress(0)
                                SaveToLogFile(logFileName, logText)

                                logText = "Adding " & terminatedDevice.SerialNumber(0) & " to list"
                                SaveToLogFile(logFileName, logText)
                            End If

                            ' Devices are appended in the order their first reply arrived.
                            deviceList.Add(terminatedDevice)
                        End If
                    End If
                End If
            End While


            listenerClient.Close()
            udpSocket.Close()

            ' The list is empty when no device answered within the window.
            Return deviceList

        Catch ex As System.Exception
            ' Unhandled failures are logged and reported to the caller as Nothing, the same
            ' contract as the dictionary overload.
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)

            Dim s As String = ex.Message
            Return Nothing
        End Try
    End Function
End Class
End Namespace
