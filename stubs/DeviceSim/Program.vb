' DeviceSim: a stand-in for one Ethernet data-acquisition instrument. A real device can't be had,
' so this small console program answers the program's discovery probe and its text commands the
' way the callers in src/ expect. It references nothing of the
' program. Run it only inside the private network namespace (netns.sh dev ...).
'
' Usage:
'   mono DeviceSim.exe [model] [serial] [files-folder] [ip]
'       model         model code sent in discovery field 3 (default 4108)
'       serial        8 upper-case hex digits (default 0000A001); the MAC is built from it
'       files-folder  folder whose files ud_ls / ud_del / ud_read work on (default none)
'       ip            address announced in discovery (default: the local address facing the prober)
'       Use "-" to skip an argument, e.g. DeviceSim.exe 4108 0000A001 - 10.77.0.2
'   mono DeviceSim.exe --make-samples <folder>
'       writes three small recordings SAMPLE01.WHC .. SAMPLE03.WHC into the folder and exits.
'
' Ports: UDP 1235 takes "probe47219053disc,<port>" and answers one line to the prober's port.
' UDP 51235 takes commands; "port N" is answered with nothing, every other command
' gets one datagram "<command> <value>" + CR sent from 51235 to the sender's address and port: the
' program reconnects from a new local port without a "port" command (btnStartRecording_Click,
' Standalone_setup_Load, frmSetClock) and reads the replies there.
Module Program

    Private model As String = "4108"
    Private serial As String = "0000A001"
    Private filesFolder As String = ""
    Private announceIP As String = ""

    Private header() As Byte
    Private extraBytes As New Dictionary(Of String, String)
    Private settings As New Dictionary(Of String, String)
    Private network As New Dictionary(Of String, String)
    Private description As String
    Private key As String = "0000000000000000"
    Private localFlag As String = "0"
    Private zoneMinutes As String = "0"
    Private clockOffset As TimeSpan = TimeSpan.Zero
    Private recording As Boolean = False

    Private commandSocket As UdpClient
    Private ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture

    Sub Main(ByVal args() As String)
        Try
            If args.Length >= 2 AndAlso args(0) = "--make-samples" Then
                MakeSamples(args(1))
                Return
            End If
            If args.Length > 0 AndAlso args(0) <> "-" Then model = args(0)
            If args.Length > 1 AndAlso args(1) <> "-" Then serial = args(1).ToUpper
            If args.Length > 2 AndAlso args(2) <> "-" Then filesFolder = args(2)
            If args.Length > 3 AndAlso args(3) <> "-" Then announceIP = args(3)

            description = "SIM " & model
            ResetDefaults()

            commandSocket = New UdpClient(New IPEndPoint(If(announceIP = "", IPAddress.Any, IPAddress.Parse(announceIP)), 51235))
            Dim discovery As New Thread(AddressOf DiscoveryLoop)
            discovery.IsBackground = True
            discovery.Start()
            Console.WriteLine("DeviceSim " & model & " " & serial & " listening on UDP 1235 and 51235")

            Dim sender As New IPEndPoint(IPAddress.Any, 0)
            Do
                Dim data() As Byte = commandSocket.Receive(sender)
                Try
                    HandleCommand(Encoding.ASCII.GetString(data), sender)
                Catch ex As Exception
                    Console.WriteLine("Error in " & ex.TargetSite.Name & ": " & ex.Message)
                End Try
            Loop
        Catch ex As Exception
            Console.WriteLine("Error in " & ex.TargetSite.Name & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Factory state, also restored by "eeinit WELROVAN".
    ''' </summary>
    Private Sub ResetDefaults()
        header = MakeHeader(0, True)
        extraBytes("5000") = "0"
        extraBytes("5632") = "0"
        extraBytes("rearm") = "0"
        settings("ud_dtr") = "0"
        settings("ud_pwronrecord") = "0"
        settings("ud_symd") = "today"
        settings("ud_shms") = "00:00:00"
        settings("ud_eymd") = "daily"
        settings("ud_ehms") = "23:59:59"
        settings("endo") = "0"
        If Not network.ContainsKey("ipaddr") Then
            network("ipaddr") = If(announceIP <> "", announceIP, "10.77.0.2")
            network("netmask") = "255.255.255.0"
            network("gateway") = "0.0.0.0"
        End If
    End Sub

#Region "Discovery"

    Private Sub DiscoveryLoop()
        Try
            Dim listener As New UdpClient()
            listener.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            listener.Client.Bind(New IPEndPoint(IPAddress.Any, 1235))
            listener.EnableBroadcast = True
            Dim sender As New IPEndPoint(IPAddress.Any, 0)
            Do
                Dim text As String = Encoding.ASCII.GetString(listener.Receive(sender))
                If Not text.StartsWith("probe47219053disc") Then Continue Do
                Dim port As Integer = sender.Port
                If text.Contains(",") Then port = CInt(Val(text.Substring(text.IndexOf(",") + 1)))
                Dim reply As String = DiscoveryReply(sender.Address)
                Dim bytes() As Byte = Encoding.ASCII.GetBytes(reply)
                listener.Send(bytes, bytes.Length, New IPEndPoint(sender.Address, port))
                Console.WriteLine("probe from " & sender.ToString & " -> " & port & ": " & reply.TrimEnd(vbCr))
            Loop
        Catch ex As Exception
            Console.WriteLine("Error in " & ex.TargetSite.Name & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' One line as Discovery.parseEthernetReply splits it: 0 IP, 1 MAC, 2 firmware, 3 model, 4
    ''' status, 5 name, 6 length of field 7, 7 description, 8 serial, 9 key, 10, 11, 12 recording.
    ''' </summary>
    Private Function DiscoveryReply(ByVal prober As IPAddress) As String
        Dim ip As String = announceIP
        If ip = "" Then
            Try
                ' The local address the route to the prober uses, i.e. the interface it came in on.
                Using s As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                    s.Connect(New IPEndPoint(prober, 1235))
                    ip = CType(s.LocalEndPoint, IPEndPoint).Address.ToString
                End Using
            Catch ex As Exception
                ip = "10.77.0.2"
            End Try
        End If
        Dim mac As String = "00:60:35:00:" & serial.Substring(serial.Length - 4, 2) & ":" & serial.Substring(serial.Length - 2)
        Return ip & " " & mac & " 139 " & model & " 0 SIM " & description.Length & " " & description & " " &
            serial & " 0 0 0 " & If(recording, "1", "0") & vbCr
    End Function

#End Region

#Region "Commands"

    Private Sub HandleCommand(ByVal text As String, ByVal sender As IPEndPoint)
        Dim echo As String = text.TrimEnd(ControlChars.Cr, ControlChars.Lf, ControlChars.NullChar, " "c)
        Dim parts() As String = echo.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length = 0 Then Return
        Dim target As New IPEndPoint(sender.Address, sender.Port)
        Dim arg As String = If(parts.Length > 1, echo.Substring(echo.IndexOf(" ") + 1).Trim, "")
        Dim value As String = "0"

        Console.WriteLine("<- " & echo)
        Select Case parts(0)
            Case "port"
                Return
            Case "info"
                value = Info(parts, arg)
            Case "ymd"
                If arg <> "" Then SetClock(arg, True)
                value = DeviceNow().ToString("yyyy/MM/dd", Invariant)
            Case "hms"
                If arg <> "" Then SetClock(arg, False)
                value = DeviceNow().ToString("HH:mm:ss", Invariant)
            Case "ipaddr", "netmask", "gateway"
                If arg <> "" Then network(parts(0)) = arg
                value = network(parts(0))
            Case "ud_start"
                recording = True
                value = "1"
            Case "ud_stop"
                recording = False
                value = "1"
            Case "ud_cfgrd"
                value = ReadConfig(arg)
            Case "ud_cfgwr"
                If parts.Length > 2 Then
                    WriteConfig(parts(1), parts(2))
                    value = parts(2)
                End If
            Case "eeinit"
                If arg = "WELROVAN" Then
                    ResetDefaults()
                    value = arg
                End If
            Case "ud_dtr", "ud_pwronrecord", "ud_symd", "ud_shms", "ud_eymd", "ud_ehms", "endo"
                If arg <> "" Then settings(parts(0)) = arg
                value = settings(parts(0))
            Case "ree"
                ' Bit value 8 is the record-on-power-up flag.
                value = If(settings("ud_pwronrecord") = "1", "8", "0")
            Case "ud_ls"
                ListFiles(target)
                Return
            Case "ud_del"
                value = DeleteFile(arg)
            Case "ud_read"
                If parts.Length > 3 Then
                    SendFile(parts(1), CLng(Val(parts(2))), CLng(Val(parts(3))), target)
                Else
                    SendText("Done" & vbCr, target)
                End If
                Return
        End Select
        SendText(echo & " " & value & vbCr, target)
    End Sub

    Private Function Info(ByVal parts() As String, ByVal arg As String) As String
        If parts.Length < 2 Then Return "0"
        Select Case parts(1)
            Case "2"
                Return "8B"     ' firmware 139 = 1.39
            Case "3"
                Return "50"     ' hardware revision: stand-alone, Ethernet and record on power-up
            Case "4"
                Return key
            Case "5"
                If parts.Length > 2 Then description = arg.Substring(arg.IndexOf(" ") + 1).Trim
                Return description
            Case "6"
                Return serial
            Case "7"
                ' Calibration date as hex seconds since 1970.
                Return CLng((New DateTime(2023, 6, 1) - New DateTime(1970, 1, 1)).TotalSeconds).ToString("X")
            Case "L"
                If parts.Length > 2 Then localFlag = parts(2)
                Return localFlag
            Case "Z"
                If parts.Length > 2 Then zoneMinutes = parts(2)
                Return zoneMinutes
        End Select
        Return "0"
    End Function

    Private Function DeviceNow() As DateTime
        Return DateTime.UtcNow + clockOffset
    End Function

    ''' <summary>
    ''' Sets the date (yyyy/MM/dd) or the time (HH:mm:ss) part of the device clock. Any non-digit
    ''' separator is accepted, since the program formats with its culture's separators.
    ''' </summary>
    Private Sub SetClock(ByVal value As String, ByVal isDate As Boolean)
        Dim n() As String = Text.RegularExpressions.Regex.Split(value, "\D+")
        If n.Length < 3 Then Return
        Dim current As DateTime = DeviceNow()
        Dim wanted As DateTime
        If isDate Then
            wanted = New DateTime(CInt(n(0)), CInt(n(1)), CInt(n(2))) + current.TimeOfDay
        Else
            wanted = current.Date + New TimeSpan(CInt(n(0)), CInt(n(1)), CInt(n(2)))
        End If
        clockOffset = wanted - DateTime.UtcNow
    End Sub

    Private Function ReadConfig(ByVal offset As String) As String
        Dim n As Integer
        If Integer.TryParse(offset, n) AndAlso n >= 0 AndAlso n < header.Length Then Return header(n).ToString
        If extraBytes.ContainsKey(offset) Then Return extraBytes(offset)
        Return "0"
    End Function

    Private Sub WriteConfig(ByVal offset As String, ByVal value As String)
        Dim n As Integer
        If Integer.TryParse(offset, n) AndAlso n >= 0 AndAlso n < header.Length Then
            header(n) = CByte(CInt(Val(value)) And 255)
        Else
            extraBytes(offset) = value
        End If
    End Sub

    Private Sub SendText(ByVal text As String, ByVal target As IPEndPoint)
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(text)
        commandSocket.Send(bytes, bytes.Length, target)
    End Sub

#End Region

#Region "Files"

    Private Function FolderFiles() As String()
        If filesFolder = "" OrElse Not Directory.Exists(filesFolder) Then Return New String() {}
        Dim names() As String = Directory.GetFiles(filesFolder)
        Array.Sort(names)
        Return names
    End Function

    Private Function FindFile(ByVal name As String) As String
        For Each f As String In FolderFiles()
            If String.Compare(Path.GetFileName(f), name, True) = 0 Then Return f
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' One datagram per file, "n A yyyy/MM/dd HH:mm:ss bytes NAME" plus one terminator byte (the
    ''' program drops the last byte of each datagram), then a "... bytes free" datagram.
    ''' </summary>
    Private Sub ListFiles(ByVal target As IPEndPoint)
        Dim n As Integer = 0
        Dim total As Long = 0
        For Each f As String In FolderFiles()
            Dim info As New FileInfo(f)
            n += 1
            total += info.Length
            SendText(n & " A " & info.LastWriteTime.ToString("yyyy/MM/dd HH:mm:ss", Invariant) & " " &
                     info.Length & " " & info.Name & vbCr, target)
        Next
        SendText("Total " & n & " files, " & (1000000000L - total) & " bytes free" & vbCr, target)
    End Sub

    Private Function DeleteFile(ByVal name As String) As String
        Dim f As String = FindFile(name)
        If f Is Nothing Then Return "0"
        File.Delete(f)
        Return "1"
    End Function

    ''' <summary>
    ''' Streams size bytes from offset index in datagrams of int32 magic 0x17320508, int32 0,
    ''' int32 sequence (from 0), int32 payload length, payload; then a datagram starting "Done".
    ''' </summary>
    Private Sub SendFile(ByVal name As String, ByVal index As Long, ByVal size As Long, ByVal target As IPEndPoint)
        Dim f As String = FindFile(name)
        If f IsNot Nothing Then
            Dim content() As Byte = File.ReadAllBytes(f)
            Dim last As Long = content.Length
            If size > 0 AndAlso index + size < last Then last = index + size
            Dim sequence As Integer = 0
            Dim position As Long = index
            While position < last
                Dim count As Integer = CInt(Math.Min(1024, last - position))
                Dim packet(15 + count) As Byte
                Array.Copy(BitConverter.GetBytes(&H17320508), 0, packet, 0, 4)
                Array.Copy(BitConverter.GetBytes(sequence), 0, packet, 8, 4)
                Array.Copy(BitConverter.GetBytes(count), 0, packet, 12, 4)
                Array.Copy(content, position, packet, 16, count)
                commandSocket.Send(packet, packet.Length, target)
                sequence += 1
                position += count
                ' Paced so the receiver's socket buffer does not overflow.
                Thread.Sleep(1)
            End While
            Console.WriteLine("-> sent " & (last - index) & " bytes of " & name & " in " & sequence & " packets")
        End If
        SendText("Done" & vbCr, target)
    End Sub

#End Region

#Region "Header and sample files"

    ''' <summary>
    ''' A 1536-byte configuration header in the layout Header.GetWHCHeader reads: 8 analog channels
    ''' (channel numbers 1-8) at +-10 V, a 0.01 s sample interval, non-circular (no trigger) mode
    ''' and binary (WHC) file storage. With notes, the channel annotations "CH1".."CH8" follow the
    ''' channel table, where the device reader looks for them.
    ''' </summary>
    Private Function MakeHeader(ByVal dataSize As Integer, ByVal withNotes As Boolean) As Byte()
        Dim h(1535) As Byte
        Dim channels As Integer = 8
        Dim notes As String = ""
        Dim i As Integer
        For i = 1 To channels
            notes &= "CH" & i & ControlChars.NullChar
        Next
        notes &= ControlChars.NullChar                  ' the reader drops the final byte
        If Not withNotes Then notes = ""

        Put(h, 0, BitConverter.GetBytes(CShort(channels)))       ' channel count; oversampling 0
        h(4) = 110                                               ' channel table offset
        h(5) = 36                                                ' bytes per channel record
        Put(h, 6, BitConverter.GetBytes(CUShort(1536)))          ' header size
        Put(h, 8, BitConverter.GetBytes(dataSize))               ' data bytes after the header
        Put(h, 16, BitConverter.GetBytes(CUShort(notes.Length))) ' annotation bytes
        Put(h, 18, BitConverter.GetBytes(CUShort(480)))          ' graphics height
        Put(h, 20, BitConverter.GetBytes(CUShort(640)))          ' graphics width
        h(24) = 1 : h(25) = 1 : h(26) = 1                        ' waveforms / windows
        Put(h, 28, BitConverter.GetBytes(0.01))                  ' sample interval in seconds
        Put(h, 60, BitConverter.GetBytes(CShort(-320)))          ' left limit
        Put(h, 62, BitConverter.GetBytes(CShort(319)))           ' right limit
        h(65) = &H17        ' circular state 0, compression mode 1, annotations on, grid on
        h(67) = &H10        ' file display state 1
        For i = 0 To 31
            h(68 + i) = CByte(i)                                 ' waveform assignment
        Next
        h(100) = &H2        ' hi-res
        h(101) = &H3        ' physical channel indexing, free run
        h(105) = &H10       ' erase bar; trigger source 0, trigger mode 0
        For i = 0 To channels - 1
            Dim p As Integer = 110 + i * 36
            Put(h, p, BitConverter.GetBytes(1.0F))               ' display scaling
            Put(h, p + 4, BitConverter.GetBytes(0.0F))           ' display offset
            Put(h, p + 8, BitConverter.GetBytes(20.0 / 16384))   ' volts per count (14 bit, +-10 V)
            Put(h, p + 16, BitConverter.GetBytes(0.0))           ' offset
            Put(h, p + 24, Encoding.ASCII.GetBytes("Volts"))     ' units, 6 bytes
            h(p + 32) = CByte(i + 1)                             ' channel number, 1-based
            h(p + 33) = &H10    ' bipolar, full scale code 1 (10 V), gain code 0 (x1)
            h(p + 35) = 0       ' analog, average acquisition mode
        Next
        Put(h, 110 + channels * 36, Encoding.ASCII.GetBytes(notes))
        Put(h, 1528, BitConverter.GetBytes(-1))                  ' event index: none
        h(1534) = 1         ' file storage mode 1 = binary (0 = CSV)
        h(1535) = &H80
        Return h
    End Function

    Private Sub Put(ByVal target() As Byte, ByVal offset As Integer, ByVal bytes() As Byte)
        Array.Copy(bytes, 0, target, offset, bytes.Length)
    End Sub

    ''' <summary>
    ''' Writes three small recordings: the header above with DataSize set, followed by interleaved
    ''' 16-bit samples of a slow sine wave on each of the 8 channels.
    ''' </summary>
    Private Sub MakeSamples(ByVal folder As String)
        Directory.CreateDirectory(folder)
        Dim scanCounts() As Integer = {300, 600, 1200}
        For n As Integer = 0 To scanCounts.Length - 1
            Dim scans As Integer = scanCounts(n)
            Dim data(scans * 8 * 2 - 1) As Byte
            For s As Integer = 0 To scans - 1
                For c As Integer = 0 To 7
                    Dim volts As Double = (c + 1) * Math.Sin(2 * Math.PI * s / 100 + c)
                    Dim counts As Short = CShort(volts * 3276.8) And &HFFFCS
                    Put(data, (s * 8 + c) * 2, BitConverter.GetBytes(counts))
                Next
            Next
            Dim name As String = Path.Combine(folder, "SAMPLE0" & (n + 1) & ".WHC")
            Using fs As New FileStream(name, FileMode.Create)
                Dim h() As Byte = MakeHeader(data.Length, False)
                fs.Write(h, 0, h.Length)
                fs.Write(data, 0, data.Length)
            End Using
            File.SetLastWriteTime(name, New DateTime(2024, 1, 15 + n, 9, 30, 0))
            Console.WriteLine(name & " " & (1536 + data.Length) & " bytes")
        Next
    End Sub

#End Region

End Module
