Imports System.Threading
Imports System.Management
Imports System.Text
Imports System.Net.Sockets
Imports System.Net
Imports WindowsApplication1.Pribero.Connections

Namespace Pribero.Devices
    ''' <summary>
    ''' Driver for one DI-2008 over either a LibUsbDotNet USB connection or a UDP connection. The
    ''' revision, key and firmware values are read lazily through command/echo exchanges and then
    ''' cached.
    ''' </summary>
    Public Class DI2008
        Implements IDevice
        Public WithEvents _Connection As IConnection
        Friend Const ModelName As String = "DI-2008"
        ''' <summary>
        ''' A UdpClient created with each device. Nothing in this class binds or connects it, and
        ''' the only read of it is the Available poll in GetHardwareRev2. Every send and every read
        ''' of a reply goes through _Connection instead, so this client and the connection's own
        ''' socket are separate objects.
        ''' </summary>
        Public WithEvents _UDPListener As New UdpClient()

        Friend _commandBuffer() As Byte
        Friend _burstRateDividerRange As Range(Of Integer)
        Private _Description As String
        Private _Running As Boolean

        Dim _acquiring As Boolean = False
        Private _DataBuffer() As Short
        Private _asciData As String = ""

        ''' <summary>
        ''' Holds the device's serial numbers. The list constructor fills it with a copy of its
        ''' argument and the string constructor with exactly one entry. The SerialNumber setter can
        ''' replace it with any list the caller supplies, including Nothing.
        ''' </summary>
        Friend _serialNumber As List(Of String)
        Private _dllName As String
        ''' <summary>
        ''' Status code exposed through the Status property. Apart from that setter, only the outer
        ''' handler of GetSerialNumber writes it, setting &amp;H2. Nothing here resets it to 0 after
        ''' a later successful exchange.
        ''' </summary>
        Friend _status As Integer = 0
        Private _ModelNumber As String = ModelName
        ''' <summary>
        ''' An empty string marks the key as not yet fetched. The Key getter treats "" as a cache
        ''' miss, so this one field serves as both the cached value and the flag that says whether
        ''' to query.
        ''' </summary>
        Friend _key As String = ""
        Private _StandaloneFlag As Boolean = False
        Private _ethernetSupportedFlag As Boolean = False
        Private _recordOnPUSupportedFlag As Boolean = False

        ''' <summary>
        ''' Cached revision, holding the hex digits returned by "info 3". "" means not yet fetched.
        ''' The three hardware-based *Supported properties parse it again on every read. Nothing in
        ''' this class clears it, so assigning a different connection keeps the revision read
        ''' through the previous one.
        ''' </summary>
        Private _HardwareRev As String = ""
        ''' <summary>
        ''' Cached firmware revision, already formatted by GetFirmwareRev as a decimal string such
        ''' as "1.10" rather than the raw hex reply. "" means not yet fetched. The FirmwareRev
        ''' setter can overwrite it directly.
        ''' </summary>
        Private _firwareRev As String = ""
        ''' <summary>
        ''' Returned unchanged by sampleIntervalMode. No code in this class assigns it after its
        ''' initializer.
        ''' </summary>
        Private _sampleIntervalMode As Integer = 3
        Private _syncSupportedFlag As Boolean = True

        '---------------------------------------------------------------------------
        Friend Const HARDWARE_REV_STAND_ALONE_SUPPORTED As Integer = &HFF
        ''' <summary>
        ''' Same value as the stand-alone threshold, so StandaloneSupported and RecordOnPUSupported
        ''' always agree for a given revision. &amp;HFF is 255.
        ''' </summary>
        Friend Const HARDWARE_REV_RECORD_ON_PU_SUPPORTED As Integer = &HFF
        ''' <summary>
        ''' This is 256, one above the stand-alone and record-on-PU threshold. A revision of "FF"
        ''' therefore enables those two features but not Ethernet, and "100" or higher enables all
        ''' three.
        ''' </summary>
        Friend Const HARDWARE_REV_ETHERNET_SUPPORTED As Integer = &H100
        ''' <summary>
        ''' Declared as Single, unlike the Integer thresholds above, so &amp;HFF converts to 255.0
        ''' here.
        ''' </summary>
        Friend Const FIRMWARE_REV_UTC_SUPPORTED As Single = &HFF
        '---------------------------------------------------------------------------


        Sub New(ByVal myUSBDevice As LibUsbDotNet.Main.UsbRegistry, ByVal serialNumber As List(Of String))
            ' The first serial number selects the USB device, so an empty list throws here. The
            ' list is copied, so later changes to the caller's list do not reach this device.
            Me._Connection = New LibUSBConnection(myUSBDevice, serialNumber(0))
            Me._Description = ""
            Me._Running = False
            Me._acquiring = False
            Me._serialNumber = New List(Of String)
            Dim i As Integer
            ' Every entry is copied in order, duplicates included. Element 0 of SerialNumber is
            ' therefore the same serial number the LibUSBConnection was opened with.
            For Each sn In serialNumber
                _serialNumber.Add(sn)
            Next
            Me._ModelNumber = DI2008.ModelName
        End Sub

        Sub New(ByVal myUSBDevice As LibUsbDotNet.Main.UsbRegistry, ByVal serialNumber As String)
            Try


                Dim readBuffer(1000) As Byte
                ' Failures are logged rather than thrown. A device can therefore be returned with
                ' _Connection still Nothing.
                Me._Connection = New LibUSBConnection(myUSBDevice, serialNumber)
                Me._Description = ""
                Me._Running = False
                Me._acquiring = False
                Me._ModelNumber = DI2008.ModelName
                Me._serialNumber = New List(Of String)
                ' After a successful construction the list holds exactly this one entry. If the
                ' LibUSBConnection constructor throws, the assignments after it are skipped.
                ' _serialNumber then stays Nothing, while _ModelNumber still holds ModelName from
                ' its field initializer.
                Me._serialNumber.Add(serialNumber)


            Catch ex As Exception
                ' logText resolves to the module-level Module1.logText, which SaveToLogFile then
                ' writes. Every handler in this class follows the same assign-then-save pattern.
                ' ex.TargetSite names the method that actually threw, which can be a method inside
                ' the connection class rather than this one.
                logText = "Error in New() " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(Module1.logFileName, Module1.logText)
            End Try
        End Sub

        ''' <summary>
        ''' Assigning a new connection does not clear the cached hardware revision, key or firmware
        ''' revision. Those values keep describing whichever connection answered first, until the
        ''' caches are emptied.
        ''' </summary>
        Public Property Connection As IConnection Implements IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(value As IConnection)
                _Connection = value
            End Set
        End Property

        ''' <summary>
        ''' Always returns False; _Running and _acquiring are not consulted.
        ''' </summary>
        ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
            Get
                Dim running As Boolean
                Return running
            End Get
        End Property

        ReadOnly Property StandaloneSupported As Boolean Implements IDevice.StandaloneSupported
            Get
                ' HardwareRev is a hex string, so Val("&H" & ...) turns "FF" into 255, which meets
                ' the &HFF threshold. An empty revision becomes Val("&H") = 0, so a failed query
                ' reports False. The first read of HardwareRev may query the device.
                If (Val("&H" & Me.HardwareRev) >= HARDWARE_REV_STAND_ALONE_SUPPORTED) Then
                    _StandaloneFlag = True
                Else
                    _StandaloneFlag = False
                End If
                Return _StandaloneFlag
            End Get
        End Property
        ReadOnly Property RecordOnPUSupported As Boolean Implements IDevice.RecordOnPUSupported
            Get
                If (Val("&H" & Me.HardwareRev) >= HARDWARE_REV_RECORD_ON_PU_SUPPORTED) Then
                    _recordOnPUSupportedFlag = True
                Else
                    _recordOnPUSupportedFlag = False
                End If
                Return _recordOnPUSupportedFlag
            End Get
        End Property
        Public ReadOnly Property EthernetSupported As Boolean Implements IDevice.EthernetSupported
            Get
                ' The threshold is &H100 = 256: "FF" (255) reports False and "100" (256) reports
                ' True. The flag is recomputed on every read; the field only keeps the last
                ' answer.
                If (Val("&H" & Me.HardwareRev) >= HARDWARE_REV_ETHERNET_SUPPORTED) Then
                    _ethernetSupportedFlag = True
                Else
                    _ethernetSupportedFlag = False
                End If
                Return _ethernetSupportedFlag
            End Get
        End Property
        ''' <summary>
        ''' Unlike the other *Supported flags, this one is not derived from the hardware revision.
        ''' It defaults to True and changes only when set.
        ''' </summary>
        Public Property SyncSupported As Boolean
            Get
                Return _syncSupportedFlag
            End Get
            Set(value As Boolean)
                _syncSupportedFlag = value
            End Set
        End Property
        ''' <summary>
        ''' The getter returns the live list and the setter stores the caller's list itself, so
        ''' changes made through either reference reach this device. Only the list constructor takes
        ''' a copy.
        ''' </summary>
        Public Property SerialNumber As List(Of String) Implements IDevice.SerialNumber
            Get
                Return _serialNumber
            End Get
            Set(ByVal value As List(Of String))
                _serialNumber = value
            End Set
        End Property
        Public Property Status As Integer Implements IDevice.Status
            Get
                Return _status
            End Get
            Set(ByVal value As Integer)
                _status = value
            End Set
        End Property
        ''' <summary>
        ''' Fetched from the device on first read and cached. Only a non-empty value counts as
        ''' cached, so a failed fetch is retried on every read.
        ''' </summary>
        ReadOnly Property Key As String Implements IDevice.Key
            Get
                If _key = "" Then
                    ' GetKey sends "info 4" through SendCommandWithEcho and asks for 16 reply
                    ' characters. Any non-empty string that comes back is kept for the life of the
                    ' device, with no length or content check.
                    _key = GetKey()
                End If
                Return _key
            End Get
        End Property
        ReadOnly Property ModelNumber As String Implements IDevice.ModelNumber
            Get
                Return Me._ModelNumber
            End Get
        End Property
        ''' <summary>
        ''' Cached in the same way as Key. Assigning a value first skips the device query; assigning
        ''' "" forces a new query on the next read.
        ''' </summary>
        Public Property FirmwareRev As String Implements IDevice.FirmwareRev
            Get
                If _firwareRev = "" Then
                    ' GetFirmwareRev sends "info 2" and turns the two hex digits into hundredths.
                    ' The cached value is therefore the formatted decimal, never the raw reply.
                    _firwareRev = GetFirmwareRev()
                End If
                Return _firwareRev
            End Get
            Set(value As String)
                _firwareRev = value
            End Set
        End Property

        ''' <summary>
        ''' Chooses the overload from the runtime connection type. Any other connection type, or a
        ''' USB or UDP query that fails, leaves the field empty, so the next read asks again.
        ''' </summary>
        ReadOnly Property HardwareRev As String Implements IDevice.HardwareRev
            Get
                If _HardwareRev = "" Then
                    If (TypeOf (Me._Connection) Is LibUSBConnection) Then
                        ' The USB overload opens the connection only if it was closed and closes
                        ' it again afterwards. It leaves the connection in the same open or closed
                        ' state it found it.
                        Me._HardwareRev = Me.GetHardwareRev(DirectCast(Me._Connection, LibUSBConnection))
                    ElseIf (TypeOf (Me._Connection) Is UDPConnection) Then
                        ' The UDP overload sends the "port" message when the connection is closed
                        ' and contains no Disconnect. A later read with an empty cache then finds
                        ' the connection open and skips that message.
                        Me._HardwareRev = Me.GetHardwareRev(DirectCast(Me._Connection, UDPConnection))
                    End If
                End If
                Return Me._HardwareRev
            End Get
        End Property
        Private Property DecimationFactor As Integer Implements IDevice.DecimationFactor
            Get

            End Get
            Set(value As Integer)

            End Set
        End Property
        Private ReadOnly Property sampleIntervalMode As Integer Implements IDevice.sampleIntervalMode
            Get
                Return _sampleIntervalMode
            End Get
        End Property
        Private Property SampleInterval As Double Implements IDevice.SampleInterval
            Get

            End Get
            Set(Value As Double)

            End Set
        End Property

        Private ReadOnly Property BaseClockFrequency As Double Implements IDevice.BaseClockFrequency
            Get

            End Get
        End Property

        Private ReadOnly Property Channels As List(Of Channels.IChannel) Implements IDevice.Channels
            Get

            End Get
        End Property
        Private ReadOnly Property SampleIntervalRange() As Range(Of Double) Implements IDevice.SampleIntervalRange
            Get

            End Get
        End Property

        ''' <summary>
        ''' Sends "info 6" over UDP and disconnects afterwards even when the exchange failed. With a
        ''' non-UDP connection the inner casts fail and are logged. The Disconnect cast then fails,
        ''' and the outer handler sets _status to &amp;H2 and returns "".
        ''' </summary>
        Private Function GetSerialNumber() As String
            Dim response As String = ""
            Dim serialNumber As String = ""
            Try

                ' The command text is also the starting value of response. Len of an ASCII string
                ' equals its byte count, so Write sends the whole command.
                response = "info 6"
                Dim writeBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(response)

                Try
                    ' Connect is called without checking IsConnected. The "info 3" helpers, by
                    ' contrast, first check the state and remember whether they opened the
                    ' connection.
                    DirectCast(Me._Connection, UDPConnection).Connect()
                    DirectCast(Me._Connection, UDPConnection).Write(writeBuffer, 0, Len(response))
                    ' Gives the device a fixed one second to answer before a single read of up to
                    ' 16 bytes.
                    Thread.Sleep(1000)
                    Dim recBuffer(15) As Byte
                    ' A single Read of at most 16 bytes, so a longer reply is cut to 16. byteCount
                    ' limits the decode to the bytes actually received, so no stale buffer
                    ' contents enter the string.
                    Dim byteCount As Integer = DirectCast(Me._Connection, UDPConnection).Read(recBuffer, 0, 16)
                    response = System.Text.Encoding.ASCII.GetString(recBuffer, 0, byteCount)

                    ' The serial number is the 8 characters after "info 6" and a one-character
                    ' separator: "info 6 12345678" yields "12345678". That takes 15 characters
                    ' from the start of the echo. A reply of 12 to 14 characters passes this
                    ' check, but Substring then throws and the inner handler turns it into "".
                    If (Len(response) >= 12) Then
                        Try
                            Dim pos As Integer = response.IndexOf("info 6")
                            response = response.Substring(pos + 7, 8)
                        Catch ex As Exception
                            response = ""
                        End Try
                    Else
                        response = ""
                    End If
                    ' serialNumber is assigned only here, after parsing. Any exception before this
                    ' point therefore leaves the function's result empty.
                    serialNumber = response
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(Module1.logFileName, Module1.logText)
                End Try
                ' Disconnect runs whether or not the exchange succeeded, because the inner handler
                ' absorbs exchange errors. An error from Disconnect itself goes to the outer
                ' handler instead.
                DirectCast(Me._Connection, UDPConnection).Disconnect()
                Return serialNumber

            Catch ex As Exception
                Me._status = &H2
                Return serialNumber
            End Try
        End Function

        ''' <summary>
        ''' Dispatches on the runtime type of _Connection. Any other type, including Nothing,
        ''' returns "" without sending. Errors are logged rather than thrown, so callers see "" on
        ''' failure. returnLength counts the reply characters expected after the echo.
        ''' </summary>
        Public Function SendCommandWithEcho(command As String, returnLength As Integer, timeout As Integer) As String Implements IDevice.SendCommandWithEcho
            Dim returnString As String = ""
            Try

                ' The runtime type picks the overload. The command, expected reply length and
                ' timeout are passed on unchanged, and that overload's result is returned as it
                ' is.
                If (TypeOf (Me._Connection) Is UDPConnection) Then
                    returnString = SendCommandEcho(DirectCast(Me._Connection, UDPConnection), command, returnLength, timeout)
                ElseIf (TypeOf (Me._Connection) Is LibUSBConnection) Then
                    returnString = SendCommandEcho(DirectCast(Me._Connection, LibUSBConnection), command, returnLength, timeout)
                End If

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(Module1.logFileName, Module1.logText)
            End Try
            Return returnString
        End Function
        ''' <summary>
        ''' Writes the command, then reads the echo and the reply in one transfer of command.Length
        ''' + returnLength bytes. For example, "info 3" with returnLength 2 reads 8 bytes. Runs only
        ''' on an open connection; otherwise it returns "" without writing anything.
        ''' </summary>
        Private Function SendCommandWithEcho1(myConnection As LibUSBConnection, command As String, returnLength As Integer, timeout As Integer) As String
            Dim returnString As String = ""
            Dim readBuffer(512) As Byte
            Dim writeBuffer() As Byte
            Dim rspRaw As String = ""
            Dim response As String
            response = command
            Dim echoReturnLength As Integer
            Dim pos As Integer

            ' The read asks for the echo and the reply together. "info 4" with returnLength 16
            ' requests 22 bytes, and "info 2" with returnLength 2 requests 8 bytes.
            echoReturnLength = command.Length + returnLength

            writeBuffer = System.Text.Encoding.ASCII.GetBytes(response)
            Try
                ' A closed connection skips both the write and the read, so this function never
                ' opens a connection itself. The caller has to connect first.
                If DirectCast(Me._Connection, LibUSBConnection).IsConnected Then

                    DirectCast(Me._Connection, LibUSBConnection).Write(writeBuffer, 0, Len(response))

                    ' The read is bounded by echoReturnLength, and readBuffer holds 513 bytes.
                    ' xfLengthEcho limits the decode to the bytes actually transferred.
                    Dim xfLengthEcho As Integer = DirectCast(Me._Connection, LibUSBConnection).Read(readBuffer, 0, echoReturnLength)
                    rspRaw = System.Text.Encoding.ASCII.GetString(readBuffer, 0, xfLengthEcho)
                    If (Len(rspRaw) >= echoReturnLength) Then
                        ' The reply starts one character past the echoed command, which skips the
                        ' separator. For "info 3 0A", IndexOf is 0 and pos is 7, which leaves 2
                        ' characters. If the echo is absent, the result is "".
                        pos = rspRaw.IndexOf(response) + response.Length + 1
                        ' The result length is recomputed as everything after pos. Any extra bytes
                        ' returned after the reply, such as a carriage return, are kept rather
                        ' than dropped.
                        If pos > 0 Then echoReturnLength = rspRaw.Length - pos

                        If rspRaw.IndexOf(response) >= 0 Then returnString = rspRaw.Substring(pos, echoReturnLength) Else returnString = ""
                    Else
                        returnString = ""
                    End If


                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(Module1.logFileName, Module1.logText)
                Dim errorMessage As String = ex.Message
            End Try
            Return returnString
        End Function
        ''' <summary>
        ''' Opens the USB connection only if it was closed, and closes it only in that case. A
        ''' caller that holds the connection open keeps it open. The exchange goes through
        ''' SendCommandWithEcho, which picks the transport from _Connection.
        ''' </summary>
        Private Function GetHardwareRev(ByVal myConnection As LibUSBConnection) As String
            Dim buffer(512) As Byte
            Dim response As String
            response = "info 3"
            Dim writeBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(response)
            Dim alreadyConnected As Boolean = False
            Try
                ' The connection is reached through Me._Connection, not through the argument.
                ' HardwareRev passes that same object, so both name one connection.
                If (DirectCast(Me._Connection, LibUSBConnection).IsConnected = False) Then
                    DirectCast(Me._Connection, LibUSBConnection).Connect()
                Else
                    alreadyConnected = True
                End If
                ' Expects a 2-character reply within 200 ms. Trim, NUL removal and CR removal
                ' leave only the hex digits that the *Supported properties parse.
                response = SendCommandWithEcho(response, 2, 200)
                response = response.Trim()
                response = response.Replace(vbNullChar, "")
                response = response.Replace(vbCr, "")

                ' SendCommandWithEcho logs and absorbs its own errors, so a failed exchange still
                ' reaches this Disconnect. Only the cast, Connect or Disconnect can send control
                ' to the handler below.
                If (alreadyConnected = False) Then
                    DirectCast(Me._Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(Module1.logFileName, Module1.logText)
                ' An empty result leaves HardwareRev's cache empty, so the next read asks the
                ' device again.
                response = ""
            End Try
            Return response
        End Function
        ''' <summary>
        ''' Raw variant: writes "info 3" and reads up to 12 bytes itself instead of going through
        ''' the echo helper.
        ''' </summary>
        Private Function GetHardwareRev3(ByVal myConnection As LibUSBConnection) As String
            Dim buffer(512) As Byte
            Dim response As String
            response = "info 3"
            Dim writeBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(response)
            Dim alreadyConnected As Boolean = False
            Dim readLength As Integer

            Try
                If (DirectCast(Me._Connection, LibUSBConnection).IsConnected = False) Then
                    DirectCast(Me._Connection, LibUSBConnection).Connect()
                Else
                    alreadyConnected = True
                End If

                DirectCast(Me._Connection, LibUSBConnection).Write(writeBuffer, 0, Len(response))

                ' Reads at most 12 bytes. The echo, separator and two digits take 9, which leaves
                ' room for up to 3 trailing characters.
                readLength = DirectCast(Me._Connection, LibUSBConnection).Read(buffer, 0, 12)
                response = System.Text.Encoding.ASCII.GetString(buffer, 0, readLength)

                ' 9 characters is the least that holds the 6-character echo, one separator and the
                ' 2-digit revision at offset 7.
                If (Len(response) >= 9) Then
                    Try
                        Dim pos As Integer = response.IndexOf("info 3")
                        ' For "info 3 2B" followed by a carriage return, IndexOf is 0 and
                        ' Substring(7, 2) yields "2B". The trailing characters fall outside the
                        ' two-character slice, so no trimming is needed.
                        response = response.Substring(pos + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                        SaveToLogFile(Module1.logFileName, Module1.logText)
                        response = ""
                    End Try
                Else
                    response = ""
                End If

                ' Disconnects only when this call opened the connection, in the same way as
                ' GetHardwareRev.
                If (alreadyConnected = False) Then
                    DirectCast(Me._Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(Module1.logFileName, Module1.logText)
                response = ""
            End Try
            Return response
        End Function
        Private Function GetHardwareRev(ByVal myConnection As UDPConnection) As String
            Dim buffer(512) As Byte
            Dim response As String
            response = "info 3"
            Dim writeBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(response)
            ' This overload contains no Disconnect, so a connection it opens stays open after it
            ' returns. Later calls take the already-connected branch and send "info 3" without
            ' repeating the port message.
            Dim alreadyConnected As Boolean = False
            Dim readLength As Integer
            ' A placeholder endpoint. It is replaced by the socket's bound local endpoint once
            ' Connect has run.
            Dim localEndpoint As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)
            Dim receiveBuffer(512) As Byte

            Try
                If (myConnection.IsConnected = False) Then
                    alreadyConnected = False

                    ' A fresh UDP connection targets device port 51235. The local port the OS
                    ' bound is known only after Connect, so the "port N" message that tells the
                    ' device where to reply has to follow Connect.
                    myConnection.Port = 51235

                    myConnection.Connect()
                    ' LocalEndPoint is typed as EndPoint. Assigning it to an IPEndPoint uses VB's
                    ' implicit narrowing conversion, which throws InvalidCastException if the
                    ' bound endpoint is not an IPEndPoint.
                    localEndpoint = myConnection._UDPSocket.Client.LocalEndPoint
                    ' If the OS bound local port 50123, the message sent is "port 50123", which is
                    ' 10 bytes.
                    response = "port " & localEndpoint.Port.ToString
                    writeBuffer = System.Text.Encoding.ASCII.GetBytes(response)
                    myConnection.Write(writeBuffer, 0, Len(response))


                Else
                    alreadyConnected = True
                End If

                Dim timeout As Integer = 200
                Dim sw As New Stopwatch
                ' The stopwatch starts before the write, so the time spent sending counts against
                ' the 200 ms window.
                sw.Restart()
                ' When this call opened the connection, writeBuffer still holds the "port" command
                ' here, so that command is written again. When the connection was already open, it
                ' holds "info 3".
                DirectCast(Me._Connection, UDPConnection).Write(writeBuffer, 0, Len(response))

                Dim bytesAvailable As Integer
                ' Polls Available for up to 200 ms and reads once at least 9 bytes are waiting.
                ' Setting timeout to 0 ends the loop after that read. If nothing arrives in the
                ' window, response is left unchanged.
                While (sw.ElapsedMilliseconds < timeout)
                    bytesAvailable = DirectCast(Me._Connection, UDPConnection).Available
                    ' 9 bytes is the shortest "info 3" reply: the 6-character echo, a separator
                    ' and two hex digits. Fewer waiting bytes are left unread, and polling
                    ' continues until the window ends.
                    If (bytesAvailable >= 9) Then
                        ' Reads exactly the number of bytes reported as available into the
                        ' 513-byte receiveBuffer. Each read reuses the same buffer, so a shorter
                        ' second reply leaves bytes of the first behind it.
                        readLength = DirectCast(Me._Connection, UDPConnection).Read(receiveBuffer, 0, bytesAvailable)
                        ' GetString decodes all 513 bytes of receiveBuffer rather than readLength
                        ' bytes. The string therefore keeps trailing NULs, and its length is 513
                        ' once any packet has been read.
                        response = System.Text.Encoding.ASCII.GetString(receiveBuffer)
                        timeout = 0
                    End If
                End While

                ' "info 3" is sent only after the first wait has ended, and its reply gets its own
                ' fresh 200 ms window.
                response = "info 3"
                writeBuffer = System.Text.Encoding.ASCII.GetBytes(response)
                ' Written through myConnection, which is the same object the reads reach through
                ' Me._Connection when HardwareRev calls this overload.
                myConnection.Write(writeBuffer, 0, Len(response))

                timeout = 200
                sw.Restart()
                While (sw.ElapsedMilliseconds < timeout)
                    bytesAvailable = DirectCast(Me._Connection, UDPConnection).Available
                    If (bytesAvailable >= 9) Then
                        readLength = DirectCast(Me._Connection, UDPConnection).Read(receiveBuffer, 0, bytesAvailable)
                        response = System.Text.Encoding.ASCII.GetString(receiveBuffer)
                        timeout = 0
                    End If
                End While

                ' If no reply arrived, response is still "info 3" (6 characters) and becomes
                ' empty. Otherwise the revision is the two characters at offset 7, after the
                ' 6-character echo and one separator: "info 3 1A" gives "1A".
                If (Len(response) >= 9) Then
                    Try
                        Dim pos As Integer = response.IndexOf("info 3")
                        response = response.Substring(pos + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                        SaveToLogFile(Module1.logFileName, Module1.logText)
                        response = ""
                    End Try
                Else
                    response = ""
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(Module1.logFileName, Module1.logText)
                ' This path returns an empty string, so HardwareRev asks again on the next read.
                response = ""
            End Try
            Return response
        End Function
        ''' <summary>
        ''' A variant of the UDP GetHardwareRev with the same port message and the same parsing. It
        ''' differs in what the first wait polls, in not resetting the timeout before the second
        ''' wait, and in what its handler returns.
        ''' </summary>
        Private Function GetHardwareRev2(ByVal myConnection As UDPConnection) As String
            Dim buffer(512) As Byte
            Dim response As String
            response = "info 3"
            Dim writeBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(response)
            Dim alreadyConnected As Boolean = False
            Dim readLength As Integer
            Dim localEndpoint As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)
            Dim receiveBuffer(512) As Byte

            Try
                If (myConnection.IsConnected = False) Then
                    alreadyConnected = False

                    ' Same device port and port message as GetHardwareRev. The OS-assigned local
                    ' port is known only after Connect, and it is sent to the device right after.
                    myConnection.Port = 51235

                    myConnection.Connect()
                    localEndpoint = myConnection._UDPSocket.Client.LocalEndPoint
                    response = "port " & localEndpoint.Port.ToString
                    writeBuffer = System.Text.Encoding.ASCII.GetBytes(response)
                    myConnection.Write(writeBuffer, 0, Len(response))


                Else
                    alreadyConnected = True
                End If

                Dim timeout As Integer = 200
                Dim sw As New Stopwatch
                sw.Restart()
                ' As in GetHardwareRev, writeBuffer holds the port message when this call opened
                ' the connection, and "info 3" when the connection was already open.
                DirectCast(Me._Connection, UDPConnection).Write(writeBuffer, 0, Len(response))

                Dim bytesAvailable As Integer
                ' This first wait polls _UDPListener.Available but reads from the connection.
                ' _UDPListener is a separate UdpClient created with the device, not the
                ' connection's socket.
                While (sw.ElapsedMilliseconds < timeout)
                    bytesAvailable = Me._UDPListener.Available
                    If (bytesAvailable >= 9) Then
                        readLength = DirectCast(Me._Connection, UDPConnection).Read(receiveBuffer, 0, bytesAvailable)
                        response = System.Text.Encoding.ASCII.GetString(receiveBuffer)
                        timeout = 0
                    End If
                End While

                response = "info 3"
                writeBuffer = System.Text.Encoding.ASCII.GetBytes(response)
                myConnection.Write(writeBuffer, 0, Len(response))

                ' timeout is not reset before this loop. If the first wait read a reply, timeout
                ' is 0, this loop is skipped and response stays "info 3". The loop waits 200 ms
                ' only when the first wait ran out.
                sw.Restart()
                While (sw.ElapsedMilliseconds < timeout)
                    bytesAvailable = DirectCast(Me._Connection, UDPConnection).Available
                    If (bytesAvailable >= 9) Then
                        readLength = DirectCast(Me._Connection, UDPConnection).Read(receiveBuffer, 0, bytesAvailable)
                        response = System.Text.Encoding.ASCII.GetString(receiveBuffer)
                        timeout = 0
                    End If
                End While

                ' When the second wait was skipped, response is still "info 3", only 6 characters,
                ' and the result is "".
                If (Len(response) >= 9) Then
                    Try
                        Dim pos As Integer = response.IndexOf("info 3")
                        response = response.Substring(pos + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                        SaveToLogFile(Module1.logFileName, Module1.logText)
                        response = ""
                    End Try
                Else
                    response = ""
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(Module1.logFileName, Module1.logText)
                ' Unlike the other handlers, this one returns the exception message rather than
                ' "". A caller therefore receives non-empty text on failure.
                response = ex.Message
            End Try
            Return response
        End Function
        ''' <summary>
        ''' The key is 16 characters after the echo, fetched with a 200 ms timeout. Key does not
        ''' cache an empty result, so the next read queries the device again.
        ''' </summary>
        Private Function GetKey() As String
            Dim buffer(512) As Byte
            Dim response As String
            response = "info 4"
            Dim writeBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(response)
            Dim alreadyConnected As Boolean = False

            Try
                ' SendCommandWithEcho logs and absorbs transport errors itself, so a failure
                ' usually arrives here as "" rather than as an exception. Unlike GetHardwareRev
                ' and GetFirmwareRev, this function neither opens the connection nor strips
                ' spaces, NUL or CR characters from the reply.
                response = SendCommandWithEcho(response, 16, 200)
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(Module1.logFileName, Module1.logText)
                Return ""
            End Try
            Return response
        End Function
        ''' <summary>
        ''' Raw USB variant that connects, writes and reads by itself instead of using
        ''' SendCommandWithEcho. It disconnects only if it opened the connection.
        ''' </summary>
        Private Function GetKey1() As String
            Dim buffer(512) As Byte
            Dim response As String
            response = "info 4"
            Dim writeBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(response)
            Dim alreadyConnected As Boolean = False
            Dim readLength As Integer

            Try
                If (DirectCast(Me._Connection, LibUSBConnection).IsConnected = False) Then
                    alreadyConnected = False
                    DirectCast(Me._Connection, LibUSBConnection).Connect()
                Else
                    alreadyConnected = True
                End If
                DirectCast(Me._Connection, LibUSBConnection).Write(writeBuffer, 0, Len(response))
                readLength = DirectCast(Me._Connection, LibUSBConnection).Read(buffer, 0, 5)
                response = System.Text.Encoding.ASCII.GetString(buffer, 0, readLength)

                If (Len(response) >= 24) Then
                    Try
                        Dim pos As Integer = response.IndexOf("info 4")
                        ' The key is the 16 characters from offset 7, after the 6-character echo
                        ' and one separator.
                        response = response.Substring(pos + 7, 16)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                        SaveToLogFile(Module1.logFileName, Module1.logText)
                        response = ""
                    End Try
                Else
                    response = ""
                End If

                ' Closes the connection only when this call opened it. A caller that held it open
                ' keeps it open.
                If (alreadyConnected = False) Then
                    DirectCast(Me._Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(Module1.logFileName, Module1.logText)
                response = ""
            End Try
            Return response
        End Function
        ''' <summary>
        ''' Opens and closes the connection only when it is a closed LibUSBConnection. Any other
        ''' connection is used as it is through SendCommandWithEcho.
        ''' </summary>
        Private Function GetFirmwareRev() As String
            Dim buffer(512) As Byte
            Dim response As String
            response = "info 2"
            Dim writeBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(response)
            Dim alreadyConnected As Boolean = False
            Dim firwareRev2 As Double
            Try
                ' AndAlso stops the cast from running on a non-USB connection. For any other
                ' connection, alreadyConnected is set to True, so the Disconnect below is skipped.
                If (TypeOf (Me._Connection) Is LibUSBConnection) AndAlso (DirectCast(Me._Connection, LibUSBConnection).IsConnected = False) Then
                    DirectCast(Me._Connection, LibUSBConnection).Connect()
                Else
                    alreadyConnected = True
                End If
                ' Asks for two reply characters within 200 ms. The reply is then cleaned in the
                ' same way as the hardware revision, so only the hex digits remain.
                response = SendCommandWithEcho(response, 2, 200)
                response = response.Trim()
                response = response.Replace(vbNullChar, "")
                response = response.Replace(vbCr, "")
                ' The reply is hex hundredths: "6E" is 110, which gives 1.10. An empty or timed-out
                ' reply becomes empty, so FirmwareRev asks again on the next read.
                If response = "timeout" Then response = ""
                If response <> "" Then
                    ' Val reads hex after "&H" and stops at the first character that is not a hex
                    ' digit. "C8" gives 200 and then 2.00, "1Z" gives 1 and then 0.01, and a reply
                    ' with no leading hex digit gives 0.00.
                    firwareRev2 = Val("&H" & response) / 100
                    ' "F2" formats with the current culture, so the decimal separator may be a
                    ' comma.
                    response = firwareRev2.ToString("F2")
                End If

                ' Closes only a USB connection that this call opened, so a held-open connection
                ' stays open.
                If (alreadyConnected = False) Then
                    DirectCast(Me._Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(Module1.logFileName, Module1.logText)
                response = ""
            End Try
            Return response
        End Function
        Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval

        End Function
        Private Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval


        End Function

        Public Property AveragingCounter As Integer Implements IDevice.AveragingCounter
            Get

            End Get
            Set(value As Integer)

            End Set
        End Property
        Public Property BurstRateDivider As Integer
            Get

            End Get
            Set(value As Integer)

            End Set
        End Property

        ''' <summary>
        ''' Bipolar analog input. Raw samples span the signed 16-bit range -32768..32767.
        ''' </summary>
        Private Class DI2008AnalogIn
            Implements Channels.IChannel
            Implements Channels.IAnalogVoltage
            Implements Channels.IIn
            Implements Channels.ISensor
            Private _number As Integer
            Private _dataRange As New Range(Of Double)(-32768, 32767)
            Private _enabled As Boolean = False
            ''' <summary>
            ''' Defaults to 0. The setter stores any value without a range check.
            ''' </summary>
            Private _oversamplingFactor As Double = 0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1
            ''' <summary>
            ''' Holds only this channel's own type, which either constructor adds. SupportedTypes
            ''' hands out copies of it.
            ''' </summary>
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            Private _inputRange As New Range(Of Double)(-10, 10)
            Private _possibleInputRanges As New List(Of Range(Of Double))
            ''' <summary>
            ''' The sensor input and output spans both start at ±10 in volts, so the two match by
            ''' default. Their setters copy bounds into these objects rather than replacing them.
            ''' </summary>
            Private _sensorInputRange As New Range(Of Double)(-10, 10)
            Private _sensorOutputRange As New Range(Of Double)(-10, 10)
            Private _sensorOutputUnits As String = "Volts"
            Private _sensorInputUnits As String = "Volts"
            Private _annotation As String = ""
            ''' <summary>
            ''' Each channel builds its own dictionary. Changing one channel's entries through
            ''' PossibleReportingMethods leaves every other channel's entries untouched.
            ''' </summary>
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {
                {8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}
            }
            Private _units As String = "Volts"
            ''' <summary>
            ''' m starts at 1 and b at 0, and each changes only through its setter. Nothing in this
            ''' class applies them to samples.
            ''' </summary>
            Private _m As Double = 1
            Private _b As Double = 0
            ''' <summary>
            ''' An index into _possibleInputRanges. The InputRangeIndex setter keeps it within 0 to
            ''' Count - 1.
            ''' </summary>
            Private _inputRangeIndex As Integer = 0

            Sub New(ByVal number As Integer)
                Me._number = number
                ' Twelve selectable spans, widest first: index 0 is ±50 and index 11 is ±0.01.
                ' InputRangeIndex indexes this order, so inserting or reordering entries changes
                ' what stored indices mean.
                Me._possibleInputRanges.Add(New Range(Of Double)(-50, 50))
                Me._possibleInputRanges.Add(New Range(Of Double)(-25, 25))
                Me._possibleInputRanges.Add(New Range(Of Double)(-10, 10))
                Me._possibleInputRanges.Add(New Range(Of Double)(-5, 5))
                Me._possibleInputRanges.Add(New Range(Of Double)(-2.5, 2.5))
                Me._possibleInputRanges.Add(New Range(Of Double)(-1, 1))
                Me._possibleInputRanges.Add(New Range(Of Double)(-0.5, 0.5))
                Me._possibleInputRanges.Add(New Range(Of Double)(-0.25, 0.25))
                Me._possibleInputRanges.Add(New Range(Of Double)(-0.1, 0.1))
                Me._possibleInputRanges.Add(New Range(Of Double)(-0.05, 0.05))
                Me._possibleInputRanges.Add(New Range(Of Double)(-0.025, 0.025))
                Me._possibleInputRanges.Add(New Range(Of Double)(-0.01, 0.01))
                Me._supportedTypes.Add(GetType(DI2008AnalogIn))
                ' ElementAt(1) relies on the dictionary enumerating in initializer order and
                ' selects key 0, "Average/CIC". Reordering the initializer changes the default
                ' method.
                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
            End Sub
            Sub New()
                ' Number reads _number, which is still 0 at this point, so this channel is
                ' numbered 0.
                Me._number = Me.Number
                ' The same twelve spans in the same order as the numbered constructor. The two
                ' lists have to stay identical for a given InputRangeIndex to mean the same span
                ' however the channel was built.
                Me._possibleInputRanges.Add(New Range(Of Double)(-50, 50))
                Me._possibleInputRanges.Add(New Range(Of Double)(-25, 25))
                Me._possibleInputRanges.Add(New Range(Of Double)(-10, 10))
                Me._possibleInputRanges.Add(New Range(Of Double)(-5, 5))
                Me._possibleInputRanges.Add(New Range(Of Double)(-2.5, 2.5))
                Me._possibleInputRanges.Add(New Range(Of Double)(-1, 1))
                Me._possibleInputRanges.Add(New Range(Of Double)(-0.5, 0.5))
                Me._possibleInputRanges.Add(New Range(Of Double)(-0.25, 0.25))
                Me._possibleInputRanges.Add(New Range(Of Double)(-0.1, 0.1))
                Me._possibleInputRanges.Add(New Range(Of Double)(-0.05, 0.05))
                Me._possibleInputRanges.Add(New Range(Of Double)(-0.025, 0.025))
                Me._possibleInputRanges.Add(New Range(Of Double)(-0.01, 0.01))
                Me._supportedTypes.Add(GetType(DI2008AnalogIn))
                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
            End Sub
            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize

            End Function

            ''' <summary>
            ''' Returns the live Range object. A caller that changes its bounds changes this
            ''' channel's data range.
            ''' </summary>
            ReadOnly Property DataRange As Range(Of Double) Implements Channels.IChannel.DataRange
                Get
                    Return Me._dataRange
                End Get
            End Property
            Public Property Enabled As Boolean Implements Channels.IChannel.Enabled
                Get
                    Return Me._enabled
                End Get
                Set(value As Boolean)
                    Me._enabled = value
                End Set
            End Property
            ReadOnly Property Number As Integer Implements Channels.IChannel.Number
                Get
                    Return Me._number
                End Get
            End Property
            Public Property OversamplingFactor As Double Implements Channels.IChannel.OversamplingFactor
                Get
                    Return Me._oversamplingFactor
                End Get
                Set(value As Double)
                    Me._oversamplingFactor = value
                End Set
            End Property
            ''' <summary>
            ''' Any key and name pair is accepted. It is not checked against
            ''' PossibleReportingMethods, so a pair absent from that dictionary can be stored.
            ''' </summary>
            Public Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements Channels.IChannel.OversamplingMethod
                Get
                    Return Me._oversamplingMethod
                End Get
                Set(value As KeyValuePair(Of Integer, String))
                    Me._oversamplingMethod = value
                End Set
            End Property
            Public Property Annotation As String Implements Channels.IChannel.Annotation
                Get
                    Return Me._annotation
                End Get
                Set(value As String)
                    Me._annotation = value
                End Set
            End Property
            Public Property Units As String Implements Channels.IChannel.Units
                Get
                    Return Me._units
                End Get
                Set(value As String)
                    ' Units is limited to 5 characters, so "Celsius" is stored as "Celsi".
                    ' Assigning Nothing throws, because Count is called on the value.
                    If (value.Count > 5) Then
                        ' Substring(0, 5) keeps the first five characters. A value of five
                        ' characters or fewer is stored unchanged, including "".
                        Dim subStr As String = value.Substring(0, 5)
                        Me._units = subStr
                    Else
                        Me._units = value
                    End If
                End Set
            End Property
            ReadOnly Property SupportedTypes As List(Of Type) Implements Channels.IChannel.SupportedTypes
                Get
                    ' Returns a copy, so callers cannot change the channel's own list.
                    ' PossibleInputRanges and PossibleReportingMethods return the live collections
                    ' instead.
                    Dim typesClone As New List(Of Type)(Me._supportedTypes)
                    Return typesClone
                End Get
            End Property
            ReadOnly Property Available As Integer Implements Channels.IIn.Available
                Get
                    ' The Boolean field is converted to Integer, so True is returned as -1, not 1.
                    Return Me._available
                End Get
            End Property
            Public Property InputRangeIndex As Integer Implements Channels.IIn.InputRangeIndex
                Get
                    Return Me._inputRangeIndex
                End Get
                Set(ByVal value As Integer)
                    ' An out-of-range index is ignored and the previous index is kept. The index
                    ' is stored apart from InputRange, and setting one does not update the other:
                    ' index 0 is ±50 while InputRange starts at ±10.
                    If (value >= 0) And (value < PossibleInputRanges.Count) Then
                        Me._inputRangeIndex = value
                    End If
                End Set
            End Property
            Public Property InputRange As Range(Of Double) Implements Channels.IIn.InputRange
                Get
                    Return Me._inputRange
                End Get
                Set(value As Range(Of Double))
                    ' Copies the bounds into the existing object instead of replacing it, so
                    ' references already handed out see the new span. Assigning Nothing throws.
                    Me._inputRange.Maximum = value.Maximum
                    Me._inputRange.Minimum = value.Minimum
                End Set
            End Property
            ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements Channels.IIn.PossibleInputRanges
                Get
                    ' Returns the live list. Adding or removing entries changes which values
                    ' InputRangeIndex accepts, because its setter compares against this list's
                    ' Count.
                    Return Me._possibleInputRanges
                End Get
            End Property
            ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements Channels.IIn.PossibleReportingMethods
                Get
                    ' Returns the live dictionary. The default OversamplingMethod was copied out
                    ' of it in the constructor and does not follow later changes to it.
                    Return Me._possibleOversamplingModes
                End Get
            End Property
            Public Property SensorInputRange As Range(Of Double) Implements Channels.ISensor.SensorInputRange
                Get
                    Return Me._sensorInputRange
                End Get
                Set(value As Range(Of Double))
                    ' Copies the bounds in, like InputRange does, so references handed out earlier
                    ' see the new span. Assigning Nothing throws.
                    Me._sensorInputRange.Maximum = value.Maximum
                    Me._sensorInputRange.Minimum = value.Minimum
                End Set
            End Property

            Property SensorOutputRange As Range(Of Double) Implements Channels.ISensor.SensorOutputRange
                Get
                    Return Me._sensorOutputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    Me._sensorOutputRange.Maximum = value.Maximum
                    Me._sensorOutputRange.Minimum = value.Minimum
                End Set
            End Property

            Public Property SensorOutputUnits As String Implements Channels.ISensor.SensorOutputUnits
                Get
                    Return Me._sensorOutputUnits
                End Get
                Set(ByVal value As String)
                    ' Stored without the 5-character limit that Units applies.
                    Me._sensorOutputUnits = value
                End Set
            End Property

            Public Property SensorUnits As String Implements Channels.ISensor.SensorUnits
                Get
                    Return Me._sensorInputUnits
                End Get
                Set(ByVal value As String)
                    Me._sensorInputUnits = value
                End Set
            End Property
            Public Property m As Double Implements Channels.ISensor.m
                Get
                    Return Me._m
                End Get
                Set(value As Double)
                    Me._m = value
                End Set
            End Property
            Public Property b As Double Implements Channels.ISensor.b
                Get
                    Return Me._b
                End Get
                Set(value As Double)
                    Me._b = value
                End Set
            End Property
            Public Property unipolarFlag As Boolean Implements Channels.IAnalogVoltage.unipolarFlag
                Get
                    ' Always False; the setter ignores its value.
                    Return False
                End Get
                Set(ByVal value As Boolean)

                End Set
            End Property
        End Class
        ''' <summary>
        ''' Digital input with values 0..32767 on ports 0..6. InputRangeIndex is always 0 and Units
        ''' ignores assignments.
        ''' </summary>
        Private Class DI2008DigitalIn
            Implements Channels.IChannel
            Implements Channels.IDigital
            Implements Channels.IIn
            Private _number As Integer
            ''' <summary>
            ''' Returned by DataRange as a live object. It has the same 0..32767 span as the single
            ''' possible input range.
            ''' </summary>
            Private _priberoRange As New Range(Of Double)(0, 32767)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            Private _inputRange As New Range(Of Double)(0, 32767)
            Private _possibleInputRanges As New List(Of Range(Of Double))
            ''' <summary>
            ''' Both constructors set this to 0. This is the only channel class in this file whose
            ''' Direction setter stores the value it is given.
            ''' </summary>
            Private _iODirection As Integer = 0
            Private _annotation As String = ""
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {
                {8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}
            }
            Private _units As String = ""
            Private _ports As New Range(Of Integer)(0, 6)

            Sub New(ByVal number As Integer)
                Me._number = number
                ' A single possible range, which matches InputRangeIndex always reporting 0.
                Me._possibleInputRanges.Add(New Range(Of Double)(0, 32767))
                Me._supportedTypes.Add(GetType(DI2008DigitalIn))
                Me._iODirection = 0
                ' Relies on the initializer's order, as the analog channel does: ElementAt(1)
                ' selects key 0, "Average/CIC".
                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
            End Sub
            ''' <summary>
            ''' number is not set here, so the channel is numbered 0.
            ''' </summary>
            Sub New()
                Me._possibleInputRanges.Add(New Range(Of Double)(0, 32767))
                Me._supportedTypes.Add(GetType(DI2008DigitalIn))
                Me._iODirection = 0
                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
            End Sub
            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize

            End Function

            ReadOnly Property DataRange As Range(Of Double) Implements Channels.IChannel.DataRange
                Get
                    Return Me._priberoRange
                End Get
            End Property
            Public Property Enabled As Boolean Implements Channels.IChannel.Enabled
                Get
                    Return Me._enabled
                End Get
                Set(value As Boolean)
                    Me._enabled = value
                End Set
            End Property
            ReadOnly Property Number As Integer Implements Channels.IChannel.Number
                Get
                    Return Me._number
                End Get
            End Property
            Public Property OversamplingFactor As Double Implements Channels.IChannel.OversamplingFactor
                Get
                    Return Me._oversamplingFactor
                End Get
                Set(value As Double)
                    Me._oversamplingFactor = value
                End Set
            End Property
            Public Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements Channels.IChannel.OversamplingMethod
                Get
                    Return Me._oversamplingMethod
                End Get
                Set(value As KeyValuePair(Of Integer, String))
                    Me._oversamplingMethod = value
                End Set
            End Property
            Public Property Annotation As String Implements Channels.IChannel.Annotation
                Get
                    Return Me._annotation
                End Get
                Set(value As String)
                    Me._annotation = value
                End Set
            End Property
            Public Property Units As String Implements Channels.IChannel.Units
                Get
                    Return Me._units
                End Get
                Set(value As String)

                End Set
            End Property
            ReadOnly Property SupportedTypes As List(Of Type) Implements Channels.IChannel.SupportedTypes
                Get
                    Dim typesClone As New List(Of Type)(Me._supportedTypes)
                    Return typesClone
                End Get
            End Property
            ''' <summary>
            ''' Stores any integer without a check, so values other than 0 are kept as given.
            ''' </summary>
            Public Property Direction As Integer Implements Channels.IDigital.Direction
                Get
                    Return Me._iODirection
                End Get
                Set(value As Integer)
                    Me._iODirection = value
                End Set
            End Property
            ReadOnly Property Available As Integer Implements Channels.IIn.Available
                Get
                    ' Uses the same Boolean-to-Integer conversion as the analog channel, so True
                    ' is returned as -1.
                    Return Me._available
                End Get
            End Property
            Public Property InputRangeIndex As Integer Implements Channels.IIn.InputRangeIndex
                Get
                    Return 0
                End Get
                Set(ByVal value As Integer)

                End Set
            End Property
            Public Property InputRange As Range(Of Double) Implements Channels.IIn.InputRange
                Get
                    Return Me._inputRange
                End Get
                Set(value As Range(Of Double))
                    ' Copies the bounds into the existing object, so earlier references see the
                    ' change. Assigning Nothing throws.
                    Me._inputRange.Maximum = value.Maximum
                    Me._inputRange.Minimum = value.Minimum
                End Set
            End Property
            ''' <summary>
            ''' Replaces the Range object itself, unlike InputRange, which copies bounds into the
            ''' existing one.
            ''' </summary>
            Public Property Ports As Range(Of Integer) Implements Channels.IDigital.Ports
                Get
                    Return Me._ports
                End Get
                Set(value As Range(Of Integer))
                    Me._ports = value
                End Set
            End Property
            ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements Channels.IIn.PossibleInputRanges
                Get
                    Return Me._possibleInputRanges
                End Get
            End Property
            ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements Channels.IIn.PossibleReportingMethods
                Get
                    Return Me._possibleOversamplingModes
                End Get
            End Property
        End Class
        ''' <summary>
        ''' Counter input over the unsigned 16-bit span 0..65535, on port 3 only. Direction,
        ''' InputRange and Units ignore assignments.
        ''' </summary>
        Private Class DI2008CounterIn
            Implements Channels.IChannel
            Implements Channels.IDigital
            Implements Channels.IIn
            Implements Channels.ICounter
            Private _number As Integer
            ''' <summary>
            ''' The unsigned 16-bit span. DataRange returns this live object.
            ''' </summary>
            Private _dataRange As New Range(Of Double)(0, 65535)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            Private _inputRange As New Range(Of Double)(0, 65535)
            Private _possibleInputRanges As New List(Of Range(Of Double))
            ''' <summary>
            ''' Has no initializer, and both constructors set it to 0. The Direction setter discards
            ''' assignments, so it stays 0.
            ''' </summary>
            Private _iODirection As Integer
            Private _annotation As String = ""
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {
                {8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}
            }
            Private _units As String = ""
            ''' <summary>
            ''' A single-port range fixed at 3. The Ports setter can still replace it with another
            ''' Range object.
            ''' </summary>
            Private _ports As New Range(Of Integer)(3, 3)

            Sub New(ByVal number As Integer)
                Me._number = number
                Me._possibleInputRanges.Add(New Range(Of Double)(0, 65535))
                Me._supportedTypes.Add(GetType(DI2008CounterIn))
                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
                Me._iODirection = 0
            End Sub
            ''' <summary>
            ''' _number is not assigned, so a channel built this way is numbered 0.
            ''' </summary>
            Sub New()
                Me._possibleInputRanges.Add(New Range(Of Double)(0, 65535))
                Me._supportedTypes.Add(GetType(DI2008CounterIn))
                Me._iODirection = 0
                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
            End Sub
            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize

            End Function

            ReadOnly Property DataRange As Range(Of Double) Implements Channels.IChannel.DataRange
                Get
                    Return Me._dataRange
                End Get
            End Property
            Public Property Enabled As Boolean Implements Channels.IChannel.Enabled
                Get
                    Return Me._enabled
                End Get
                Set(value As Boolean)
                    Me._enabled = value
                End Set
            End Property
            ReadOnly Property Number As Integer Implements Channels.IChannel.Number
                Get
                    Return Me._number
                End Get
            End Property
            Public Property OversamplingFactor As Double Implements Channels.IChannel.OversamplingFactor
                Get
                    Return Me._oversamplingFactor
                End Get
                Set(value As Double)
                    Me._oversamplingFactor = value
                End Set
            End Property
            Public Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements Channels.IChannel.OversamplingMethod
                Get
                    Return Me._oversamplingMethod
                End Get
                Set(value As KeyValuePair(Of Integer, String))
                    Me._oversamplingMethod = value
                End Set
            End Property
            Public Property Annotation As String Implements Channels.IChannel.Annotation
                Get
                    Return Me._annotation
                End Get
                Set(value As String)
                    Me._annotation = value
                End Set
            End Property
            Public Property Units As String Implements Channels.IChannel.Units
                Get
                    Return Me._units
                End Get
                Set(value As String)

                End Set
            End Property
            ReadOnly Property SupportedTypes As List(Of Type) Implements Channels.IChannel.SupportedTypes
                Get
                    Dim typesClone As New List(Of Type)(Me._supportedTypes)
                    Return typesClone
                End Get
            End Property
            Public Property Direction As Integer Implements Channels.IDigital.Direction
                Get
                    Return Me._iODirection
                End Get
                Set(value As Integer)

                End Set
            End Property
            ReadOnly Property Available As Integer Implements Channels.IIn.Available
                Get
                    Return Me._available
                End Get
            End Property
            Public Property InputRangeIndex As Integer Implements Channels.IIn.InputRangeIndex
                Get
                    Return 0
                End Get
                Set(ByVal value As Integer)

                End Set
            End Property
            Public Property InputRange As Range(Of Double) Implements Channels.IIn.InputRange
                Get
                    Return Me._inputRange
                End Get
                Set(value As Range(Of Double))

                End Set
            End Property
            Public Property Ports As Range(Of Integer) Implements Channels.IDigital.Ports
                Get
                    Return Me._ports
                End Get
                Set(value As Range(Of Integer))
                    Me._ports = value
                End Set
            End Property
            ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements Channels.IIn.PossibleInputRanges
                Get
                    Return Me._possibleInputRanges
                End Get
            End Property
            ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements Channels.IIn.PossibleReportingMethods
                Get
                    Return Me._possibleOversamplingModes
                End Get
            End Property
            Public Sub Reset() Implements Channels.ICounter.Reset
            End Sub
        End Class
        ''' <summary>
        ''' Frequency input in Hz on port 2. Rate defaults to 10000.
        ''' </summary>
        Private Class DI2008FrequencyIn
            Implements Channels.IChannel
            Implements Channels.IIn
            Implements Channels.IFrequency
            Implements Channels.IDigital
            Private _number As Integer
            ''' <summary>
            ''' DataRange reports 0..65535, while the widest of the possible frequency ranges is
            ''' 0..50000.
            ''' </summary>
            Private _dataRange As New Range(Of Double)(0, 65535)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            ''' <summary>
            ''' Starts at 0..65535. InputRangeIndex always reports 0, which names the 0..50000
            ''' entry, and neither value follows the other.
            ''' </summary>
            Private _inputRange As New Range(Of Double)(0, 65535)
            Private _iODirection As Integer
            Private _rate As Double = 10000
            Private _possibleFrequencyRanges As New List(Of Range(Of Double))
            Private _annotation As String = ""
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {
            {8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}
        }
            ''' <summary>
            ''' Stays "Hz", because the Units setter discards assignments.
            ''' </summary>
            Private _units As String = "Hz"
            Private _ports As New Range(Of Integer)(2, 2)

            Sub New(ByVal number As Integer)
                Me._number = number
                ' Twelve spans, from 0..50000 down to 0..10. PossibleInputRanges and
                ' SupportedFrequencyRanges return this same list, so a change made through one
                ' shows in the other.
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 50000))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 20000))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 10000))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 5000))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 2000))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 1000))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 500))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 200))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 100))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 50))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 20))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 10))

                Me._supportedTypes.Add(GetType(DI2008FrequencyIn))
                Me._iODirection = 0
                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
            End Sub
            ''' <summary>
            ''' _number is not assigned, so a channel built this way is numbered 0. Its frequency
            ''' list is identical to the numbered constructor's.
            ''' </summary>
            Sub New()
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 50000))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 20000))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 10000))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 5000))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 2000))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 1000))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 500))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 200))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 100))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 50))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 20))
                Me._possibleFrequencyRanges.Add(New Range(Of Double)(0, 10))

                Me._supportedTypes.Add(GetType(DI2008FrequencyIn))
                Me._iODirection = 0
                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
            End Sub
            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize

            End Function

            ReadOnly Property DataRange As Range(Of Double) Implements Channels.IChannel.DataRange
                Get
                    Return Me._dataRange
                End Get
            End Property
            Public Property Enabled As Boolean Implements Channels.IChannel.Enabled
                Get
                    Return Me._enabled
                End Get
                Set(value As Boolean)
                    Me._enabled = value
                End Set
            End Property
            ReadOnly Property Number As Integer Implements Channels.IChannel.Number
                Get
                    Return Me._number
                End Get
            End Property
            Public Property OversamplingFactor As Double Implements Channels.IChannel.OversamplingFactor
                Get
                    Return Me._oversamplingFactor
                End Get
                Set(value As Double)
                    Me._oversamplingFactor = value
                End Set
            End Property
            Public Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements Channels.IChannel.OversamplingMethod
                Get
                    Return Me._oversamplingMethod
                End Get
                Set(value As KeyValuePair(Of Integer, String))
                    Me._oversamplingMethod = value
                End Set
            End Property
            Public Property Annotation As String Implements Channels.IChannel.Annotation
                Get
                    Return Me._annotation
                End Get
                Set(value As String)
                    Me._annotation = value
                End Set
            End Property
            Public Property Units As String Implements Channels.IChannel.Units
                Get
                    Return Me._units
                End Get
                Set(value As String)

                End Set
            End Property
            ReadOnly Property SupportedTypes As List(Of Type) Implements Channels.IChannel.SupportedTypes
                Get
                    Dim typesClone As New List(Of Type)(Me._supportedTypes)
                    Return typesClone
                End Get
            End Property
            Public Property Direction As Integer Implements Channels.IDigital.Direction
                Get
                    Return Me._iODirection
                End Get
                Set(value As Integer)

                End Set
            End Property
            ''' <summary>
            ''' Uses the same Boolean-to-Integer conversion as the other channels, so True is
            ''' returned as -1.
            ''' </summary>
            ReadOnly Property Available As Integer Implements Channels.IIn.Available
                Get
                    Return Me._available
                End Get
            End Property
            Public Property InputRangeIndex As Integer Implements Channels.IIn.InputRangeIndex
                Get
                    Return 0
                End Get
                Set(ByVal value As Integer)

                End Set
            End Property
            Public Property InputRange As Range(Of Double) Implements Channels.IIn.InputRange
                Get
                    Return Me._inputRange
                End Get
                Set(value As Range(Of Double))
                    ' Unlike the counter channel, which discards assignments, this setter copies
                    ' the new bounds into the existing object. Assigning Nothing throws.
                    Me._inputRange.Maximum = value.Maximum
                    Me._inputRange.Minimum = value.Minimum
                End Set
            End Property
            Public Property Ports As Range(Of Integer) Implements Channels.IDigital.Ports
                Get
                    Return Me._ports
                End Get
                Set(value As Range(Of Integer))
                    Me._ports = value
                End Set
            End Property
            ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements Channels.IIn.PossibleInputRanges
                Get
                    Return Me._possibleFrequencyRanges
                End Get
            End Property
            ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements Channels.IIn.PossibleReportingMethods
                Get
                    Return Me._possibleOversamplingModes
                End Get
            End Property
            ''' <summary>
            ''' Stores any value. It is not checked against SupportedFrequencyRanges, so a rate
            ''' outside every listed span is kept.
            ''' </summary>
            Public Property Rate As Double Implements Channels.IFrequency.Rate
                Get
                    Return Me._rate
                End Get
                Set(value As Double)
                    Me._rate = value
                End Set
            End Property
            ReadOnly Property SupportedFrequencyRanges As List(Of Range(Of Double)) Implements Channels.IFrequency.SupportedFrequencyRanges
                Get
                    Return Me._possibleFrequencyRanges
                End Get
            End Property
        End Class

    End Class
End Namespace
