Imports System.Net
Imports System.Net.Sockets
Imports System.Management
Imports System.Threading
Imports System.Text
Imports System.Collections.Concurrent
Imports WindowsApplication1.Pribero.Devices

Namespace Pribero.Connections
Partial Public NotInheritable Class Discovery
    ''' <summary>
    ''' Binds a listener, broadcasts the probe with the listener's real port appended, then collects
    ''' replies for iTimeout milliseconds. Each reply that parses into enough fields becomes a
    ''' device, or refreshes one already found with the same MAC. Returns the list, which is empty
    ''' when nothing answers, or Nothing if an exception escapes the inner handlers.
    ''' </summary>
    Public Function DiscoverEthernet4() As List(Of IDevice)
        Dim soDiscover As Socket = Nothing
        Dim udpListener As UdpClient = Nothing
        Try
            Dim epDevice As IPEndPoint = New IPEndPoint(IPAddress.Any, 16241)
            ' This command and the byte array below are not what gets sent; the probe is rebuilt
            ' in the send block once the listener's actual port is known.
            Dim sEthernetCommand As String = "probe53678354scan," & epDevice.Port.ToString
            Dim iLengthData As Integer = Len("probe53678354scan")
            Dim bEthernetCommand As Byte() = Encoding.ASCII.GetBytes("probe53678354scan")

            ' Raw datagram socket used only to send the broadcast; all replies are read through
            ' udpListener.
            soDiscover = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Dim epFrom As New IPEndPoint(IPAddress.Any, 0)
            Dim sRemoteAddress As String = "255.255.255.255"
            Dim epTo As New IPEndPoint(IPAddress.Parse(sRemoteAddress), 1235)
            Dim iRemotePort As Integer = 1235

            Dim DI188List As New List(Of IDevice)
            Dim DataFromDevice As New List(Of String)

            ' Adapter details are logged only when logFileDiscoverCount is 1, while the per-packet
            ' messages further down require 0. A single value of the counter therefore never
            ' produces both kinds of log lines.
            If logFileDiscoverCount = 1 Then
                logText = "DiscoverEthernet"
                SaveToLogFile(logFileName, logText)

                logText = "Get Ethernet adapter info"
                SaveToLogFile(logFileName, logText)

                Dim allNetworkInterfaces As Net.NetworkInformation.NetworkInterface() = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                ' Only Wi-Fi and Ethernet adapters are logged; every other type is skipped by
                ' Continue For. For each adapter the name, description and status are logged, then
                ' each IPv4 address with its mask. IPv6 entries are filtered out because IPv4Mask
                ' only makes sense for InterNetwork.
                For Each nic As Net.NetworkInformation.NetworkInterface In allNetworkInterfaces
                    If nic.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Wireless80211 Then
                        logText = "Wireless interface"
                        SaveToLogFile(logFileName, logText)
                    ElseIf nic.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Ethernet Then
                        logText = "Ethernet interface"
                        SaveToLogFile(logFileName, logText)
                    Else
                        Continue For
                    End If

                    logText = nic.Name
                    SaveToLogFile(logFileName, logText)
                    logText = nic.Description
                    SaveToLogFile(logFileName, logText)
                    logText = "Status: " & nic.OperationalStatus.ToString
                    SaveToLogFile(logFileName, logText)

                    For Each uii As Net.NetworkInformation.UnicastIPAddressInformation In nic.GetIPProperties().UnicastAddresses
                        If uii.Address.AddressFamily = AddressFamily.InterNetwork Then
                            logText = "IP address: " & uii.Address.ToString
                            SaveToLogFile(logFileName, logText)
                            logText = "Mask: " & uii.IPv4Mask.ToString
                            SaveToLogFile(logFileName, logText)
                        End If
                    Next
                Next
            End If

            Dim epUDPListener As IPEndPoint

            ' The fixed port 16241 is tried first. If that bind throws, port 0 lets the OS pick
            ' any free port. The chosen port is read back below and put into the probe, so devices
            ' reply to whichever port was actually obtained.
            Try
                udpListener = New UdpClient(16241)
            Catch
                udpListener = New UdpClient(0)
            End Try

            epUDPListener = DirectCast(udpListener.Client.LocalEndPoint, System.Net.IPEndPoint)

            If logFileDiscoverCount = 0 Then
                logText = "UDPListener endpoint: " & epUDPListener.Address.ToString & ":" & epUDPListener.Port.ToString
                SaveToLogFile(logFileName, logText)
            End If

            udpListener.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)


            Dim bDataReceived As Boolean
            Dim iAvailable As Integer

            Dim sPad As String = ""

            Dim epFrom2 As New IPEndPoint(IPAddress.Any, 16241)
            ' Receive takes this endpoint ByRef and overwrites it with each sender's address, so
            ' its starting value has no effect.
            Dim epThis As New IPEndPoint(IPAddress.Any, epUDPListener.Port)
            soDiscover.EnableBroadcast = True

            Try
                ' Example: if the listener holds port 16241, the datagram is the ASCII text
                ' "probe53678354scan,16241".
                sEthernetCommand = "probe53678354scan," & epUDPListener.Port
                Dim bEthernetCmd As Byte() = Encoding.ASCII.GetBytes(sEthernetCommand)

                soDiscover.SendTo(bEthernetCmd, epTo)

                If logFileDiscoverCount = 0 Then
                    logText = "Send discovery string to: " & epTo.Address.ToString & ":" & epTo.Port.ToString
                    SaveToLogFile(logFileName, logText)
                End If

            Catch ex As Exception
                ' A send failure is logged but does not leave the method; the polling loop still
                ' runs.
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try

            Dim iTimeout As Integer = 1000
            ' The value 10 replaces 1000, so the listening window is about 10 ms from the Restart
            ' below.
            iTimeout = 10
            Dim sw As New System.Diagnostics.Stopwatch
            sw.Restart()

            ' Busy-polls without sleeping until the stopwatch passes iTimeout. Replies that arrive
            ' after the window are discarded when the listener is closed.
            While sw.ElapsedMilliseconds < iTimeout
                iAvailable = udpListener.Available
                ' The blocking Receive is reached only when more than 20 bytes are already queued,
                ' so the loop never waits on an empty socket.
                If iAvailable > 20 Then
                    Dim bdata As Byte() = udpListener.Receive(epThis)
                    ' Datagrams shorter than 3 bytes are dropped without parsing.
                    If bdata.Count() < 3 Then
                        Continue While
                    End If
                    ' Decoded as ASCII, so any byte above 127 turns into '?' before parsing.
                    sEthernetCommand = System.Text.Encoding.ASCII.GetString(bdata)
                    If logFileDiscoverCount = 0 Then
                        logText = "received: " & sEthernetCommand
                        SaveToLogFile(logFileName, logText)
                    End If
                    bDataReceived = False
                    Dim dataList As New List(Of String)
                    Dim loopAgain As Boolean = True
                    ' The reply text and the shared DataFromDevice list go to parseEthernetReply.
                    ' Its integer result lands in iAvailable, which is reassigned from
                    ' udpListener.Available on the next pass.
                    iAvailable = parseEthernetReply(sEthernetCommand, DataFromDevice)

                    ' A reply is treated as a device record only when DataFromDevice holds at
                    ' least 9 entries.
                    If DataFromDevice.Count > 8 Then
                        Dim bMatchFound As Boolean = False
                        If logFileDiscoverCount = 0 Then
                            logText = "Found " & DI188List.Count & " ethernet devices"
                            SaveToLogFile(logFileName, logText)
                        End If

                        ' Deduplicates by MAC. Entry 1 of the parsed fields is compared with each
                        ' known device's UDPConnection.MACAddress. On a match, that device is
                        ' reconfigured with the new fields instead of being added again, so two
                        ' replies from one unit in the window give one list entry.
                        For Each dev As IDevice In DI188List
                            Try
                                If dev Is Nothing = True Then
                                Else
                                    ' If a device's Connection is not a UDPConnection, CType
                                    ' throws. The Catch logs it and the loop moves on to the next
                                    ' device.
                                    If CType(dev.Connection, UDPConnection).MACAddress = DataFromDevice(1) Then
                                        bMatchFound = True
                                        ' ToList hands over a new list, so the next reply parsed
                                        ' into the shared DataFromDevice does not change what this
                                        ' device was given.
                                        ConfigureUDPDevice(dev, DataFromDevice.ToList())
                                        Exit For
                                    End If
                                End If
                            Catch ex As Exception
                                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                                SaveToLogFile(logFileName, logText)
                                sEthernetCommand = ex.Message
                            End Try
                        Next

                        If bMatchFound = False Then
                            ' A Nothing result means ConfigureUDPDevice produced no device from
                            ' these fields, and the reply is ignored.
                            Dim di As IDevice = ConfigureUDPDevice(DataFromDevice.ToList())
                            If di Is Nothing = True Then
                            Else
                                CType(di.Connection, UDPConnection)._LocalEndpoint = udpListener.Client.LocalEndPoint.ToString
                                If logFileDiscoverCount = 0 Then
                                    ' SerialNumber and IPAddress are indexed properties; only
                                    ' element 0 of each is logged.
                                    logText = "Found: " & di.SerialNumber(0) & " at " & CType(di.Connection, UDPConnection).IPAddress(0)
                                    SaveToLogFile(logFileName, logText)
                                    logText = "Adding " & di.SerialNumber(0) & " to list"
                                    SaveToLogFile(logFileName, logText)
                                End If
                                DI188List.Add(di)
                            End If
                        Else
                        End If
                    Else
                    End If
                Else
                End If
            End While

            ' Both sockets are closed here on the normal path. On an exception the outer Catch
            ' closes whichever of them was created.
            udpListener.Close()
            soDiscover.Close()

            Return DI188List
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim exMessage As String = ex.Message
            If udpListener IsNot Nothing Then udpListener.Close()
            If soDiscover IsNot Nothing Then soDiscover.Close()
            ' Nothing signals a failure, while an empty list means nobody answered. Callers need
            ' to tell these two results apart.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Uses two UdpClients instead of a raw socket. The sender binds to 16241, or any free port,
    ''' and is connected to the broadcast address. The listener then binds to the sender's exact
    ''' local endpoint, the probe carries that port, and replies are collected for 100 ms without
    ''' per-packet logging.
    ''' </summary>
    Public Function DiscoverEthernet3() As List(Of IDevice)
        Dim soDiscover As UdpClient = Nothing
        Dim udpListener As UdpClient = Nothing
        Try
            Dim epDevice As IPEndPoint = New IPEndPoint(IPAddress.Any, 16241)
            Dim sEthernetCommand As String = "probe53678354scan," & epDevice.Port.ToString
            Dim iLengthData As Integer = Len("probe53678354scan")
            Dim bEthernetCommand As Byte() = Encoding.ASCII.GetBytes("probe53678354scan")

            soDiscover = New UdpClient
            Dim epFrom As New IPEndPoint(IPAddress.Any, 0)
            Dim iPort As Integer = 1235
            Dim sRemoteAddress As String = "255.255.255.255"

            Dim DI188List As New List(Of IDevice)
            Dim DataFromDevice As New List(Of String)

            udpListener = New UdpClient
            ' ReuseAddress is set on both sockets before they bind, which allows the listener to
            ' bind to the same address and port the sender already holds.
            udpListener.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)

            Dim bDataReceived As Boolean
            Dim iAvailable As Integer

            Dim sPad As String = ""
            ' Overwritten by each Receive call with the replying device's endpoint.
            Dim epThis As New IPEndPoint(IPAddress.Any, epFrom.Port)
            soDiscover.EnableBroadcast = True
            soDiscover.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)

            epFrom.Address = IPAddress.Any
            epFrom.Port = 16241

            ' Tries the fixed port 16241 first; if that bind throws, it retries with port 0 so the
            ' OS assigns any free port.
            Try
                soDiscover.Client.Bind(epFrom)
            Catch ex As Exception
                epFrom.Port = 0
                soDiscover.Client.Bind(epFrom)
            End Try

            soDiscover.Connect(sRemoteAddress, iPort) ' 255.255.255.255 can get to all devices on PC's subnet
            epFrom.Address = CType(soDiscover.Client.LocalEndPoint, IPEndPoint).Address
            epFrom = CType(soDiscover.Client.LocalEndPoint, IPEndPoint)
            udpListener.Client.Bind(epFrom)

            Dim iTimeout As Integer = 1000
            ' Replaces 1000, giving a listening window of about 100 ms.
            iTimeout = 100
            Dim sw As New System.Diagnostics.Stopwatch
            sw.Restart()

            ' The port is read from the listener's bound endpoint, which matches the sender's, and
            ' is appended to the probe text.
            epDevice = CType(udpListener.Client.LocalEndPoint, IPEndPoint)
            sEthernetCommand = "probe53678354scan," & epDevice.Port.ToString
            bEthernetCommand = Encoding.ASCII.GetBytes(sEthernetCommand)
            soDiscover.Send(bEthernetCommand, bEthernetCommand.Length)

            ' Same polling, minimum-size check, 9-field check and MAC deduplication as
            ' DiscoverEthernet4, with no logging of received packets.
            While sw.ElapsedMilliseconds < iTimeout
                iAvailable = udpListener.Available()
                If iAvailable > 20 Then
                    Dim bdata As Byte() = udpListener.Receive(epThis)
                    If bdata.Count() < 3 Then
                        Continue While
                    End If
                    sEthernetCommand = System.Text.Encoding.ASCII.GetString(bdata)
                    bDataReceived = False
                    Dim dataList As New List(Of String)
                    Dim loopAgain As Boolean = True
                    iAvailable = parseEthernetReply(sEthernetCommand, DataFromDevice)

                    If DataFromDevice.Count > 8 Then
                        Dim bMatchFound As Boolean = False
                        For Each dev As IDevice In DI188List
                            Try
                                If dev Is Nothing = True Then
                                Else
                                    ' Field 1 of the parsed reply is matched against each known
                                    ' device's MAC; a match reconfigures that device instead of
                                    ' adding a duplicate.
                                    If CType(dev.Connection, UDPConnection).MACAddress = DataFromDevice(1) Then
                                        bMatchFound = True
                                        ConfigureUDPDevice(dev, DataFromDevice.ToList())
                                        Exit For
                                    End If
                                End If
                            Catch ex As Exception
                                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                                SaveToLogFile(logFileName, logText)
                                sEthernetCommand = ex.Message
                            End Try
                        Next

                        If bMatchFound = False Then
                            Dim di As IDevice = ConfigureUDPDevice(DataFromDevice.ToList())
                            If di Is Nothing = True Then
                            Else
                                ' Records the shared listener endpoint on each newly created
                                ' device's connection before the device is added.
                                CType(di.Connection, UDPConnection)._LocalEndpoint = udpListener.Client.LocalEndPoint.ToString
                                DI188List.Add(di)
                            End If
                        Else
                        End If
                    Else
                    End If
                Else
                End If
            End While

            udpListener.Close()
            soDiscover.Close()

            Return DI188List
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim exMessage As String = ex.Message
            If udpListener IsNot Nothing Then udpListener.Close()
            If soDiscover IsNot Nothing Then soDiscover.Close()
            ' Returns Nothing after logging, as opposed to an empty list when the window closes
            ' with no replies.
            Return Nothing
        End Try

    End Function

    Public Function DiscoverEthernet2() As List(Of IDevice)
        Dim soDiscover As UdpClient = Nothing
        Try
            Dim epDevice As IPEndPoint = New IPEndPoint(IPAddress.Any, 1234)
            Dim sEthernetCommand As String = "probe53678354scan," & epDevice.Port.ToString
            Dim iLengthData As Integer = Len("probe53678354scan")
            ' This byte array, with no ",port" suffix, is the payload sent below.
            Dim bEthernetCommand As Byte() = Encoding.ASCII.GetBytes("probe53678354scan")

            soDiscover = New UdpClient
            Dim epFrom As New IPEndPoint(IPAddress.Any, 0)
            Dim iPort As Integer = 1235
            Dim sRemoteAddress As String = "255.255.255.255"

            Dim DI188List As New List(Of IDevice)

            soDiscover.EnableBroadcast = True
            soDiscover.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)

            epFrom.Address = IPAddress.Any
            epFrom.Port = 1234

            ' Connecting sets the broadcast destination; since no explicit Bind was done, the
            ' client gets an OS-assigned local port.
            soDiscover.Connect(sRemoteAddress, iPort) ' 255.255.255.255 can get to all devices on PC's subnet
            epFrom.Address = CType(soDiscover.Client.LocalEndPoint, IPEndPoint).Address

            Dim iTimeout As Integer = 1000
            soDiscover.Send(bEthernetCommand, bEthernetCommand.Length)
            iTimeout = 2000
            Dim sw As New System.Diagnostics.Stopwatch
            sw.Restart()

            ' Blocks the calling thread for roughly iTimeout, here 2000 ms.
            While sw.ElapsedMilliseconds < iTimeout
                Threading.Thread.Sleep(100)
            End While

            soDiscover.Close()
            Return DI188List
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim exMessage As String = ex.Message
            If soDiscover IsNot Nothing Then soDiscover.Close()
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Lists serial ports through WMI and opens each one as an ArduinoConnection. Each port that
    ''' connects is queried three times. "info 1" gives the model, "info 6" the serial number, and a
    ''' reply to "rrate" confirms the unit. The unit then becomes a DI188 with status IsNew and is
    ''' recorded in myDeviceIDList under its PNP device ID. A port that does not connect is still
    ''' reported, as NotConnected, if myDeviceIDList already knows it with family "Arduino".
    ''' </summary>
    Public Function DiscoverArduino() As List(Of IDevice)
        Dim newdev As List(Of IDevice) = New List(Of IDevice)
        Dim newdevice As IDevice

        Dim arduinoConnections() As IConnection
        Dim sHandshake As String

        Dim myArduinoConnection As ArduinoConnection
        Dim iNumInputBytes As Integer

        ' A VB upper bound of 512 gives 513-byte buffers; bData is replaced by each GetBytes
        ' result.
        Dim bData(512) As Byte
        Dim bRead(512) As Byte
        Dim myStopwatch As New Stopwatch
        Dim bTimeOut As Boolean = False
        Dim sPortName As String = ""
        Dim sDeviceID As String = ""

        Dim hpPair As KeyValuePair(Of String, Module1.DeviceIDListItem)
        Dim hpListItem As Module1.DeviceIDListItem
        Dim bFoundAHandshake As Boolean
        Dim sFamily As String = "Arduino"

        Try
            Try
                ' Queries root\cimv2 for Win32_SerialPort. A ManagementException is caught below
                ' and shown in a message box, and the devices collected up to then are still
                ' returned.
                Dim searcher As New ManagementObjectSearcher("root\cimv2", "SELECT * FROM Win32_SerialPort")

                For Each q As ManagementObject In searcher.Get

                    ' DeviceID is the port name passed to ArduinoConnection; PNPDeviceID is the
                    ' key used for myDeviceIDList.
                    sPortName = CStr(q("DeviceID"))
                    sDeviceID = CStr(q("PNPDeviceID"))
                    Dim sModelNumber As String = ""
                    Dim sMode As String = ""
                    Dim sSerialnumber As String = ""

                    Try
                        myArduinoConnection = New ArduinoConnection(sPortName)
                        ' Connection errors are swallowed here; IsConnected on the next step
                        ' decides whether the port is queried.
                        Try
                            myArduinoConnection.Connect()
                        Catch ex As Exception

                        End Try

                        bFoundAHandshake = myArduinoConnection.IsConnected

                        If bFoundAHandshake = True Then
                            '*****************
                            'now get the model number of the device
                            '*****************
                            'query the device for the INFO 1 response
                            sHandshake = "info 1" & vbCr
                            bData = Encoding.ASCII.GetBytes(sHandshake)
                            ' Len equals the byte count because ASCII encodes one byte per
                            ' character.
                            myArduinoConnection.Write(bData, 0, Len(sHandshake))

                            myStopwatch.Restart()
                            bTimeOut = False
                            sHandshake = ""
                            ' Reads in 5 ms steps until the stopwatch passes 30 ms or a full reply
                            ' is seen. After the timeout flag is set, the body still finishes one
                            ' more read before the loop exits. DoEvents keeps the UI responsive
                            ' while it waits.
                            While bTimeOut = False
                                If myStopwatch.ElapsedMilliseconds > 30 Then
                                    myStopwatch.Stop()
                                    bTimeOut = True
                                End If
                                Threading.Thread.Sleep(5)
                                Application.DoEvents()
                                iNumInputBytes = myArduinoConnection.Available

                                If iNumInputBytes > 0 Then
                                    iNumInputBytes = myArduinoConnection.Read(bRead, 0, iNumInputBytes)
                                    If iNumInputBytes > 0 Then
                                        ' GetString decodes the whole buffer, and Substring keeps
                                        ' only the bytes just read, so data left from earlier
                                        ' reads is ignored.
                                        sHandshake = sHandshake & System.Text.Encoding.ASCII.GetString(bRead).Substring(0, iNumInputBytes)
                                        iNumInputBytes = sHandshake.IndexOf("info 1")
                                        ' Requires the "info 1" echo and more than 10 characters
                                        ' counted from where it starts. Example: "info
                                        ' 1\r1234\r\n" has 13 characters. Substring(6) trimmed is
                                        ' "1234", which is not longer than 4, so the model becomes
                                        ' "DI-1234". A longer answer keeps only its first four
                                        ' characters.
                                        If iNumInputBytes >= 0 And sHandshake.Length > iNumInputBytes + 10 Then
                                            sHandshake = sHandshake.Substring(iNumInputBytes + 6).Trim
                                            If sHandshake.Length > 4 Then
                                                sModelNumber = "DI-" & sHandshake.Substring(0, 4)
                                            Else
                                                sModelNumber = "DI-" & sHandshake
                                            End If
                                            bTimeOut = True
                                        End If
                                    End If
                                End If
                            End While

                            myStopwatch.Stop()
                            ' A model shorter than 6 characters, meaning "DI-" plus fewer than 3,
                            ' rejects the port: it is disconnected and logged, and the scan moves
                            ' to the next port.
                            If sModelNumber.Length < 6 Then
                                myArduinoConnection.Disconnect()
                                logText = "Failed to get model number from " & myArduinoConnection._SerialPort.PortName
                                SaveToLogFile(logFileName, logText)
                                Continue For
                            End If

                            '*****************
                            'get the serial number of the device
                            '*****************
                            sHandshake = "info 6" & vbCr
                            bData = Encoding.ASCII.GetBytes(sHandshake)
                            myArduinoConnection.Write(bData, 0, Len(sHandshake))

                            myStopwatch.Restart()
                            bTimeOut = False
                            sHandshake = ""
                            While bTimeOut = False
                                If myStopwatch.ElapsedMilliseconds > 30 Then
                                    myStopwatch.Stop()
                                    bTimeOut = True
                                End If
                                Threading.Thread.Sleep(5)
                                Application.DoEvents()
                                iNumInputBytes = myArduinoConnection.Available

                                If iNumInputBytes > 0 Then
                                    iNumInputBytes = myArduinoConnection.Read(bRead, 0, iNumInputBytes)
                                    If iNumInputBytes > 0 Then
                                        sHandshake = sHandshake & System.Text.Encoding.ASCII.GetString(bRead).Substring(0, iNumInputBytes)
                                        iNumInputBytes = sHandshake.IndexOf("info 6")
                                        ' Requires more than 14 characters counted from the "info
                                        ' 6" echo. Nulls are turned into carriage returns first so
                                        ' that Trim, which ignores nulls, strips them from the
                                        ' ends along with other whitespace.
                                        If iNumInputBytes >= 0 And sHandshake.Length > iNumInputBytes + 14 Then
                                            sHandshake = sHandshake.Replace(vbNullChar, vbCr)
                                            sHandshake = sHandshake.Substring(iNumInputBytes + 6).Trim
                                            sSerialnumber = sHandshake
                                            bTimeOut = True
                                        End If
                                    End If
                                End If
                            End While

                            ' A serial number shorter than 8 characters rejects the port in the
                            ' same way as a short model number.
                            If sSerialnumber.Length < 8 Then
                                myArduinoConnection.Disconnect()
                                logText = "Failed to get serial number from " & myArduinoConnection._SerialPort.PortName
                                SaveToLogFile(logFileName, logText)
                                Continue For
                            End If

                            '*****************
                            'check decimation rate
                            '*****************
                            sHandshake = "rrate" & vbCr
                            bData = Encoding.ASCII.GetBytes(sHandshake)
                            myArduinoConnection.Write(bData, 0, Len(sHandshake))

                            myStopwatch.Restart()
                            bTimeOut = False
                            sHandshake = ""
                            While bTimeOut = False
                                If myStopwatch.ElapsedMilliseconds > 30 Then
                                    myStopwatch.Stop()
                                    bTimeOut = True
                                End If
                                Threading.Thread.Sleep(5)
                                Application.DoEvents()
                                iNumInputBytes = myArduinoConnection.Available

                                If iNumInputBytes > 0 Then
                                    iNumInputBytes = myArduinoConnection.Read(bRead, 0, iNumInputBytes)
                                    If iNumInputBytes > 0 Then
                                        sHandshake = sHandshake & System.Text.Encoding.ASCII.GetString(bRead).Substring(0, iNumInputBytes)
                                        iNumInputBytes = sHandshake.IndexOf("rrate")
                                        ' Any text after the "rrate" echo counts as an answer.
                                        ' Only then is the device created and recorded, so a port
                                        ' that passes the first two queries but stays silent here
                                        ' adds nothing.
                                        If iNumInputBytes >= 0 And sHandshake.Length > iNumInputBytes + 5 Then
                                            sMode = sHandshake
                                            newdevice = New Devices.DI188(sPortName, sSerialnumber)
                                            newdevice.Status = CInt(DeviceStates.IsNew)
                                            ' A known PNP ID has its entry's fields rewritten
                                            ' through hpListItem; an unknown one gets a new entry.
                                            ' Either way NewFlag is set to False.
                                            If myDeviceIDList Is Nothing = False Then
                                                If myDeviceIDList.ContainsKey(sDeviceID) Then
                                                    hpListItem = myDeviceIDList(sDeviceID)
                                                    hpListItem.DeviceID = sDeviceID
                                                    hpListItem.ModelNumber = sModelNumber
                                                    hpListItem.SerialNumber = sSerialnumber
                                                    hpListItem.Family = sFamily
                                                    hpListItem.Port = sPortName
                                                    hpListItem.NewFlag = False
                                                Else
                                                    hpListItem = New Module1.DeviceIDListItem
                                                    hpListItem.DeviceID = sDeviceID
                                                    hpListItem.ModelNumber = sModelNumber
                                                    hpListItem.SerialNumber = sSerialnumber
                                                    hpListItem.Family = sFamily
                                                    hpListItem.Port = sPortName
                                                    hpListItem.NewFlag = False
                                                    ' A failed Add is swallowed so the device is still
                                                    ' appended to newdev below.
                                                    Try
                                                        myDeviceIDList.Add(sDeviceID, hpListItem)
                                                    Catch ex As Exception

                                                    End Try
                                                End If
                                            Else
                                                hpListItem = New Module1.DeviceIDListItem
                                                hpListItem.DeviceID = sDeviceID
                                                hpListItem.ModelNumber = sModelNumber
                                                hpListItem.SerialNumber = sSerialnumber
                                                hpListItem.Family = sFamily
                                                hpListItem.Port = sPortName
                                                hpListItem.NewFlag = False
                                                Try
                                                    myDeviceIDList.Add(sDeviceID, hpListItem)
                                                Catch ex As Exception

                                                End Try
                                            End If
                                            newdev.Add(newdevice)
                                            bTimeOut = True
                                        End If
                                    End If
                                End If
                            End While

                            ' The port is closed after probing; the DI188 is built from the port
                            ' name and serial number only.
                            myArduinoConnection.Disconnect()
                        Else
                            ' When no connection was made, a port already recorded with family
                            ' "Arduino" is still reported. It is added with its cached serial
                            ' number and status NotConnected.
                            If myDeviceIDList.ContainsKey(sDeviceID) Then
                                hpListItem = myDeviceIDList(sDeviceID)
                                If hpListItem.Family = "Arduino" Then
                                    'did not see handshake but have seen this one before
                                    Try
                                        myDeviceIDList.Add(sDeviceID, hpListItem)
                                    Catch
                                    End Try
                                    Try
                                        newdevice = New Devices.DI188(sPortName, hpListItem.SerialNumber)
                                        newdevice.Status = CInt(DeviceStates.NotConnected)
                                        newdev.Add(newdevice)
                                        bTimeOut = True
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        ' An error on one port is logged and that port is disconnected; the scan
                        ' then continues with the next port.
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        myArduinoConnection.Disconnect()
                        Continue For
                    End Try
                Next
            Catch exq As System.Management.ManagementException
                MessageBox.Show("An error occurred while querying for WMI data: " & exq.Message)
            End Try

            Return newdev
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            ' Nothing is returned only for errors outside the WMI query handler; WMI errors still
            ' return the partial list.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Starts six threads that each run UpdateXPORT with the same endpoint, 10 ms apart. It waits
    ''' 100 ms more, aborts any still running, then appends newdevice to xportList under a lock and
    ''' returns it.
    ''' </summary>
    Public Function UpdateXPORTTest(ByVal epXPORT As IPEndPoint) As IDevice
        Dim newdevice As IDevice

        Dim myStopwatch As New Stopwatch

        Try
            Dim objectQueue As New ConcurrentQueue(Of Thread)
            Dim index As Integer

            ' 0 To 5 is inclusive, so six threads are started. The endpoint is passed as Object
            ' because Start with an argument calls the method through a ParameterizedThreadStart.
            For index = 0 To 5
                Dim ep As Object = epXPORT
                Dim t As Thread = New Thread(AddressOf UpdateXPORT)

                t.Start(ep)
                Threading.Thread.Sleep(10)

                objectQueue.Enqueue(t)
            Next

            ' Counting the staggered starts, the first thread gets about 160 ms and the last about
            ' 100 ms before the abort.
            Threading.Thread.Sleep(100)

            For Each t As Thread In objectQueue
                ' Abort raises ThreadAbortException inside any thread still running; threads that
                ' have already finished are unaffected.
                t.Abort()
            Next
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try

        Try
            ' The SyncLock on xportList serializes this Add with any other code that locks the
            ' same list.
            SyncLock xportList
                xportList.Add(newdevice)
            End SyncLock
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
        Return newdevice
    End Function

End Class
End Namespace
