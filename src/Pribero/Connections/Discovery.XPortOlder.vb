' Finds devices on the local network by sending one UDP broadcast probe and collecting the
' distinct endpoints that answer within a short window. DiscoverXPORT2 then opens a TCP connection
' to each responder, checks an identification reply, reads a type code and a serial number, and
' builds a DI710 for each match. DiscoverXPORT1 runs the same broadcast and only logs who
' answered. Listener and Listener2 instead bind a UdpClient to a given endpoint and turn each long
' enough incoming datagram into a device through ConfigureUDPDevice. Every routine reports through
' the shared Module1 fields: it sets logText, then calls SaveToLogFile. Progress lines are written
' only while logFileDiscoverCount is zero, but caught errors are always written.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports WindowsApplication1.Pribero.Devices

Namespace Pribero.Connections
Partial Public NotInheritable Class Discovery
    ''' <summary>
    ''' Broadcasts one UDP probe, collects distinct replies for 200 ms, then queries each replying
    ''' adapter over TCP port 10001 with the "A0", "A1" and "NZ" requests. The result has one DI710
    ''' for each adapter whose "A0" reply reads "pribero" in any letter case. A failure with one
    ''' adapter is logged and that adapter is skipped. A failure outside that loop returns Nothing,
    ''' not an empty list.
    ''' </summary>
    Public Function DiscoverXPORT2() As List(Of IDevice)
        ' Search for XPORT devices
        Dim ListenEP As New IPEndPoint(IPAddress.Any, 16242)
        Dim Sig2Send As String = Chr(0) & Chr(0) & Chr(0) & Chr(0) & "," & ListenEP.Port.ToString
        Dim Len2Send As Integer = Len(Chr(0) & Chr(0) & Chr(0) & Chr(0))
        Dim Bytes2Send() As Byte = Encoding.ASCII.GetBytes(Chr(0) & Chr(0) & Chr(0) & Chr(0))
        Bytes2Send(3) = 246
        Dim SendSock As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

        Dim MySendEP As New IPEndPoint(IPAddress.Any, 0)
        Dim SendtoIPstr As String = "255.255.255.255"
        Dim SendtoEP As New IPEndPoint(IPAddress.Parse(SendtoIPstr), &H77FE)
        Dim SendtoPort As Integer = &H77FE
        Dim MyBroadcastDevices As New List(Of IDevice)
        Dim RcvBuffer() As Byte
        Dim Cnt As Integer
        Dim Dev As IDevice
        Dim Available As Integer
        Dim XPORTAddr As String = ""
        Dim DevIPAddrFound As New List(Of EndPoint)
        Dim XportIPs As New List(Of String)
        Dim TimeOut As Integer
        Dim BroadCastPort As New IPEndPoint(IPAddress.Any, 16242)
        SendSock.EnableBroadcast = True

        'First broadcast prob to all XPORT devices

        Dim IPXEP As EndPoint

        ' Any exception outside the per-adapter loop ends up in the outer handler, which closes
        ' the socket and returns Nothing.
        Try
            Try
                ' The probe is rebuilt here, so the earlier Sig2Send and Bytes2Send values are
                ' replaced. ASCII encodes each Chr(0) as one zero byte, so the datagram is exactly
                ' four bytes, with the last one then set to 246.
                Sig2Send = Chr(0) & Chr(0) & Chr(0) & Chr(0)
                Bytes2Send = Encoding.ASCII.GetBytes(Sig2Send)
                Bytes2Send(3) = 246
                ' SendTo on an unbound socket binds it to an ephemeral local port, so replies come
                ' back to this same socket and are read below without a separate listener.
                SendSock.SendTo(Bytes2Send, SendtoEP)
                If Module1.logFileDiscoverCount = 0 Then
                    Module1.logText = "Send discovery string to: " & SendtoEP.Address.ToString & ":" & SendtoEP.Port.ToString
                    Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)

                End If

            Catch ex As Exception
                ' A failed send is only logged. Execution still falls through to the listening
                ' loop below.
                Module1.logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)
            End Try
            TimeOut = 1000
            Dim BCListenerEP As New IPEndPoint(IPAddress.Any, MySendEP.Port)

            ' This is the actual listening window: replies are gathered for 200 ms after the
            ' probe.
            TimeOut = 200

            Dim mysw As New Stopwatch

            mysw.Restart()
            ' The loop polls Available without sleeping, so it keeps a CPU core busy for the whole
            ' window.
            Do Until mysw.ElapsedMilliseconds >= TimeOut
                Cnt = SendSock.Available
                ' A reply is read only once at least 30 bytes are queued. Smaller amounts stay in
                ' the socket buffer and are polled again until the window closes.
                If Cnt < 30 Then Continue Do

                ' ReDim with upper bound Cnt allocates Cnt + 1 bytes, so the buffer can hold
                ' everything that is queued.
                ReDim RcvBuffer(Cnt)
                ' ReceiveFrom takes the endpoint ByRef and replaces SendtoEP with the sender's
                ' address and port. After the first reply, SendtoEP no longer holds the broadcast
                ' address.
                Cnt = SendSock.ReceiveFrom(RcvBuffer, SendtoEP)

                If Not DevIPAddrFound.Contains(SendtoEP) Then
                    DevIPAddrFound.Add(CType(SendtoEP, IPEndPoint))
                Else
                    Continue Do
                End If

            Loop


            If Module1.logFileDiscoverCount = 0 Then
                Module1.logText = "Found " & DevIPAddrFound.Count & " xport devices."
                Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)

            End If

            ' Check the IPAddress of xport device, if in use use a TCPConnection object
            For Each SockAddr As IPEndPoint In DevIPAddrFound
                ' Set to Nothing before the Try so the handler below can tell whether a connection
                ' object exists.
                Dim XportConn As TCPConnection = Nothing
                Try
                    XportConn = New TCPConnection(GetType(Pribero.Devices.DI710)) 'TCPConnection to this IP.
                    XportConn.IPAddress = SockAddr.Address.ToString
                    XportConn.MACAddress = XPORTAddr
                    XportConn.Port = 10001
                    ' A responder that refuses the TCP connection is skipped silently, without a
                    ' log line.
                    XportConn.Connect()
                    If XportConn.IsConnected = False Then
                        XportConn = Nothing
                        Continue For
                    End If
                    ' Each request is a zero byte followed by two ASCII letters, three bytes in
                    ' all. Because ASCII uses one byte per character, Sig2Send.Length equals the
                    ' byte count passed to Write.
                    Sig2Send = Chr(0) & "A0"
                    XportConn.Write(Encoding.ASCII.GetBytes(Sig2Send), 0, Sig2Send.Length)
                    mysw.Restart()
                    ' Polls every 10 ms for about 50 ms until at least 7 reply bytes are
                    ' available. A slower adapter is treated as not answering.
                    Do Until XportConn.Available >= 7 Or mysw.ElapsedMilliseconds >= 50
                        Thread.Sleep(10)
                    Loop
                    mysw.Stop()
                    Available = XportConn.Available
                    If Available < 7 Then    'A0xx signature not found , Search the next xport
                        XportConn.Disconnect()
                        Continue For
                    End If

                    mysw.Restart()

                    ' The buffer gets one spare byte beyond what is available, but Read asks only
                    ' for the available count, so that last byte stays zero.
                    ReDim RcvBuffer(XportConn.Available)
                    Cnt = XportConn.Read(RcvBuffer, 0, XportConn.Available)
                    ' The result is decoded as ASCII and compared against "pribero" below. The
                    ' length argument 7 matches that word's seven letters.
                    Dim DQBytes() As Byte = GetBytesAfterSignature(RcvBuffer, Encoding.ASCII.GetBytes("A0"), 0, 7)
                    Dim Firmware As String = Encoding.ASCII.GetString(DQBytes)

                    ' LCase makes the check ignore letter case, so a reply of "PRIBERO" or
                    ' "Pribero" is accepted as well.
                    If LCase(Firmware) = "pribero" Then
                        If Module1.logFileDiscoverCount = 0 Then
                            Module1.logText = "Device at " & XportConn.IPAddress & " is a PRIBERO device."
                            Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)

                        End If

                        Sig2Send = Chr(0) & "A1"
                        XportConn.Write(Encoding.ASCII.GetBytes(Sig2Send), 0, Sig2Send.Length)
                        mysw.Restart()
                        ' The "A1" reply must reach 6 bytes, and four bytes following the
                        ' signature are taken as the type code.
                        Do Until XportConn.Available >= 6 Or mysw.ElapsedMilliseconds >= 50
                            Thread.Sleep(10)
                        Loop

                        Available = XportConn.Available
                        If Available < 6 Then
                            XportConn.Disconnect()
                            Continue For
                        End If
                        ReDim RcvBuffer(XportConn.Available)
                        Cnt = XportConn.Read(RcvBuffer, 0, XportConn.Available)
                        DQBytes = GetBytesAfterSignature(RcvBuffer, Encoding.ASCII.GetBytes("A1"), 0, 4)
                        Dim DevType As String = Encoding.ASCII.GetString(DQBytes)


                        Dim dt As Type = Nothing
                        ' Both "0710" and "0718" give the DI710 type. Any other code leaves dt as
                        ' Nothing, yet the device at 164 is still built as a DI710.
                        Select Case DevType
                            Case "0710"
                                dt = GetType(DI710)
                            Case "0718"
                                dt = GetType(Pribero.Devices.DI710)
                            Case Else
                                dt = Nothing
                        End Select

                        ' dconnx is a separate, unconnected connection that carries the adapter's
                        ' address, MAC and port for the new device. The remaining query still goes
                        ' over XportConn.
                        Dim dconnx As New TCPConnection(dt)
                        dconnx.IPAddress = XportConn.IPAddress
                        dconnx.MACAddress = XportConn.MACAddress
                        dconnx.Port = XportConn.Port
                        Dim mydevx As New DI710(dconnx)
                        mydevx.Status = 0

                        ' "NZ" asks for the serial number. It needs at least 10 reply bytes, and
                        ' eight bytes following the signature are kept.
                        Sig2Send = Chr(0) & "NZ"
                        XportConn.Write(Encoding.ASCII.GetBytes(Sig2Send), 0, Sig2Send.Length)
                        mysw.Restart()

                        Do Until XportConn.Available >= 10 Or mysw.ElapsedMilliseconds >= 50
                            Thread.Sleep(10)
                        Loop

                        Available = XportConn.Available
                        ' If the serial reply is short, the adapter is skipped and mydevx is
                        ' discarded, even though it was already identified as a matching device.
                        If Available < 10 Then
                            XportConn.Disconnect()
                            Continue For
                        End If
                        ReDim RcvBuffer(XportConn.Available)
                        Cnt = XportConn.Read(RcvBuffer, 0, XportConn.Available)


                        DQBytes = GetBytesAfterSignature(RcvBuffer, Encoding.ASCII.GetBytes("NZ"), 0, 8)
                        Dim SN As String = Encoding.ASCII.GetString(DQBytes)
                        mydevx.SerialNumber(0) = SN
                        ' The connection is closed before logging. Its IPAddress property is still
                        ' read afterwards for the log text.
                        XportConn.Disconnect()

                        If Module1.logFileDiscoverCount = 0 Then
                            Module1.logText = "Device at " & XportConn.IPAddress & " has serial number: " & mydevx.SerialNumber(0)
                            Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)

                        End If
                        ' A device is added only after all three replies ("A0", "A1" and "NZ")
                        ' arrived in time.
                        MyBroadcastDevices.Add(mydevx)
                        XportConn = Nothing
                    Else
                        ' The connection is closed on this path as well, so no TCP session stays
                        ' open for an adapter that failed the identification check.
                        XportConn.Disconnect()
                        If Module1.logFileDiscoverCount = 0 Then
                            Module1.logText = "Device at " & XportConn.IPAddress & " is not a PRIBERO device."
                            Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)

                        End If
                    End If

                Catch ex As Exception
                    ' An error with one adapter is logged here. The loop then moves on to the next
                    ' responder instead of aborting discovery.
                    Module1.logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)
                    ' The connection is closed only if it is still open, because the exception may
                    ' have happened before Connect or after Disconnect.
                    If XportConn IsNot Nothing AndAlso XportConn.IsConnected Then XportConn.Disconnect()
                End Try
            Next
            ' The broadcast socket stays open through the TCP phase and is closed only after every
            ' responder has been handled.
            SendSock.Close()
            Return MyBroadcastDevices


        Catch ex As Exception
            Module1.logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)
            SendSock.Close()
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Sends the same broadcast probe and gathers distinct responders for 100 ms. It logs each
    ''' responder's address and port, and returns Nothing if an exception escapes.
    ''' </summary>
    Public Function DiscoverXPORT1() As List(Of IDevice)
        ' Search for XPORT devices
        Dim SendSock As Socket = Nothing
        Try
            Dim ListenEP As New IPEndPoint(IPAddress.Any, 16242)
            Dim Sig2Send As String = Chr(0) & Chr(0) & Chr(0) & Chr(0) & "," & ListenEP.Port.ToString
            Dim Len2Send As Integer = Len(Chr(0) & Chr(0) & Chr(0) & Chr(0))
            Dim Bytes2Send() As Byte = Encoding.ASCII.GetBytes(Chr(0) & Chr(0) & Chr(0) & Chr(0))
            Bytes2Send(3) = 246
            ' The socket is created inside the Try, so the handler checks it for Nothing before
            ' closing it.
            SendSock = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

            Dim MySendEP As New IPEndPoint(IPAddress.Any, 0)
            Dim SendtoIPstr As String = "255.255.255.255"
            Dim SendtoEP As New IPEndPoint(IPAddress.Parse(SendtoIPstr), &H77FE)
            Dim SendtoPort As Integer = &H77FE
            Dim MyBroadcastDevices As New List(Of IDevice)
            Dim RcvBuffer() As Byte
            Dim Cnt As Integer
            Dim Dev As IDevice
            Dim XPORTAddr As String = ""
            Dim DevIPAddrFound As New List(Of EndPoint)
            Dim XportIPs As New List(Of String)
            Dim BroadCastPort As New IPEndPoint(IPAddress.Any, 16242)

            SendSock.EnableBroadcast = True

            'First broadcast prob to all XPORT devices

            Try
                Sig2Send = Chr(0) & Chr(0) & Chr(0) & Chr(0)
                Bytes2Send = Encoding.ASCII.GetBytes(Sig2Send)
                Bytes2Send(3) = 246
                SendSock.SendTo(Bytes2Send, SendtoEP)
                If Module1.logFileDiscoverCount = 0 Then
                    Module1.logText = "Send discovery string to: " & SendtoEP.Address.ToString & ":" & SendtoEP.Port.ToString
                    Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)

                End If
            Catch ex As Exception
                Module1.logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)
            End Try
            Dim TimeOut As Integer = 1000
            Dim BCListenerEP As New IPEndPoint(IPAddress.Any, MySendEP.Port)
            ' The listening window here is 100 ms, half the window used by DiscoverXPORT2.
            TimeOut = 100
            Dim sw As New Stopwatch
            sw.Restart()
            Do Until sw.ElapsedMilliseconds >= TimeOut
                Cnt = SendSock.Available
                If Cnt < 30 Then Continue Do

                ReDim RcvBuffer(Cnt)
                ' As in DiscoverXPORT2, ReceiveFrom replaces SendtoEP with each sender's endpoint,
                ' and Contains then drops repeats by address and port.
                Cnt = SendSock.ReceiveFrom(RcvBuffer, SendtoEP)

                If Not DevIPAddrFound.Contains(SendtoEP) Then
                    DevIPAddrFound.Add(CType(SendtoEP, IPEndPoint))
                Else
                    Continue Do
                End If

            Loop

            ' The existing MySendEP local is reused as the loop variable, so each stored endpoint
            ' is assigned to it in turn for logging.
            For Each MySendEP In DevIPAddrFound

                If Module1.logFileDiscoverCount = 0 Then
                    Module1.logText = "Found XPORT device at: " & MySendEP.Address.ToString & ":" & MySendEP.Port.ToString
                    Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)
                End If
            Next
            SendSock.Close()
            Return MyBroadcastDevices

        Catch ex As Exception
            Module1.logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)
            Dim msg As String = ex.Message
            If SendSock IsNot Nothing Then SendSock.Close()
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' Binds a UdpClient to ep and appends one device per accepted datagram to the caller's
    ''' DeviceList. It keeps receiving until an exception occurs, which is logged before the client
    ''' is closed.
    ''' </summary>
    Private Sub Listener(ep As IPEndPoint, DeviceList As List(Of IDevice))

        Dim udpClient As UdpClient = Nothing
        Try
            udpClient = New UdpClient()
            udpClient.EnableBroadcast = True
            ' ReuseAddress is set before Bind, because the option only affects a bind that happens
            ' after it. This lets the port be shared with other sockets bound to it.
            udpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)

            Dim myDevice As IDevice
            Dim sData As String = ""
            ' Receive replaces myEndPoint with each sender's endpoint. Its initial port value is
            ' never used for filtering.
            Dim myEndPoint As IPEndPoint = New IPEndPoint(IPAddress.Any, ep.Port)
            Dim cnt As Integer

            Try
                If DeviceList.Count > 0 Then
                    Dim countText As String = "one"
                End If

            Catch ex As Exception
                Module1.logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)
            End Try

            udpClient.Client.Bind(ep) 'Listen to this endpoint
            ' The loop has no exit condition. It ends only when a socket or configuration call
            ' throws, so this routine is meant to run on a thread of its own.
            While True
                cnt = udpClient.Available
                ' Data is read only once more than 20 bytes are queued, and the loop spins without
                ' sleeping in between.
                If cnt > 20 Then  'There is some data in the Receive buffer.
                    Dim msg = udpClient.Receive(myEndPoint)
                    ' A datagram under 3 bytes is dropped after being read, so it does not block
                    ' the ones behind it.
                    If msg.Count < 3 Then Continue While  'No data found
                    sData = Encoding.ASCII.GetString(msg)
                    ' The text is split on single spaces. Consecutive spaces produce empty
                    ' elements, which are passed on to ConfigureUDPDevice unchanged.
                    Dim sDataArray() As String = sData.Split(CChar(" "))

                    Dim fnd As Boolean = False
                    If Not fnd Then  'Only configure if serial number is not in the found list
                        ' fnd is always False at this point, so every datagram that passes the
                        ' size checks produces a new list entry, including repeats from the same
                        ' sender.
                        myDevice = ConfigureUDPDevice(sDataArray.ToList)  'Device: Change as more devices are added
                        DeviceList.Add(myDevice) 'Add the new device to the list

                    End If
                End If
            End While

        Catch ex As Exception
            Module1.logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)
            Dim meggase As String = ex.Message
            If udpClient IsNot Nothing Then udpClient.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same bind-and-receive loop as Listener, but collects the devices into a list it
    ''' creates itself instead of one passed in by the caller.
    ''' </summary>
    Private Function Listener2(ep As IPEndPoint) As List(Of IDevice)

        Dim udpClient As UdpClient = Nothing
        Try
            udpClient = New UdpClient()
            udpClient.EnableBroadcast = True
            udpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)

            Dim myDevice As IDevice
            Dim sData As String = ""
            Dim myEndPoint As IPEndPoint = New IPEndPoint(IPAddress.Any, ep.Port)
            Dim cnt As Integer
            ' The list is local to this call. A caller sees nothing of it while the receive loop
            ' is still running.
            Dim DeviceList As New List(Of IDevice)

            udpClient.Client.Bind(ep) 'Listen to this endpoint
            While True
                cnt = udpClient.Available
                If cnt > 20 Then  'There is some data in the Receive buffer.
                    Dim msg = udpClient.Receive(myEndPoint)
                    If msg.Count < 3 Then Continue While  'No data found
                    sData = Encoding.ASCII.GetString(msg)
                    Dim sDataArray() As String = sData.Split(CChar(" "))

                    Dim fnd As Boolean = False
                    If Not fnd Then  'Only configure if serial number is not in the found list
                        myDevice = ConfigureUDPDevice(sDataArray.ToList)  'Device: Change as more devices are added
                        DeviceList.Add(myDevice) 'Add the new device to the list

                    End If
                End If
            End While

        Catch ex As Exception
            Module1.logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)
            Dim meggase As String = ex.Message
            If udpClient IsNot Nothing Then udpClient.Close()
        End Try

    End Function

End Class


End Namespace
