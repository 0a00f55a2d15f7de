' Discovers network devices by broadcasting a fixed ASCII discovery string over UDP from every
' active IPv4 address on wired and wireless adapters, and turns the replies into IDevice objects.
' DiscoverEthernet sends the broadcast, collects replies for a short window on each address, and
' builds or refreshes devices through parseEthernetReply and ConfigureUDPDevice.
' DiscoverEthernetNew walks the same adapters but hands each address and mask to the
' DiscoverEthernet overload that returns a dictionary keyed by serial number. It then merges
' consecutive serial numbers into one device. Both methods use the shared logText, logFileName and
' logFileDiscoverCount members, and write detailed logging only while logFileDiscoverCount is
' zero. Both drop duplicates by MAC address.
Option Strict On
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Linq
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero.Connections
Imports System.ComponentModel
Imports LibUsbDotNet
Imports LibUsbDotNet.Info
Imports LibUsbDotNet.Main

Namespace Pribero.Connections
Partial Public NotInheritable Class Discovery


#Region "Discover UDP Devices"
    ''' <summary>
    ''' Returns devices from every up IPv4 address on Ethernet and wireless adapters, with runs of
    ''' consecutive hexadecimal serial numbers folded into the first device of the run. Any error
    ''' while reading an address or its mask, or while discovering on it, ends the scan early and
    ''' returns the devices gathered so far. An error outside those blocks returns Nothing, so
    ''' callers must handle both a partial list and Nothing.
    ''' </summary>
    Function DiscoverEthernetNew() As List(Of IDevice)
        Try
            ' Generate a discovery string, same for all interfaces
            Dim localEndpoint As IPEndPoint = New IPEndPoint(IPAddress.Any, 16241)
            Dim message As String = "chuck53678354chen," & localEndpoint.Port.ToString
            Dim cmd_len As Integer = Len("chuck53678354chen")
            Dim sendBuff() As Byte = System.Text.Encoding.ASCII.GetBytes("chuck53678354chen")
            Dim LocalEndpointReceive As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)
            Dim host As String = "255.255.255.255"
            Dim remoteEndpoint As IPEndPoint = New IPEndPoint(IPAddress.Parse(host), 1235)
            Dim port As Integer = 1235
            Dim discoveredDevices As List(Of IDevice)
            Dim serialNumber As List(Of String)
            Dim crcCheck As Boolean
            Dim numReceived As Integer
            Dim elapsedTime As Stopwatch
            Dim receiveBuffer() As Byte

            ' All devices on interface
            Dim allDevices As Dictionary(Of String, IDevice)
            Dim thisSerialNumber As String
            Dim thisDevice As IDevice
            Dim newDevice As Boolean = False
            Dim device As IDevice


            ' Create a dictionary with the key being serial number
            allDevices = New Dictionary(Of String, IDevice)

            ' Create a new list of discovered devices
            discoveredDevices = New List(Of IDevice)

            ' Create a new list of serial numbers
            serialNumber = New List(Of String)

            receiveBuffer = New Byte(1024) {}
            elapsedTime = New Stopwatch

            Dim ethernetAdapter() As System.Net.NetworkInformation.NetworkInterface

            ' Verbose tracing is written only while logFileDiscoverCount is zero; on other passes
            ' only errors reach the log.
            If logFileDiscoverCount = 0 Then
                logText = "DiscoverEthernet"
                SaveToLogFile(logFileName, logText)
                logText = "Get Ethernet adapter info"
                SaveToLogFile(logFileName, logText)
            End If
            ' Every adapter is listed, including virtual and down ones; the type filter below
            ' narrows them.
            ethernetAdapter = NetworkInterface.GetAllNetworkInterfaces
            For Each thisAdapter In ethernetAdapter
                ' Only Wireless80211 and Ethernet adapters go on; every other type reaches
                ' Continue For and is skipped without logging.
                If thisAdapter.NetworkInterfaceType = NetworkInterfaceType.Wireless80211 Then
                    If logFileDiscoverCount = 0 Then
                        logText = "Wireless interface"
                        SaveToLogFile(logFileName, logText)
                    End If
                ElseIf thisAdapter.NetworkInterfaceType = NetworkInterfaceType.Ethernet Then
                    If logFileDiscoverCount = 0 Then
                        logText = "Ethernet interface"
                        SaveToLogFile(logFileName, logText)
                    End If
                Else
                    Continue For
                End If
                If logFileDiscoverCount = 0 Then
                    logText = thisAdapter.Name
                    SaveToLogFile(logFileName, logText)
                    logText = thisAdapter.Description
                    SaveToLogFile(logFileName, logText)
                End If
                Dim opStatus As OperationalStatus = thisAdapter.OperationalStatus
                If logFileDiscoverCount = 0 Then
                    logText = "Status: " & opStatus.ToString
                    SaveToLogFile(logFileName, logText)
                End If
                ' Each unicast address is handled separately, so an adapter with two IPv4
                ' addresses is probed twice.
                For Each addrInfo In thisAdapter.GetIPProperties.UnicastAddresses
                    ' The IPv4 check is made per address, so an adapter without IPv4 logs its
                    ' message once for each of its addresses.
                    If thisAdapter.Supports(NetworkInterfaceComponent.IPv4) Then
                        ' IPv6 addresses fail this test and are passed over silently.
                        If addrInfo.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            If logFileDiscoverCount = 0 Then
                                logText = "IP address: " & addrInfo.Address.ToString()
                                SaveToLogFile(logFileName, logText)
                                logText = "Mask: " & addrInfo.IPv4Mask.ToString
                                SaveToLogFile(logFileName, logText)
                            End If
                            ' Down adapters are logged but never probed, so a cable that is
                            ' unplugged yields no devices and no error.
                            If opStatus = OperationalStatus.Up Then 'if the interface is active
                                Dim myIPAddress As String
                                Try
                                    myIPAddress = addrInfo.Address.ToString()
                                Catch ex As Exception
                                    logText = "Error getting ip address from network adapter " & ex.TargetSite.Name & vbCrLf & ex.Message _
                            			& vbCrLf & ex.StackTrace
                                    SaveToLogFile(logFileName, logText)
                                    ' Returning here stops the whole scan, so adapters later in
                                    ' the list are never probed.
                                    Return discoveredDevices
                                End Try
                                Dim mySubnetMask As String
                                Try
                                    mySubnetMask = addrInfo.IPv4Mask.ToString()
                                Catch ex As Exception
                                    logText = "Error getting subnet mask from network adapter " & ex.TargetSite.Name & vbCrLf & ex.Message _
                            			& vbCrLf & ex.StackTrace
                                    SaveToLogFile(logFileName, logText)
                                    Return discoveredDevices
                                End Try
                                ' Discover ethernet devices on this interface
                                Try
                                    Dim sortedAllDevices As Dictionary(Of String, IDevice)
                                    Dim serialValue As Integer
                                    Dim ndx As Integer
                                    Dim ndxCount As Integer
                                    sortedAllDevices = New Dictionary(Of String, IDevice)
                                    ' Sort all devices on this interface by serial number so that linked serial numbers follow each other
                                    sortedAllDevices = DiscoverEthernet(myIPAddress, mySubnetMask)
                                    ' Order By Descending followed by Reverse gives ascending
                                    ' ordinal order of the key strings. Keys of equal length in
                                    ' hex sort like their values, so a device's extra serial
                                    ' numbers come directly after its base number.
                                    For Each kvp As KeyValuePair(Of String, IDevice) In (From item As KeyValuePair(Of String, IDevice) In sortedAllDevices Order By item.Key Descending).Reverse()
                                        ' Handle devices with more than one serial number
                                        serialValue = CInt(Val("&H" + kvp.Key))
                                        ' A key extends the current run when it equals the run's
                                        ' base (ndx) plus the count already in the run. Example:
                                        ' keys 00001000, 00001001, 00001002. 0x1000 does not
                                        ' match, so it becomes the base with ndxCount 1. 0x1001 -
                                        ' 1 = 0x1000 matches, and so does 0x1002 - 2, so both fold
                                        ' into 00001000.
                                        If ndx = (serialValue - ndxCount) Then
                                            ' The base key is rebuilt as eight uppercase hex
                                            ' digits, so the lookup below finds it only when the
                                            ' stored keys use that same format.
                                            thisSerialNumber = ndx.ToString("X8")
                                            allDevices(thisSerialNumber).SerialNumber.Add(kvp.Key)
                                            ' Only the first IP address of the folded entry is
                                            ' copied, and it is appended to the base device's
                                            ' UDPConnection address list.
                                            CType(allDevices(thisSerialNumber).Connection, UDPConnection).IPAddress.Add(CType(kvp.Value.Connection, UDPConnection).IPAddress(0))
                                            ndxCount = ndxCount + 1
                                        Else
                                            ' A number that does not continue the run starts a new
                                            ' one: the device is stored under its own key and
                                            ' becomes the new base.
                                            allDevices(kvp.Key) = kvp.Value
                                            ndxCount = 1
                                            ndx = serialValue
                                        End If
                                    Next
                                Catch ex As Exception

                                    ' Any failure during discovery on an address ends the whole
                                    ' scan. Error code 10060 is the Winsock receive timeout and is
                                    ' logged briefly, while other errors are logged with their
                                    ' stack trace.
                                    If ex.GetType Is GetType(System.Net.Sockets.SocketException) Then
                                        ' NOTE: 10060 is expected to occurr because the receive is blocking.
                                        If CType(ex, System.Net.Sockets.SocketException).ErrorCode = 10060 Then
                                            'throwing an exception for a receive timeout is really bad practice. 
                                            'This just tells me that the adapter I used for detection doesn't see any devices'' 
                                            logText = "Socket.receive timed out. "
                                            SaveToLogFile(logFileName, logText)
                                        Else
                                            logText = "Error receiving message: " & ex.TargetSite.Name & vbCrLf & ex.Message _
                                          & vbCrLf & ex.StackTrace
                                            SaveToLogFile(logFileName, logText)
                                        End If
                                    Else
                                        logText = "Error receiving message: " & ex.TargetSite.Name & vbCrLf & ex.Message _
                                        & vbCrLf & ex.StackTrace
                                        SaveToLogFile(logFileName, logText)
                                    End If
                                    Return discoveredDevices
                                End Try

                                ' Add the found ethernet device(s) to the list if not already there
                                For Each thisDevice In allDevices.Values()
                                    ' Here newDevice becomes True when a device with the same MAC
                                    ' is already in the list, which means the candidate is
                                    ' skipped.
                                    newDevice = False
                                    For Each device In discoveredDevices
                                        Try
                                            If (device Is Nothing) Then
                                                Continue For
                                            End If
                                            ' Matching is by the MACAddress of the UDPConnection,
                                            ' so a device reached through two adapters appears
                                            ' once, with the entry found first.
                                            If CType(device.Connection, UDPConnection).MACAddress = CType(thisDevice.Connection, UDPConnection).MACAddress Then
                                                newDevice = True
                                                Exit For
                                            End If
                                        Catch ex As Exception
                                            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                                            SaveToLogFile(logFileName, logText)
                                            message = ex.Message
                                        End Try
                                    Next
                                    If Not newDevice Then
                                        device = thisDevice
                                        ' A Nothing value in the dictionary is skipped rather than
                                        ' added to the result list.
                                        If (device Is Nothing) Then
                                            Continue For
                                        End If
                                        If logFileDiscoverCount = 0 Then
                                            ' Logging reads only the first serial number and first
                                            ' IP address, even when the run has gathered several.
                                            logText = "Found: " & device.SerialNumber.Item(0) & " at " & CType(device.Connection, UDPConnection).IPAddress.Item(0)
                                            SaveToLogFile(logFileName, logText)
                                            logText = "Adding " & device.SerialNumber.Item(0) & " to list"
                                            SaveToLogFile(logFileName, logText)
                                        End If
                                        discoveredDevices.Add(device)
                                    End If
                                Next

                                elapsedTime.Stop()
                            End If
                        End If
                    Else
                        If logFileDiscoverCount = 0 Then
                            logText = "Interface doesn't support IPv4"
                            SaveToLogFile(logFileName, logText)
                        End If
                    End If
                Next
            Next
            ' The list can be empty when no adapter is up or no replies arrived.
            Return discoveredDevices
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim message As String = ex.Message
            ' Unlike the inner handlers, this path returns Nothing instead of a partial list.
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Broadcasts the discovery string from each up IPv4 address and builds a device for each
    ''' distinct MAC that answers. Replies from a MAC already in the list update that device in
    ''' place. Failures while sending return the devices found so far, and a receive timeout or
    ''' error ends listening only for the current address. Errors outside those blocks return
    ''' Nothing.
    ''' </summary>
    Overloads Function DiscoverEthernet() As List(Of IDevice)
        Try
            'start by sending broadcast

            Dim localEndpoint As IPEndPoint = New IPEndPoint(IPAddress.Any, 16241)
            Dim message As String = "chuck53678354chen," & localEndpoint.Port.ToString
            Dim cmd_len As Integer = Len("chuck53678354chen")
            Dim sendBuff() As Byte = System.Text.Encoding.ASCII.GetBytes("chuck53678354chen")
            ' This first socket is never bound; it exists so that the Close before each address
            ' always has a socket to close.
            Dim socket As Socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Dim LocalEndpointReceive As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)
            Dim host As String = "255.255.255.255"
            Dim remoteEndpoint As IPEndPoint = New IPEndPoint(IPAddress.Parse(host), 1235)
            Dim port As Integer = 1235
            Dim foundDevices As List(Of IDevice)
            Dim serialNumber As List(Of String)
            Dim crcCheck As Boolean
            Dim numReceived As Integer
            Dim elapsedTime As Stopwatch
            Dim receiveBuffer() As Byte

            foundDevices = New List(Of IDevice)
            serialNumber = New List(Of String)

            receiveBuffer = New Byte(1024) {}
            elapsedTime = New Stopwatch

            Dim ethernetAdapter() As System.Net.NetworkInformation.NetworkInterface

            If logFileDiscoverCount = 0 Then
                logText = "DiscoverEthernet"
                SaveToLogFile(logFileName, logText)
                logText = "Get Ethernet adapter info"
                SaveToLogFile(logFileName, logText)
            End If
            ethernetAdapter = NetworkInterface.GetAllNetworkInterfaces
            ' The adapter filter and logging repeat those of DiscoverEthernetNew, so changes to
            ' the selection rules belong in both methods.
            For Each thisAdapter In ethernetAdapter
                If thisAdapter.NetworkInterfaceType = NetworkInterfaceType.Wireless80211 Then
                    If logFileDiscoverCount = 0 Then
                        logText = "Wireless interface"
                        SaveToLogFile(logFileName, logText)
                    End If
                ElseIf thisAdapter.NetworkInterfaceType = NetworkInterfaceType.Ethernet Then
                    If logFileDiscoverCount = 0 Then
                        logText = "Ethernet interface"
                        SaveToLogFile(logFileName, logText)
                    End If
                Else
                    Continue For
                End If
                If logFileDiscoverCount = 0 Then
                    logText = thisAdapter.Name
                    SaveToLogFile(logFileName, logText)
                    logText = thisAdapter.Description
                    SaveToLogFile(logFileName, logText)
                End If
                Dim opStatus As OperationalStatus = thisAdapter.OperationalStatus
                If logFileDiscoverCount = 0 Then
                    logText = "Status: " & opStatus.ToString
                    SaveToLogFile(logFileName, logText)
                End If
                For Each addrInfo In thisAdapter.GetIPProperties.UnicastAddresses
                    If thisAdapter.Supports(NetworkInterfaceComponent.IPv4) Then
                        If addrInfo.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                            If logFileDiscoverCount = 0 Then
                                logText = "IP address: " & addrInfo.Address.ToString()
                                SaveToLogFile(logFileName, logText)
                                logText = "Mask: " & addrInfo.IPv4Mask.ToString
                                SaveToLogFile(logFileName, logText)
                            End If
                            If opStatus = OperationalStatus.Up Then
                                Try
                                    ' Binding to the adapter's own address sends the broadcast out
                                    ' through that interface, and local port 16241 is the port
                                    ' named in the message for replies.
                                    localEndpoint.Address = addrInfo.Address
                                    ' The socket for the previous address is closed before a new
                                    ' one binds, because two open sockets could not share local
                                    ' port 16241.
                                    socket.Close()
                                    socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                                    socket.EnableBroadcast = True
                                    ' Each Receive blocks for at most 100 ms before throwing a
                                    ' timeout SocketException, which is what ends the listening
                                    ' loop below.
                                    socket.ReceiveTimeout = 100
                                    socket.Bind(localEndpoint)
                                    ' Send the discovery broadcast message
                                    message = "chuck53678354chen," & localEndpoint.Port
                                    sendBuff = System.Text.Encoding.ASCII.GetBytes(message)
                                    socket.SendTo(sendBuff, remoteEndpoint)
                                    If logFileDiscoverCount = 0 Then
                                        logText = "Send discovery string to: " & remoteEndpoint.Address.ToString & ":" & remoteEndpoint.Port.ToString
                                        SaveToLogFile(logFileName, logText)
                                    End If

                                Catch ex As Exception
                                    logText = "Error sending discovery string: " & ex.TargetSite.Name & vbCrLf & ex.Message _
                                    & vbCrLf & ex.StackTrace
                                    SaveToLogFile(logFileName, logText)
                                    socket.Close()
                                    ' A send failure returns at once, so later addresses and
                                    ' adapters are not probed.
                                    Return foundDevices
                                End Try
                                elapsedTime.Restart()
                                ' Elapsed time is checked only between receives. A reply at 40 ms
                                ' allows one more Receive, which may wait up to 100 ms, so one
                                ' address can hold the scan for about 150 ms.
                                While elapsedTime.ElapsedMilliseconds < 50

                                    Try
                                        numReceived = socket.Receive(receiveBuffer)
                                    Catch ex As Exception
                                        ' Do nothing - socket timed out
                                        If ex.GetType Is GetType(System.Net.Sockets.SocketException) Then
                                            ' NOTE: 10060 is expected to occurr because the receive is blocking.
                                            If CType(ex, System.Net.Sockets.SocketException).ErrorCode = 10060 Then
                                                'throwing an exception for a receive timeout is really bad practice. 
                                                'This just tells me that the adapter I used for detection doesn't see any devices'' 
                                                logText = "Socket.receive timed out. "
                                                SaveToLogFile(logFileName, logText)
                                            Else
                                                logText = "Error receiving message: " & ex.TargetSite.Name & vbCrLf & ex.Message _
                                            & vbCrLf & ex.StackTrace
                                                SaveToLogFile(logFileName, logText)
                                            End If
                                        Else
                                            logText = "Error receiving message: " & ex.TargetSite.Name & vbCrLf & ex.Message _
                                            & vbCrLf & ex.StackTrace
                                            SaveToLogFile(logFileName, logText)
                                        End If
                                        ' The first timeout or error ends reading on this address,
                                        ' and the remaining interfaces are still probed.
                                        socket.Close()
                                        Exit While
                                    End Try
                                    ' Replies shorter than three bytes are ignored and listening
                                    ' goes on.
                                    If numReceived >= 3 Then
                                        ' receiveBuffer holds 1025 bytes, since New Byte(1024) sets
                                        ' the upper bound, and only the received bytes are decoded.
                                        message = System.Text.Encoding.ASCII.GetString(receiveBuffer, 0, numReceived)
                                        If logFileDiscoverCount = 0 Then
                                            logText = "received: " & message
                                            SaveToLogFile(logFileName, logText)
                                        End If
                                        crcCheck = False
                                        ' parseEthernetReply fills serialNumber with the reply's
                                        ' fields; its return value overwrites numReceived, which
                                        ' is set again by the next Receive.
                                        numReceived = parseEthernetReply(message, serialNumber)
                                        ' At least nine fields must be present; field 1 is
                                        ' compared with MACAddress below, so shorter replies are
                                        ' dropped.
                                        If serialNumber.Count > 8 Then 'we have a valid UDP message from device - ASC DAT LST FMT N_ECH SR
                                            Dim thisDevice As IDevice
                                            Dim newDevice As Boolean = False
                                            If logFileDiscoverCount = 0 Then
                                                logText = "Found " & foundDevices.Count & " ethernet devices"
                                                SaveToLogFile(logFileName, logText)
                                            End If
                                            For Each device In foundDevices
                                                Try
                                                    If (device Is Nothing) Then
                                                        Continue For
                                                    End If
                                                    ' Here newDevice becomes True when the reply's MAC
                                                    ' already belongs to a device in foundDevices. That
                                                    ' device is then reconfigured from the new fields,
                                                    ' and no second entry is made.
                                                    If CType(device.Connection, UDPConnection).MACAddress = serialNumber(1) Then 'device we already know about
                                                        newDevice = True
                                                        ' ToList passes a copy, so the later parses that
                                                        ' refill serialNumber cannot change the list given
                                                        ' to the device.
                                                        ConfigureUDPDevice(device, serialNumber.ToList())
                                                        Exit For
                                                    End If
                                                Catch ex As Exception
                                                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                                                    SaveToLogFile(logFileName, logText)
                                                    message = ex.Message
                                                End Try
                                            Next
                                            If Not newDevice Then
                                                ' For an unknown MAC, a new device is built from a
                                                ' copy of the fields. If Nothing comes back, the
                                                ' reply is dropped and the next receive begins.
                                                thisDevice = ConfigureUDPDevice(serialNumber.ToList())
                                                If (thisDevice Is Nothing) Then
                                                    Continue While
                                                End If
                                                ' The bound local endpoint, with address and port
                                                ' 16241, is stored as text on the connection so the
                                                ' device remains tied to the adapter that found it.
                                                CType(thisDevice.Connection, UDPConnection)._LocalEndpoint = socket.LocalEndPoint.ToString

                                                If logFileDiscoverCount = 0 Then
                                                    logText = "Found: " & thisDevice.SerialNumber.Item(0) & " at " & CType(thisDevice.Connection, UDPConnection).IPAddress.Item(0)
                                                    SaveToLogFile(logFileName, logText)
                                                    logText = "Adding " & thisDevice.SerialNumber.Item(0) & " to list"
                                                    SaveToLogFile(logFileName, logText)
                                                End If
                                                ' Devices are added in the order their replies
                                                ' arrive, across all adapters.
                                                foundDevices.Add(thisDevice)
                                            Else

                                            End If

                                        End If
                                    Else

                                    End If
                                End While
                                ' The socket is closed on this normal exit path; after a receive
                                ' timeout it was already closed inside the Catch.
                                elapsedTime.Stop()
                                socket.Close()
                            End If
                        End If
                    Else
                        If logFileDiscoverCount = 0 Then
                            logText = "Interface doesn't support IPv4"
                            SaveToLogFile(logFileName, logText)
                        End If
                    End If
                Next
            Next
            ' Each MAC appears at most once in the list, but one device may be updated several
            ' times if it answers on more than one adapter.
            Return foundDevices
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim message As String = ex.Message
            ' Callers get Nothing here rather than an empty list, so they must test for it before
            ' using the result.
            Return Nothing
        End Try
    End Function


#End Region

End Class
End Namespace
