' The USB, serial and XPort transports as discovery uses them, against what runs here: a serial port
' that isn't there, and TCP / UDP peers the test opens on 127.0.0.1.

Public Class ConnectionTests

    ''' <summary>Runs action with the program's log on, into a file of its own; returns what was logged.</summary>
    Private Shared Function Logged(action As Action) As String
        ' Each call gets a fresh temp file, so the text returned holds only what the action
        ' logged. The module's two log settings are put back in Finally, so they return to what
        ' they were even when the action throws.
        Dim file As String = Path.GetTempFileName()
        Dim oldName As String = Module1.logFileName
        Dim oldFlag As Boolean = Module1.createLogFileFlag
        Module1.logFileName = file
        Module1.createLogFileFlag = True
        Try
            action()
        Finally
            Module1.logFileName = oldName
            Module1.createLogFileFlag = oldFlag
        End Try
        ' The file is read only after logging is switched back, so nothing more is written to it
        ' between reading and deleting.
        Dim text As String = IO.File.ReadAllText(file)
        IO.File.Delete(file)
        Return text
    End Function

    <Fact>
    Public Sub FtdiConnectionToAMissingComPortStaysUnconnectedAndLogs()
        ' As UsbComEnumerateRegistry builds it for a DI-245 (Discovery.LibUsbAndSerial.vb).
        Dim connection As New Pribero.Connections.UsbConnection(GetType(Pribero.Devices.DI245))
        ' The port name is one that is expected not to exist. The assert checks that setting Port
        ' is handed straight to the underlying serial port.
        connection.Port = "COM250"
        Assert.Equal("COM250", connection._SerialPort.PortName)
        Dim log As String = Logged(Sub() connection.Connect())
        Assert.False(connection.IsConnected)
        Assert.Contains("Error in ", log)
        Dim buffer(9) As Byte
        ' Reading from a connection that never opened gives 0 bytes rather than an exception.
        Assert.Equal(0, connection.Read(buffer, 0, buffer.Length))
        connection.Disconnect()
        ' A second Disconnect on a connection that is already closed must not throw.
        connection.Disconnect()
        Assert.False(connection.IsConnected)
    End Sub

    <Fact>
    Public Sub TcpConnectionTalksToAListenerAndStaysUnconnectedOnAClosedPort()
        ' Port 0 lets the OS pick a free port, which is read back from LocalEndpoint so the
        ' connection can target it.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        Dim connection As New Pribero.Connections.TCPConnection(Nothing)
        connection.IPAddress = "127.0.0.1"
        connection.Port = port
        connection.Connect()
        Assert.True(connection.IsConnected)
        Using peer As Net.Sockets.TcpClient = listener.AcceptTcpClient()
            ' Three bytes: a zero byte followed by "NZ". Write must report all 3 as sent.
            Dim command() As Byte = Text.Encoding.ASCII.GetBytes(Chr(0) & "NZ")
            Assert.Equal(3, connection.Write(command, 0, 3))
            Dim got(2) As Byte
            ' The read timeout makes a missing write fail the test after 2 seconds instead of
            ' blocking it.
            peer.GetStream().ReadTimeout = 2000
            Assert.Equal(3, peer.GetStream().Read(got, 0, 3))
            Assert.Equal(command, got)
            peer.GetStream().Write(Text.Encoding.ASCII.GetBytes("NZ0000A001"), 0, 10)
            ' The 10-byte reply reaches the connection asynchronously, so Read is only tried once
            ' Available reports all 10 bytes.
            Assert.True(PumpUntil(Function() connection.Available = 10, 2000))
            Dim reply(9) As Byte
            Assert.Equal(10, connection.Read(reply, 0, 10))
            Assert.Equal("NZ0000A001", Text.Encoding.ASCII.GetString(reply))
        End Using
        connection.Disconnect()
        Assert.False(connection.IsConnected)
        ' After Disconnect, no bytes are left reported as available.
        Assert.Equal(0, connection.Available)

        listener.Stop()
        ' With the listener stopped, the same port refuses the connection. Connect must then leave
        ' the connection unconnected without throwing.
        connection.Connect()
        Assert.False(connection.IsConnected)
    End Sub

    <Fact>
    Public Sub DI4730IsBuiltOverUsbAndOverEthernetAsDiscoveryBuildsIt()
        ' DiscoverLibUsb gets a LibUsbRegistry from AllLibUsbDevices; here one is made as the
        ' replacement library's scan makes it (index, bus, address, vendor, product).
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        ' NonPublic lets CreateInstance reach a constructor that is not public. It picks the
        ' constructor by the runtime types of the arguments, so bus and address are passed as Byte
        ' and the rest as Integer.
        Dim registry = CType(Activator.CreateInstance(GetType(LibUsbDotNet.LibUsb.LibUsbRegistry), flags, Nothing,
                                                      New Object() {0, CByte(1), CByte(2), &H683, &H4730}, Nothing),
                             LibUsbDotNet.Main.UsbRegistry)
        Dim usb As New Pribero.Devices.DI4730(registry, "0000C001")
        Assert.Equal("DI-4730", usb.ModelNumber)
        Assert.Equal("0000C001", usb.SerialNumber(0))
        Assert.Equal("DI-4730", usb.Connection.Model)
        ' The product id &H4730 comes back as the string "4730", i.e. as its hex digits.
        Assert.Equal("4730", CType(usb.Connection, Pribero.Connections.LibUSBConnection).PID)
        ' The device is not plugged in here: Connect fails, and Disconnect still returns.
        usb.Connection.Connect()
        usb.Connection.Disconnect()
        Assert.False(usb.Connection.IsConnected)

        ' As ConfigureUDPDevice builds it.
        Dim udp As New Pribero.Connections.UDPConnection(GetType(Pribero.Devices.DI4730))
        Dim ethernet As New Pribero.Devices.DI4730(udp)
        ' The serial number is set directly because no device answers here to supply one.
        ethernet._serialNumber(0) = "0000C002"
        ' The Ethernet build reports "DI-4730E" while its connection keeps the base model
        ' "DI-4730". That base model is the one that must be listed in SUPPORTED_DEVICES.
        Assert.Equal("DI-4730E", ethernet.ModelNumber)
        Assert.Equal("DI-4730", ethernet.Connection.Model)
        Assert.True(SUPPORTED_DEVICES.Contains(ethernet.Connection.Model))
    End Sub

    <Fact>
    Public Sub UdpConnectionReadsOneWholeDatagramAndZeroOnTimeout()
        Using peer As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 0))
            Dim connection As New Pribero.Connections.UDPConnection(GetType(Pribero.Devices.DI4108))
            connection.IPAddress.Add("127.0.0.1")
            connection.Port = CType(peer.Client.LocalEndPoint, Net.IPEndPoint).Port
            ' The second Connect must keep the same socket rather than open another; Assert.Same
            ' checks the instance.
            connection.Connect()
            Dim socket As Net.Sockets.UdpClient = connection._UDPSocket
            connection.Connect()
            Assert.Same(socket, connection._UDPSocket)
            Dim command() As Byte = Text.Encoding.ASCII.GetBytes("info 0")
            Assert.Equal(6, connection.Write(command, 0, 6))
            ' Receive fills from with the connection's own address and port, which the peer then
            ' replies to.
            Dim from As New Net.IPEndPoint(Net.IPAddress.Any, 0)
            Assert.Equal("info 0", Text.Encoding.ASCII.GetString(peer.Receive(from)))
            peer.Send(Text.Encoding.ASCII.GetBytes("info 0 4108"), 11, from)
            peer.Send(Text.Encoding.ASCII.GetBytes("next"), 4, from)
            Dim buffer(99) As Byte
            ' Two datagrams of 11 and 4 bytes are sent. Each Read returns exactly one whole
            ' datagram, never both joined, and gives 0 once none is left.
            Assert.Equal(11, connection.Read(buffer, 0, 100))
            Assert.Equal(4, connection.Read(buffer, 0, 100))
            Assert.Equal(0, connection.Read(buffer, 0, 100))
            connection.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub XPortProbeListsADI710ThatAnswersA0A1AndNZ()
        ' UpdateXPORT talks to TCP 10001 of the adapter that answered the
        ' broadcast; here that adapter is a listener on 127.0.0.1.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 10001)
        listener.Start()
        ' The fake adapter answers each 3-byte command with the next reply in order, whatever the
        ' command was: A0, then A1, then NZ. Its exceptions are swallowed, so a broken exchange
        ' shows up as a failed assertion on the test thread.
        Dim adapter As New Threading.Thread(
            Sub()
                Try
                    Using peer As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                        Dim stream = peer.GetStream()
                        stream.ReadTimeout = 5000
                        For Each reply As String In {"A0PRIBERO", "A10710", "NZ0000D710"}
                            Dim command(2) As Byte
                            stream.Read(command, 0, 3)
                            stream.Write(Text.Encoding.ASCII.GetBytes(reply), 0, reply.Length)
                        Next
                    End Using
                Catch ex As Exception
                End Try
            End Sub)
        adapter.IsBackground = True
        adapter.Start()
        Try
            Dim found As Pribero.Devices.IDevice = New Pribero.Connections.Discovery().UpdateXPORT(
                New Net.IPEndPoint(Net.IPAddress.Loopback, 30718))
            Assert.NotNull(found)
            Assert.Equal("DI-710E", found.ModelNumber)
            Assert.Equal("0000D710", found.SerialNumber(0))
            Assert.Equal("DI-710", found.Connection.Model)
            Assert.Equal("127.0.0.1", CType(found.Connection, Pribero.Connections.TCPConnection).IPAddress)
            Assert.Contains(found, xportList)
            ' An adapter that answers A0 and then falls silent is given up on and disconnected.
            Dim closed As Boolean = False
            adapter = New Threading.Thread(
                Sub()
                    Try
                        Using peer As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                            Dim stream = peer.GetStream()
                            stream.ReadTimeout = 5000
                            Dim command(2) As Byte
                            stream.Read(command, 0, 3)
                            stream.Write(Text.Encoding.ASCII.GetBytes("A0PRIBERO"), 0, 9)
                            ' closed becomes True only when the probe sends one more 3-byte
                            ' command after A0 and then closes the socket, so the next read
                            ' returns 0.
                            closed = stream.Read(command, 0, 3) = 3 AndAlso stream.Read(command, 0, 3) = 0
                        End Using
                    Catch ex As Exception
                    End Try
                End Sub)
            adapter.IsBackground = True
            adapter.Start()
            ' silent starts out non-null, so Assert.Null proves that UpdateXPORT returned Nothing
            ' rather than that the thread never assigned it.
            Dim silent As Pribero.Devices.IDevice = found
            ' The probe runs on its own thread so that a probe that never gives up fails the
            ' Join(3000) instead of hanging the test.
            Dim probe As New Threading.Thread(Sub() silent = New Pribero.Connections.Discovery().UpdateXPORT(New Net.IPEndPoint(Net.IPAddress.Loopback, 30718)))
            probe.IsBackground = True
            probe.Start()
            Assert.True(probe.Join(3000))
            Assert.Null(silent)
            Assert.True(adapter.Join(3000) AndAlso closed)
        Finally
            ' xportList is cleared and port 10001 released even when an assert fails, so later
            ' tests start without this test's device or listener.
            xportList.Clear()
            listener.Stop()
        End Try
    End Sub
End Class
