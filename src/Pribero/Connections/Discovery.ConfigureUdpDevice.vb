' Turns discovery replies into configured device objects and finds serial-server units on the
' local network. Both ConfigureUDPDevice overloads read a positional list of strings (address at
' 0, MAC at 1, firmware at 2, model code at 3, serial at 8, key at 9, an optional field at 12) and
' choose a device class from the model code. One overload updates a device that already exists;
' the other builds a new device. DiscoverLocalXPORT sends a UDP broadcast and starts ListenUDP on
' a background thread. It then waits and questions each entry of the shared deviceBroadcasts
' collection over TCP. Failures are written with SaveToLogFile to logFileName instead of being
' thrown to the caller.
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Net
Imports System.Management
Imports System.ServiceProcess
Imports System.Threading


Namespace Pribero.Connections
    Partial Public NotInheritable Class Discovery

        ''' <summary>
        ''' Updates an existing device from a reply list and returns that same object. A list with
        ''' fewer than 11 entries leaves the device unchanged. The model code at index 3 picks the
        ''' concrete class used for every cast in its branch, so myDevice must really be that class;
        ''' a mismatch throws InvalidCastException, which the Catch below logs.
        ''' </summary>
        Public Shared Function ConfigureUDPDevice(ByVal myDevice As Devices.IDevice, ByVal myProperties As List(Of String)) As Devices.IDevice

            Try
                ' Every branch reads indexes up to 9 and the common code reads 0 to 2, so 11
                ' entries is the minimum this method accepts.
                If myProperties.Count >= 11 Then
                    Dim localConnection As UDPConnection

                    Select Case myProperties(3)
                        Case "4008"
                            localConnection = New UDPConnection(GetType(Devices.DI4008))
                            If myProperties.Count > 12 Then
                                ' When index 12 is present, its value is doubled, so "1" gives
                                ' status 2 and "0" gives 0. Without it, index 4 is copied
                                ' unchanged.
                                CType(myDevice, Devices.DI4008)._status = Val(myProperties(12)) * 2
                            Else
                                CType(myDevice, Devices.DI4008)._status = Val(myProperties(4))
                            End If
                            ' Val keeps only the leading numeric part of the text, and text that
                            ' does not begin with a number becomes 0.
                            CType(myDevice, Devices.DI4008)._serialNumber(0) = Val(myProperties(8))
                            ' The key is written to the connection the device already holds, not
                            ' to localConnection.
                            CType(myDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))
                        Case "4108"
                            localConnection = New UDPConnection(GetType(Devices.DI4108))
                            If myProperties.Count > 12 Then
                                CType(myDevice, Devices.DI4108)._status = Val(myProperties(12)) * 2
                            Else
                                CType(myDevice, Devices.DI4108)._status = Val(myProperties(4))
                            End If
                            CType(myDevice, Devices.DI4108)._serialNumber(0) = Val(myProperties(8))
                            CType(myDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))
                        Case "1210"
                            localConnection = New UDPConnection(GetType(Devices.DI1210))
                            If myProperties.Count > 12 Then
                                CType(myDevice, Devices.DI1210)._status = Val(myProperties(12)) * 2
                            Else
                                CType(myDevice, Devices.DI1210)._status = Val(myProperties(4))
                            End If
                            CType(myDevice, Devices.DI1210)._serialNumber(0) = Val(myProperties(8))
                            CType(myDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))
                        Case "4785"
                            localConnection = New UDPConnection(GetType(Devices.DI4785))
                            If myProperties.Count > 12 Then
                                CType(myDevice, Devices.DI4785)._status = Val(myProperties(12)) * 2
                            Else
                                CType(myDevice, Devices.DI4785)._status = Val(myProperties(4))
                            End If
                            CType(myDevice, Devices.DI4785)._serialNumber(0) = Val(myProperties(8))
                            CType(myDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))

                        ' This overload matches the text "4718BX" for DI4718bx, while the building
                        ' overload matches "4719" for the same class.
                        Case "4718BX"
                            localConnection = New UDPConnection(GetType(Devices.DI4718bx))
                            If myProperties.Count > 12 Then
                                CType(myDevice, Devices.DI4718bx)._status = Val(myProperties(12)) * 2
                            Else
                                CType(myDevice, Devices.DI4718bx)._status = Val(myProperties(4))
                            End If
                            CType(myDevice, Devices.DI4718bx)._serialNumber(0) = Val(myProperties(8))
                            CType(myDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))

                        Case "5108"
                            localConnection = New UDPConnection(GetType(Devices.DI5108))
                            If myProperties.Count > 12 Then
                                CType(myDevice, Devices.DI5108)._status = Val(myProperties(12)) * 2
                            Else
                                CType(myDevice, Devices.DI5108)._status = Val(myProperties(4))
                            End If
                            CType(myDevice, Devices.DI5108)._serialNumber(0) = Val(myProperties(8))
                            CType(myDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))
                        Case "4730"
                            localConnection = New UDPConnection(GetType(Devices.DI4730))
                            If myProperties.Count > 12 Then
                                CType(myDevice, Devices.DI4730)._status = Val(myProperties(12)) * 2
                            Else
                                CType(myDevice, Devices.DI4730)._status = Val(myProperties(4))
                            End If
                            CType(myDevice, Devices.DI4730)._serialNumber(0) = Val(myProperties(8))
                            CType(myDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))
                        Case "4208"
                            localConnection = New UDPConnection(GetType(Devices.DI4208))
                            If myProperties.Count > 12 Then
                                CType(myDevice, Devices.DI4208)._status = Val(myProperties(12)) * 2
                            Else
                                CType(myDevice, Devices.DI4208)._status = Val(myProperties(4))
                            End If
                            CType(myDevice, Devices.DI4208)._serialNumber(0) = Val(myProperties(8))
                            CType(myDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))
                        Case "4718"
                            localConnection = New UDPConnection(GetType(Devices.DI4718))
                            If myProperties.Count > 12 Then
                                CType(myDevice, Devices.DI4718)._status = Val(myProperties(12)) * 2
                            Else
                                CType(myDevice, Devices.DI4718)._status = Val(myProperties(4))
                            End If
                            CType(myDevice, Devices.DI4718)._serialNumber(0) = Val(myProperties(8))
                            CType(myDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))

                    End Select

                    ' The address is appended to the connection's IPAddress list rather than
                    ' replacing it, while the MAC is assigned directly and the firmware revision
                    ' goes on the device.
                    localConnection.IPAddress.Add(myProperties(0))
                    localConnection.MACAddress = myProperties(1)
                    myDevice.FirmwareRev = myProperties(2)

                    ' Only devices that also implement Storage.IStorage get VeiwerAvailable, and
                    ' both branches set it to True.
                    If TypeOf (myDevice) Is Storage.IStorage Then
                        If myProperties.Count > 12 AndAlso Val(myProperties(12) = 1) And Val(myProperties(9) <> 0) Then
                            CType(myDevice, Storage.IStorage).VeiwerAvailable = True
                        Else
                            CType(myDevice, Storage.IStorage).VeiwerAvailable = True
                        End If
                    End If
                End If

                Return myDevice
            Catch ex As Exception
                ' The message and stack trace go to the log file. The function then ends with no
                ' Return, so in VB the caller receives Nothing.
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim msg As String = ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Builds a new connection and device from a reply list. It returns Nothing when the list
        ''' has fewer than 11 entries, when the model code has no Case, or after an exception has
        ''' been logged.
        ''' </summary>
        Public Shared Function ConfigureUDPDevice(ByVal myProperties As List(Of String)) As Devices.IDevice

            Try
                Dim myStatus As Integer = 0
                ' The status is worked out once before the model switch and shared by every
                ' branch. For example, 13 entries with index 12 = "1" give 2. With index 12 = "0"
                ' and key "57", the result is 1. With 11 entries and key "0", the result is 0.
                If myProperties.Count >= 11 Then
                    If myProperties.Count > 12 Then
                        If Val(myProperties(12)) = 1 Then   '0=UDP Built, 1=UDP User, 2=UDP Combined
                            myStatus = 2
                        Else
                            If Val(myProperties(9)) = 0 Then
                                myStatus = 0
                            Else
                                myStatus = 1
                            End If
                        End If
                    Else
                        If Val(myProperties(9)) = 0 Then
                            myStatus = 0
                        Else
                            myStatus = 1
                        End If
                    End If

                    Dim localConnection As UDPConnection
                    Dim localDevice As Devices.IDevice

                    Select Case myProperties(3)
                        Case "4008"
                            ' The connection is created first because the device constructor takes
                            ' it. The key is then set through localDevice.Connection.
                            localConnection = New UDPConnection(GetType(Devices.DI4008))
                            localDevice = New Devices.DI4008(localConnection)
                            CType(localDevice, Devices.DI4008)._status = myStatus
                            ' The serial text at index 8 is assigned without Val, unlike the key
                            ' on the next line.
                            CType(localDevice, Devices.DI4008)._serialNumber(0) = myProperties(8)
                            CType(localDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))
                        ' The code "2109" is recognized only by this overload.
                        Case "2109"
                            localConnection = New UDPConnection(GetType(Devices.DI2109))
                            localDevice = New Devices.DI2109(localConnection)
                            CType(localDevice, Devices.DI2109)._status = myStatus
                            CType(localDevice, Devices.DI2109)._serialNumber(0) = myProperties(8)
                            CType(localDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))
                        Case "4108"
                            localConnection = New UDPConnection(GetType(Devices.DI4108))
                            localDevice = New Devices.DI4108(localConnection)
                            CType(localDevice, Devices.DI4108)._status = myStatus
                            CType(localDevice, Devices.DI4108)._serialNumber(0) = myProperties(8)
                            CType(localDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))
                        Case "1210"
                            localConnection = New UDPConnection(GetType(Devices.DI1210))
                            localDevice = New Devices.DI1210(localConnection)
                            CType(localDevice, Devices.DI1210)._status = myStatus
                            CType(localDevice, Devices.DI1210)._serialNumber(0) = myProperties(8)
                            CType(localDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))
                        Case "4785"
                            localConnection = New UDPConnection(GetType(Devices.DI4785))
                            localDevice = New Devices.DI4785(localConnection)
                            CType(localDevice, Devices.DI4785)._status = myStatus
                            CType(localDevice, Devices.DI4785)._serialNumber(0) = myProperties(8)
                            CType(localDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))

                        ' Reply code "4719" produces a DI4718bx device.
                        Case "4719"
                            localConnection = New UDPConnection(GetType(Devices.DI4718bx))
                            localDevice = New Devices.DI4718bx(localConnection)
                            CType(localDevice, Devices.DI4718bx)._status = myStatus
                            CType(localDevice, Devices.DI4718bx)._serialNumber(0) = myProperties(8)
                            CType(localDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))

                        Case "5108"
                            localConnection = New UDPConnection(GetType(Devices.DI5108))
                            localDevice = New Devices.DI5108(localConnection)
                            CType(localDevice, Devices.DI5108)._status = myStatus
                            CType(localDevice, Devices.DI5108)._serialNumber(0) = myProperties(8)
                            CType(localDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))

                        Case "4208"
                            localConnection = New UDPConnection(GetType(Devices.DI4208))
                            localDevice = New Devices.DI4208(localConnection)
                            CType(localDevice, Devices.DI4208)._status = myStatus
                            CType(localDevice, Devices.DI4208)._serialNumber(0) = myProperties(8)
                            CType(localDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))
                        Case "4718"
                            localConnection = New UDPConnection(GetType(Devices.DI4718))
                            localDevice = New Devices.DI4718(localConnection)
                            CType(localDevice, Devices.DI4718)._status = myStatus
                            CType(localDevice, Devices.DI4718)._serialNumber(0) = myProperties(8)
                            CType(localDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))

                        Case "4730"
                            localConnection = New UDPConnection(GetType(Devices.DI4730))
                            localDevice = New Devices.DI4730(localConnection)
                            CType(localDevice, Devices.DI4730)._status = myStatus
                            CType(localDevice, Devices.DI4730)._serialNumber(0) = myProperties(8)
                            CType(localDevice.Connection, UDPConnection).UDPKey = Val(myProperties(9))

                        ' An unrecognized model code produces no device, so the caller gets
                        ' Nothing and no address fields are filled.
                        Case Else
                            localDevice = Nothing
                    End Select
                    If localDevice Is Nothing Then
                        Return localDevice
                    Else
                        ' The address, MAC and firmware are filled only once a model has matched,
                        ' so a Nothing result never reaches these member accesses.
                        localConnection.IPAddress.Add(myProperties(0))
                        localConnection.MACAddress = myProperties(1)
                        localDevice.FirmwareRev = myProperties(2)
                        Return localDevice
                    End If
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim msg As String = ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Runs the Ethernet searches enabled by the shared flags. The XPort search runs only when
        ''' bDiscoverXPort is True.
        ''' </summary>
        Public Shared Function DiscoverEthernet1() As List(Of Devices.IDevice)
            Try
                Dim foundDevices As New List(Of Devices.IDevice)

                If bDiscoverTivaEthernet Then
                End If
                If bDiscoverXPort Then
                    DiscoverLocalXPORT()
                End If

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Finds units by UDP broadcast and then identifies each responder over TCP port 10001 with
        ''' three requests in order: "A0" for the vendor text, "A1" for the model, and "NZ" for the
        ''' serial. Only responders whose "A0" reply reads "pribero" become DI710 devices in the
        ''' returned list. A failure on one responder is logged and skipped, and a failure outside
        ''' the loop returns Nothing.
        ''' </summary>
        Public Shared Function DiscoverLocalXPORT() As List(Of Devices.IDevice)
            ' These four bytes are the whole payload of the broadcast query.
            Dim bytes() As Byte = {0, 0, 0, 246}
            Try

                Dim discoveredDevices As New List(Of Devices.IDevice)
                Dim data() As Byte = bytes
                Dim client As TcpClient = New TcpClient()
                Dim udp As UdpClient = New UdpClient()
                Dim groupEP As New IPEndPoint(IPAddress.Any, 0)
                Dim port As Integer = 30718
                Dim broadcast As String = "255.255.255.255"
                Dim XPORTs As New List(Of TCPConnection)
                Dim sw As Stopwatch = New Stopwatch()

                udp.EnableBroadcast = True
                ' ReuseAddress has to be set before Bind to take effect. Binding to port 0 lets
                ' the system choose a free local port.
                udp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                groupEP.Address = IPAddress.Any
                groupEP.Port = 0
                udp.Client.Bind(groupEP)

                udp.Connect(broadcast, port)
                groupEP.Address = CType(udp.Client.LocalEndPoint, IPEndPoint).Address 'bind the udp client to the local IP
                Dim delay As Integer = 100

                groupEP.Port = CType(udp.Client.LocalEndPoint, IPEndPoint).Port 'set our listen port to the udp assigned port...

                'start the listening thread...
                groupEP.Address = IPAddress.Any
                ' The listener is handed the socket's actual local endpoint, both address and
                ' port, which is the same port the query is sent from.
                groupEP = CType(udp.Client.LocalEndPoint, IPEndPoint)
                Dim t As System.Threading.Thread
                t = New Threading.Thread(AddressOf ListenUDP)
                ' As a background thread, the listener does not keep the process alive after the
                ' foreground threads finish.
                t.IsBackground = True
                t.Start(groupEP)
                ' The 100 ms pause gives ListenUDP time to start before the query goes out.
                Thread.Sleep(100)
                'send the broadcast packet
                udp.Send(data, data.Length)
                delay = 100
                ' The loop waits about 100 ms in 10 ms steps before deviceBroadcasts is read.
                sw.Restart()
                While sw.ElapsedMilliseconds < delay
                    Thread.Sleep(10)
                End While
                For Each b As TCPConnection In deviceBroadcasts
                    Try
                        ' Each entry is switched to TCP port 10001 before it connects, and that
                        ' port is later copied onto the device's connection.
                        b.Port = 10001
                        b.Connect()

                        'send request to identify DI710
                        Dim message As String = Chr(0) + "A0"
                        ' With ASCII, each character is one byte, so message.Length equals the
                        ' number of bytes written.
                        b.Write(System.Text.Encoding.ASCII.GetBytes(message), 0, message.Length)
                        sw.Restart()
                        ' This polls every 10 ms until at least 7 bytes are waiting or 50 ms have
                        ' passed. A slow device only produces a shorter buffer here; the loop
                        ' itself raises no error.
                        While b.Available < 7 And sw.ElapsedMilliseconds < 50
                            Thread.Sleep(10)
                        End While
                        sw.Stop()
                        sw.Restart()
                        Dim avail As Integer = b.Available
                        ' A VB array bound is its upper index, so an Available of 9 gives a
                        ' 10-byte array, and the read asks for the count available at that moment.
                        Dim buffer(b.Available) As Byte
                        Dim red As Integer = b.Read(buffer, 0, b.Available)
                        ' GetBytesAfterSignature is called with the "A0" signature, start 0 and
                        ' length 7. Its result is what gets compared with "pribero" below.
                        Dim reply As Byte() = Discovery.GetBytesAfterSignature(buffer, System.Text.Encoding.ASCII.GetBytes("A0"), 0, 7)
                        Dim model As String = System.Text.Encoding.ASCII.GetString(reply)
                        ' LCase makes the match ignore the reply's casing. Entries that do not
                        ' match are skipped and disconnected in the Finally below.
                        If LCase(model) = "pribero" Then
                            ''''now check for DI710 or DI718
                            message = Chr(0) + "A1"
                            ' The "A1" request waits for 6 bytes and keeps 4 characters as the
                            ' model text.
                            b.Write(System.Text.Encoding.ASCII.GetBytes(message), 0, message.Length)
                            sw.Restart()
                            While b.Available < 6 And sw.ElapsedMilliseconds < 50
                                Thread.Sleep(10)
                            End While
                            avail = b.Available
                            ReDim buffer(b.Available)
                            red = b.Read(buffer, 0, b.Available)
                            reply = Discovery.GetBytesAfterSignature(buffer, System.Text.Encoding.ASCII.GetBytes("A1"), 0, 4)
                            model = System.Text.Encoding.ASCII.GetString(reply)
                            Dim deviceType As System.Type = Nothing
                            Select Case model
                                ' Both "0710" and "0718" select the DI710 type, and any other text
                                ' leaves deviceType as Nothing.
                                Case "0710"
                                    deviceType = GetType(Devices.DI710)
                                Case "0718"
                                    deviceType = GetType(Devices.DI710)
                                Case Else
                                    deviceType = Nothing
                            End Select

                            ' The device gets its own new TCPConnection that copies the probe's IP
                            ' address, MAC and port. The DI710 is built whatever the model reply
                            ' was.
                            Dim myxport As New TCPConnection(deviceType)
                            myxport.IPAddress = b.IPAddress
                            myxport.MACAddress = b.MACAddress
                            myxport.Port = b.Port
                            Dim mydev As New Devices.DI710(myxport)

                            ' Status 0 is set on each device this search finds.
                            mydev.Status = 0
                            ' The "NZ" request answers with the serial number. The code waits
                            ' up to 50 ms for its echo and 8 digits before reading.
                            message = Chr(0) + "NZ"
                            b.Write(System.Text.Encoding.ASCII.GetBytes(message), 0, message.Length)
                            sw.Restart()
                            While b.Available < 10 And sw.ElapsedMilliseconds < 50
                                Thread.Sleep(10)
                            End While
                            avail = b.Available
                            ReDim buffer(b.Available)
                            red = b.Read(buffer, 0, b.Available)
                            reply = Discovery.GetBytesAfterSignature(buffer, System.Text.Encoding.ASCII.GetBytes("NZ"), 0, 8)
                            Dim serialNo As String = System.Text.Encoding.ASCII.GetString(reply)

                            ' The serial text goes into the first SerialNumber slot.
                            mydev.SerialNumber(0) = serialNo
                            ' Matching entries are disconnected here and again by the Finally
                            ' block, which runs for every entry.
                            b.Disconnect()
                            discoveredDevices.Add(mydev)
                        End If
                    Catch ex As Exception
                        ' A failure on one responder is logged, and the loop moves on to the next
                        ' entry, so the other devices are still returned.
                        logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                    Finally
                        b.Disconnect()
                    End Try
                Next

                Return discoveredDevices
            Catch ex As Exception
                ' Failures outside the per-responder loop, such as socket setup or the broadcast
                ' send, return Nothing instead of a partial list.
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim msg As String = ex.Message
                Return Nothing
            End Try
        End Function

    End Class
End Namespace
