' Models one DI-2104 acquisition unit reached over a LibUsbDotNet USB connection or a UDP
' connection, holding its six input channels, its sample-interval counters and its storage,
' trigger and timed-storage settings. Either constructor wraps the USB registry entry in a
' LibUSBConnection, copies the serial numbers and builds channels numbered 0 to 5: four analog
' inputs, then one digital input, then one frequency input. Device facts are read by writing short
' ASCII commands such as "info 3", "info 4" and "info 6" and cutting the answer out of the text
' that follows the echoed command; hardware revision and key are fetched on first use and cached.
' The sample interval is burst-rate divider × decimation × averaging divided by the 60 MHz base
' clock, and SetSampleInterval chooses those three counters through FindClosestInterval under
' throughput limits. Revision-gated properties read HardwareRev, so reading them can open and
' close the connection.
Option Strict Off
Option Explicit On

Imports System.Net
Imports System.Net.Sockets

Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.Pribero.Storage
Imports WindowsApplication1.Pribero.Connections

Namespace Pribero.Devices

#Region "DI2104 Class"
''' <summary>
''' Device, storage, trigger and timed-storage interfaces are all implemented on this one object, so
''' the trigger and storage settings are plain fields of the device itself rather than separate
''' objects.
''' </summary>
Public Class DI2104
    Implements IDevice
    Implements Pribero.Storage.IStorage
    Implements Pribero.Trigger.ITrigger
    Implements ITimedStorage
    '*********************************************************************************************
    ' Constants
    '*********************************************************************************************
    Friend Const ModelName As String = "DI-2104"
    ''' <summary>
    ''' Every interval in this class is a tick count divided by this 60 MHz clock: 60000 ticks are
    ''' 0.001 s, and the largest searched product 3000 × 512 × 40000 = 6.144E+10 ticks is 1024 s.
    ''' </summary>
    Friend Const BASE_CLOCK_FREQUENCY As Double = 60000000.0#

    ''' <summary>
    ''' Burst-rate divider bounds walked by the interval searches; with one analog channel, 60E6 /
    ''' 375 = 160000 samples per second, exactly MAX_THROUGHPUT.
    ''' </summary>
    Friend Const MAX_BURST_COUNTER As Integer = 3000
    Friend Const MIN_BURST_COUNTER As Integer = 375
    ''' <summary>
    ''' Decimation bounds; the DecimationFactor setter clamps at the maximum and the search loops
    ''' never go past 512.
    ''' </summary>
    Friend Const MAX_DEC_VALUE As Integer = 512
    Friend Const MIN_DEC_VALUE As Integer = 1
    ''' <summary>
    ''' Averaging bounds for the interval search; 3000 × 512 × 40000 ticks is the cap above which
    ''' the searches return -5.
    ''' </summary>
    Friend Const MAX_DECA_VALUE As Integer = 40000
    Friend Const MIN_DECA_VALUE As Integer = 1
    ''' <summary>
    ''' Total samples per second over the enabled channels; SetSampleInterval refuses a request
    ''' whose channel count divided by the interval exceeds it, and MaxThroughput reports it while
    ''' the frequency channel is off.
    ''' </summary>
    Friend Const MAX_THROUGHPUT As Double = 160000.0
    ''' <summary>
    ''' Limit that MaxThroughput reports while the frequency channel, at index 5, is enabled.
    ''' </summary>
    Friend Const MAX_THROUGHPUT_WITH_RATE As Double = 40000.0
    ''' <summary>
    ''' Lower burst-divider bound FindClosestInterval switches to once a frequency channel is
    ''' enabled; since the upper bound is also 3000, its burst search shrinks to that single value.
    ''' </summary>
    Friend Const MIN_BURST_COUNTER_WITH_RATE As Integer = 3000
    ''' <summary>
    ''' Same value as MAX_DEC_VALUE; FindClosestInterval2 and FindClosestInterval4 start their
    ''' decimation loops here and count down to 1.
    ''' </summary>
    Friend Const _maxDecimationFactor As Integer = 512

    ''' <summary>
    ''' Revision thresholds are compared with HardwareRev parsed as hexadecimal: 78 is &amp;H4E, so
    ''' revision "4E" and above report stand-alone support.
    ''' </summary>
    Friend Const HARDWARE_REV_STAND_ALONE_SUPPORTED As Integer = 78
    ''' <summary>
    ''' Record-on-power-up needs revision "FF" (255). The channel classes also And their Byte setter
    ''' values with this constant; a Byte already fits in eight bits, so the mask leaves it
    ''' unchanged.
    ''' </summary>
    Friend Const HARDWARE_REV_RECORD_ON_PU_SUPPORTED As Integer = &HFF
    ''' <summary>
    ''' &amp;H100 is 256, a three-digit hexadecimal revision; EthernetSupported compares the parsed
    ''' revision against it over USB.
    ''' </summary>
    Friend Const HARDWARE_REV_ETHERNET_SUPPORTED As Integer = &H100

    ''' <summary>
    ''' LocaltimeSupported compares FirmwareRev, converted with CDbl, against this Single value.
    ''' </summary>
    Friend Const FIRMWARE_REV_UTC_SUPPORTED As Single = 1.39!

    ''' <summary>
    ''' Accepted values for the BurstRateDivider setter; the constructors set it to 375..65535,
    ''' wider than the 375..3000 that the interval searches try.
    ''' </summary>
    Friend _burstRateDividerRange As New Range(Of Integer)
    Private _Description As String
    ''' <summary>
    ''' Set False by the constructors and reported by IsRunning.
    ''' </summary>
    Private _Running As Boolean

    ''' <summary>
    ''' Builds a device from a list of serial numbers; only the first entry is used for the
    ''' connection, and an empty list makes serialNumber(0) throw ArgumentOutOfRangeException before
    ''' any field below is set.
    ''' </summary>
    Public Sub New(ByVal myUSBDevice As LibUsbDotNet.Main.UsbRegistry, ByVal serialNumber As List(Of String))
        _Connection = New LibUSBConnection(myUSBDevice, serialNumber(0))
        _Description = ""
        _Running = False
        _acquiring = False
        _serialNumber = New List(Of String)
        ' Timed storage starts and ends at construction time, with daily and timed recording
        ' switched off until a caller sets them.
        _startDateTime = Now
        _endDateTime = Now
        _dailyRecordFlag = False
        _timedStorageFlag = False
        _UTCFlag = True

        ' The serial numbers are copied item by item into a fresh list, so later changes to the
        ' caller's list do not reach SerialNumber.
        Me._serialNumber = New List(Of String)
        For Each item In serialNumber
            _serialNumber.Add(item)
        Next
        _ModelNumber = DI2104.ModelName
        ' The analog range 0..3 decides how many analog channels the loop below creates.
        _analogChannelsRange = New Range(Of Integer)(0, 3)
        _digitalChannelsRange = New Range(Of Integer)(0, 2)
        _rateChannelsRange = New Range(Of Integer)(1, 1)
        ' Divider range used by the BurstRateDivider setter to accept or drop values.
        _burstRateDividerRange = New Range(Of Integer)(DI2104.MIN_BURST_COUNTER, 65535)
        Dim channelCounter As Integer
        ' When the loop finishes, channelCounter is one past the maximum, 4, so the digital
        ' channel is numbered 4 and the frequency channel 5; that places the frequency channel at
        ' index 5 of _Channels, which MaxThroughput reads.
        For channelCounter = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
            Dim myChannel As Pribero.Channels.IChannel = New DI2104AnalogIn(channelCounter)
            _Channels.Add(myChannel)
        Next
        Dim myChannel1 As Channels.IChannel = New DI2104DigitalIn(channelCounter)
        _Channels.Add(myChannel1)
        channelCounter += 1
        myChannel1 = New DI2104FrequencyIn(channelCounter)
        _Channels.Add(myChannel1)
        channelCounter += 1
        ' HYSTERESIS_VALUES is an instance field whose initializer has already run before this
        ' body; only its values, not its keys, go into the list, in the dictionary's enumeration
        ' order.
        _possibleHysteresisValues.Clear()
        For Each pair In HYSTERESIS_VALUES
            _possibleHysteresisValues.Add(pair.Value)
        Next
    End Sub
    ''' <summary>
    ''' Same setup for a single serial number; unlike the list form it also sets _UTCSupportFlag to
    ''' False explicitly.
    ''' </summary>
    Public Sub New(ByVal myUSBDevice As LibUsbDotNet.Main.UsbRegistry, ByVal serialNumber As String)
        _Connection = New LibUSBConnection(myUSBDevice, serialNumber)
        _Description = ""
        _Running = False
        _acquiring = False
        _serialNumber = New List(Of String)
        _startDateTime = Now
        _endDateTime = Now
        _dailyRecordFlag = False
        _timedStorageFlag = False
        _UTCSupportFlag = False
        _UTCFlag = True

        Me._serialNumber = New List(Of String)
        ' The one serial number becomes the only entry of SerialNumber.
        _serialNumber.Add(serialNumber)

        _ModelNumber = DI2104.ModelName
        _analogChannelsRange = New Range(Of Integer)(0, 3)
        _digitalChannelsRange = New Range(Of Integer)(0, 2)
        _rateChannelsRange = New Range(Of Integer)(1, 1)
        _burstRateDividerRange = New Range(Of Integer)(DI2104.MIN_BURST_COUNTER, 65535)
        Dim channelCounter As Integer
        Dim myChannel As Pribero.Channels.IChannel
        ' As in the list constructor, channelCounter ends at 4, numbering the digital channel 4
        ' and the frequency channel 5.
        For channelCounter = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
            myChannel = New DI2104AnalogIn(channelCounter)
            _Channels.Add(myChannel)
        Next
        Dim myChannel1 As Channels.IChannel = New DI2104DigitalIn(channelCounter)
        _Channels.Add(myChannel1)
        channelCounter += 1
        myChannel1 = New DI2104FrequencyIn(channelCounter)
        _Channels.Add(myChannel1)
        channelCounter += 1
        ' Hysteresis choices are filled the same way as in the list constructor.
        _possibleHysteresisValues.Clear()
        For Each pair In HYSTERESIS_VALUES
            _possibleHysteresisValues.Add(pair.Value)
        Next

    End Sub
    ''' <summary>
    ''' Methods below DirectCast this field to LibUSBConnection or UDPConnection and pick their path
    ''' with TypeOf; a cast to the other kind throws InvalidCastException. Replacing it through
    ''' Connection does not clear the cached revision or key.
    ''' </summary>
    Public WithEvents _Connection As IConnection

    '*********************************************************************************************
    ' Global Variables
    '*********************************************************************************************
    Public WithEvents _UDPListener As New Net.Sockets.UdpClient
    Friend _commandBuffer() As Byte
    Private _acquiring As Boolean = False
    Private _DataBuffer() As Int16
    Private _asciData As String = ""
    Friend _serialNumber As List(Of String)
    Private _dllName As String
    ''' <summary>
    ''' Set to 2 when GetSerialNumber fails outside its inner exchange; exposed through Status.
    ''' </summary>
    Friend _status As Integer = 0
    Private _ModelNumber As String = DI2104.ModelName
    ''' <summary>
    ''' Empty until Key first reads the device key through GetKey.
    ''' </summary>
    Friend _key As String = ""
    Private _analogChannelsRange As New Range(Of Integer)
    Private _digitalChannelsRange As New Range(Of Integer)
    Private _rateChannelsRange As New Range(Of Integer)
    Private _counterChannelsRange As New Range(Of Integer)

    ''' <summary>
    ''' Stored by SetSampleInterval and by the SampleInterval setter, but the SampleInterval getter
    ''' recomputes from the three counters below instead of reading it.
    ''' </summary>
    Private _sampleInterval As Double = 0.001
    Private _decimationFactor As Integer = 1
    ''' <summary>
    ''' The defaults give 60000 × 1 × 1 / 60E6 = 0.001 s, matching _sampleInterval's default.
    ''' </summary>
    Private _burstrateDivider As Integer = 60000
    Private _averagingCounter As Integer = 1
    ''' <summary>
    ''' Cap applied by the AveragingCounter setter.
    ''' </summary>
    Private _maxAveragingCounter As Integer = 32767

    ''' <summary>
    ''' Cached revision text; while it is empty, HardwareRev asks the device again on its next read.
    ''' </summary>
    Private _HardwareRev As String = ""
    Private _StandaloneFlag As Boolean = False
    Private _connectionType As Type
    Private _ethernetSupportedFlag As Boolean = False
    Private _fileFormat As FileFormat = FileFormat.WHC
    Private _fileSize As Long = 0
    Private _recordingLength As Long = 0
    Private _recordingMode As RecordingMode
    ''' <summary>
    ''' Default header size exposed through HeaderSize.
    ''' </summary>
    Private _headerSize As Integer = 1536
    Private _triggerChannel As Integer = 0
    Private _triggerIndex As Integer = 0
    Private _triggerHysteresis As Double = 0.0
    Private _triggerLevel As Double = 0.0
    Private _postTriggerLength As UInteger = 0
    Private _preTriggerLength As UInteger = 0
    Private _triggerReArm As Boolean = False
    Private _TriggerSlope As Integer = 0
    Private _triggerUnits As String = ""
    Private _triggerEnabled As Integer = 0
    ''' <summary>
    ''' Filled by the constructors from HYSTERESIS_VALUES and returned as the same list object by
    ''' PossibleHysteresisValues.
    ''' </summary>
    Private _possibleHysteresisValues As New List(Of Double)
    Private _remoteStorageEnabled As Integer = 0
    Private _remoteStorageLevel As Integer = 0
    Private _viewerAvailable As Boolean = False
    Private _firwareRev As String = ""

    Private _sampleIntervalMode As Integer = 0
    Private _recordOnPUSupportedFlag As Boolean = False
    Private _syncSupportedFlag As Boolean = True
    ''' <summary>
    ''' The one list of channel objects; Channels hands out copies of this list, but the copies hold
    ''' the same channel objects.
    ''' </summary>
    Private _Channels As List(Of Channels.IChannel) = New List(Of Channels.IChannel)
    Private _recordOnPowerUpFlag As Boolean = False
    Private _startDateTime As Date
    Private _endDateTime As Date
    Private _dailyRecordFlag As Boolean
    Private _timedStorageFlag As Boolean
    ''' <summary>
    ''' Rewritten every time LocaltimeSupported is read; UTCSupportFlag only reports the last
    ''' result.
    ''' </summary>
    Private _UTCSupportFlag As Boolean = False
    Private _UTCFlag As Boolean = True
    ''' <summary>
    ''' Keys 0 to 15 each map to one value; the constructors expose only the values, in order, as
    ''' the possible hysteresis settings.
    ''' </summary>
    Private HYSTERESIS_VALUES As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer) From {{0, 0}, {1, 16}, _
                                        {2, 32}, {3, 48}, {4, 64}, {5, 96}, {6, 144}, {7, 208}, {8, 304}, {9, 448}, {10, 640}, _
                                         {11, 928}, {12, 1344}, {13, 1592}, {14, 2816}, {15, 4080}}
    ''' <summary>
    ''' Asks a UDP-connected device for its serial number with "info 6": connect, write, wait one
    ''' second, read at most 16 bytes, then cut out eight characters starting one past the end of
    ''' the echoed command. A reply shorter than 12 characters, or a cut that runs off the end,
    ''' gives an empty result. The connection is disconnected after the exchange even when the
    ''' exchange failed; a failure outside the exchange, such as disconnecting a connection that is
    ''' not UDP, sets Status to 2.
    ''' </summary>
    Private Function GetSerialNumber() As String
        Dim myString1 As String = ""
        Dim myReturn As String = ""
        Try
            myString1 = "info 6"

            Dim myByteString1() As Byte = System.Text.Encoding.ASCII.GetBytes(myString1)
            Try
                DirectCast(_Connection, UDPConnection).Connect()
                DirectCast(_Connection, UDPConnection).Write(myByteString1, 0, Len(myString1))
                ' The one-second pause gives the answer time to arrive before the single read;
                ' there is no retry.
                System.Threading.Thread.Sleep(1000)
                Dim myReadBuffer(512) As Byte
                Dim transferred As Integer = DirectCast(_Connection, UDPConnection).Read(myReadBuffer, 0, 16)
                myString1 = System.Text.Encoding.ASCII.GetString(myReadBuffer, 0, transferred)
                ' With the echo at index 0 the serial runs from index 7 to 14, so 15 characters
                ' are needed for the cut to succeed; a reply that passes the 12-character test but
                ' is shorter makes Substring throw, which the catch below turns into an empty
                ' string.
                If Len(myString1) >= 12 Then
                    Try
                        Dim index1 As Integer
                        index1 = myString1.IndexOf("info 6")
                        myString1 = myString1.Substring(index1 + 7, 8) ' gets the serial number
                    Catch ex As System.Exception
                        myString1 = ""
                    End Try
                Else
                    myString1 = ""
                End If
                myReturn = myString1
            Catch ex As System.Exception
                ' Errors inside the exchange are logged and the result stays empty; execution
                ' still reaches the disconnect below.
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            DirectCast(_Connection, UDPConnection).Disconnect()
            Return myReturn
        Catch ex As System.Exception
            _status = 2
            Return myReturn
        End Try
    End Function

    ''' <summary>
    ''' Writes command on the USB connection and keeps reading until the collected text holds the
    ''' echoed command followed by at least returnLength more characters, or until timeout
    ''' milliseconds pass. The result is all text from one character past the echo to the end, so it
    ''' can hold more than returnLength characters. A timeout gives "timeout", a closed connection
    ''' gives an empty string, and an exception is logged and returns whatever had been collected as
    ''' the result so far.
    ''' </summary>
    Private Function SendCommandWithEcho(ByVal myConnection As LibUSBConnection, ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String
        Dim myReturn As String = ""
        Dim myByteString1(512) As Byte
        Dim transferred As Integer
        Dim myString As String = ""
        Dim commandString As String = command
        ' Read size and completion threshold start at echo length plus answer length, for example
        ' 6 + 2 = 8 for "info 3" with a two-character answer; once the echo is found this variable
        ' is reused for the length after the echo, which also becomes the size of later reads.
        Dim minReturnLength As Integer = command.Length + returnLength
        Dim commandByteString() As Byte = System.Text.Encoding.ASCII.GetBytes(commandString) 'response will contain an echo followed be the return string.

        Dim chunkStart As Integer
        Dim sWatch As New System.Diagnostics.Stopwatch
        Dim complete As Boolean = False
        Dim index1 As Integer = 0

        Dim searchString As String = command
        Try
            ' Carriage returns are stripped from the search text, so the echo is matched whether
            ' or not it carries the CR that the command was sent with.
            searchString = searchString.Replace(vbCr, "")
            If DirectCast(_Connection, LibUSBConnection).IsConnected Then
                sWatch.Start()
                DirectCast(_Connection, LibUSBConnection).Write(commandByteString, 0, Len(commandString))
                ' Each pass calls Read again and appends what arrived, until either the answer is
                ' complete or the stopwatch passes the timeout.
                While Not complete And sWatch.ElapsedMilliseconds < timeout
                    transferred = DirectCast(_Connection, LibUSBConnection).Read(myByteString1, 0, minReturnLength)
                    myString &= System.Text.Encoding.ASCII.GetString(myByteString1, 0, transferred)
                    If Len(myString) >= minReturnLength Then
                        index1 = myString.IndexOf(searchString)
                        If index1 >= 0 Then
                            ' Example: a 10-character buffer with "info 3" echoed at index 0 gives
                            ' chunkStart 0 + 6 + 1 = 7 and 3 characters after it; 3 ≥ 2 ends the
                            ' loop and returns those 3 characters. The +1 skips one separator
                            ' character after the echo.
                            chunkStart = index1 + searchString.Length + 1
                            If chunkStart > 0 Then
                                minReturnLength = myString.Length - chunkStart
                                If minReturnLength >= returnLength Then
                                    complete = True
                                    myReturn = myString.Substring(chunkStart, minReturnLength)
                                End If
                            End If
                        End If
                    Else
                        myReturn = ""
                    End If
                End While
                sWatch.Stop()
                If Not complete Then
                    'timed out before all data was recieved.
                    myReturn = "timeout"
                End If
                sWatch = Nothing
                logText = "SendCommand: " & command & " timed out."
                SaveToLogFile(logFileName, logText)
            End If
        Catch ex As System.Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim temp As String = ex.Message
        End Try
        Return myReturn
    End Function
    ''' <summary>
    ''' Single-exchange form: one write and one read, with no timeout loop. The reply starts one
    ''' character past the echoed command; a missing echo or a short read returns "".
    ''' </summary>
    Private Function SendCommandWithEcho1(ByVal myConnection As LibUSBConnection, ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String
        Dim myReturn As String = ""
        Dim myByteString1(512) As Byte
        Dim transferred As Integer
        Dim myString As String = ""
        Dim commandString As String = command
        ' For "info 4" with returnLength 16 this asks Read for 6 + 16 = 22 bytes in one go; a
        ' shorter read yields an empty string rather than another read.
        Dim minReturnLength As Integer = command.Length + returnLength
        Dim commandByteString() As Byte = System.Text.Encoding.ASCII.GetBytes(commandString) 'response will contain an echo followed be the return string.

        Try
            If DirectCast(_Connection, LibUSBConnection).IsConnected Then
                DirectCast(_Connection, LibUSBConnection).Write(commandByteString, 0, Len(commandString))
                transferred = DirectCast(_Connection, LibUSBConnection).Read(myByteString1, 0, minReturnLength)
                myString = System.Text.Encoding.ASCII.GetString(myByteString1, 0, transferred)
                If Len(myString) >= minReturnLength Then
                    ' If the echo is absent, IndexOf gives -1 and chunkStart equals the command
                    ' length, which is still positive, so the IndexOf test on the next statement
                    ' is what turns that case into an empty result.
                    Dim chunkStart As Integer = myString.IndexOf(commandString) + commandString.Length + 1
                    If chunkStart > 0 Then
                        minReturnLength = myString.Length - chunkStart
                    End If
                    If myString.IndexOf(commandString) >= 0 Then myReturn = myString.Substring(chunkStart, minReturnLength) Else myReturn = ""
                Else
                    myReturn = ""
                End If
            End If
        Catch ex As System.Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim temp As String = ex.Message
        End Try
        Return myReturn
    End Function

    ''' <summary>
    ''' Public entry point for the device interface: it picks SendCommandEcho's UDP or USB overload
    ''' by the runtime type of the connection. Any other connection type leaves the result empty,
    ''' and an exception is logged with the same empty result. The three-argument calls elsewhere in
    ''' this class resolve to this overload, not to the private four-argument ones.
    ''' </summary>
    Public Function SendCommandWithEcho(ByVal command As String, returnLength As Integer, timeout As Integer) As String Implements IDevice.SendCommandWithEcho
        Dim myReturn As String = ""
        Try
            If TypeOf _Connection Is UDPConnection Then
                myReturn = SendCommandEcho(CType(_Connection, UDPConnection), command, returnLength, timeout)
            ElseIf TypeOf _Connection Is LibUSBConnection Then
                myReturn = SendCommandEcho(CType(_Connection, LibUSBConnection), command, returnLength, timeout)
            End If
        Catch ex As System.Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
        Return (myReturn)
    End Function

    ''' <summary>
    ''' Reads the hardware revision over USB with "info 3", expecting two characters within 200 ms
    ''' through the public SendCommandWithEcho. It opens the connection only if it was closed and
    ''' closes it again only in that case, so a session the caller opened stays open. HardwareRev
    ''' treats a result of "timeout" as no revision.
    ''' </summary>
    Private Function GetHardwareRev(ByVal myConnection As LibUSBConnection) As String
        Dim rString As String
        Dim myByteString(512) As Byte
        rString = "info 3"
        Dim transferred As Integer
        Dim myCommandString() As Byte = System.Text.Encoding.ASCII.GetBytes(rString)
        Dim initialState As Boolean = False
        Try
            If Not DirectCast(_Connection, LibUSBConnection).IsConnected Then
                DirectCast(_Connection, LibUSBConnection).Connect()
            Else
                initialState = True
            End If
            rString = SendCommandWithEcho(rString, 2, 200)
            ' Trim strips leading and trailing whitespace, CR included; NUL is not whitespace, so
            ' NULs are removed separately, and the last Replace removes any CR left inside the
            ' text.
            rString = rString.Trim
            rString = rString.Replace(Chr(0), "")
            rString = rString.Replace(vbCr, "")

            If initialState = False Then
                DirectCast(_Connection, LibUSBConnection).Disconnect()
            End If
        Catch ex As System.Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            rString = ""
        End Try
        Return rString
    End Function
    ''' <summary>
    ''' Same USB query without the echo helper: one write of "info 3", one read of at most 12 bytes,
    ''' and a two-character cut one past the echo. Echo, one separator and two revision characters
    ''' take 6 + 1 + 2 = 9 characters, which is why the length test uses 9.
    ''' </summary>
    Private Function GetHardwareRev3(ByVal myConnection As LibUSBConnection) As String
        Dim rString As String
        Dim myByteString(512) As Byte
        rString = "info 3"
        Dim transferred As Integer
        Dim myCommandString() As Byte = System.Text.Encoding.ASCII.GetBytes(rString)
        Dim initialState As Boolean = False
        Try
            If Not DirectCast(_Connection, LibUSBConnection).IsConnected Then
                DirectCast(_Connection, LibUSBConnection).Connect()
            Else
                initialState = True
            End If
            DirectCast(_Connection, LibUSBConnection).Write(myCommandString, 0, Len(rString))
            transferred = DirectCast(_Connection, LibUSBConnection).Read(myByteString, 0, 12)
            rString = System.Text.Encoding.ASCII.GetString(myByteString, 0, transferred)
            If Len(rString) >= 9 Then
                Try
                    Dim index1 As Integer
                    index1 = rString.IndexOf("info 3")
                    rString = rString.Substring(index1 + 7, 2) ' gets the hardware rev number
                Catch ex As System.Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    rString = ""
                End Try
            Else
                rString = ""
            End If
            ' Only a connection this method opened is closed again.
            If initialState = False Then
                DirectCast(_Connection, LibUSBConnection).Disconnect()
            End If
        Catch ex As System.Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            rString = ""
        End Try
        Return rString
    End Function

    ''' <summary>
    ''' Reads the hardware revision over UDP in two timed exchanges of up to 200 ms each. When the
    ''' connection was closed it connects to port 51235 and sends "port" followed by the socket's
    ''' local port number, and the first exchange sends that same text again; when it was already
    ''' open the first exchange sends "info 3". The second exchange always sends "info 3", and only
    ''' its reply is parsed.
    ''' </summary>
    Private Function GetHardwareRev(ByVal myConnection As UDPConnection) As String
        Dim rString As String
        Dim myByteString(512) As Byte
        rString = "info 3"
        Dim transferred As Integer
        Dim myCommandString() As Byte = System.Text.Encoding.ASCII.GetBytes(rString)
        Dim initialState As Boolean = False
        Dim myRemoteEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Any, 0)
        Dim myByteString1(512) As Byte
        Try
            If Not myConnection.IsConnected Then
                initialState = False
                myConnection.Port = 51235
                myConnection.Connect()
                ' LocalEndPoint is this side of the socket; its port number is what the "port"
                ' command carries.
                myRemoteEndPoint = myConnection._UDPSocket.Client.LocalEndPoint
                rString = "port " & myRemoteEndPoint.Port.ToString
                myCommandString = System.Text.Encoding.ASCII.GetBytes(rString)
                myConnection.Write(myCommandString, 0, Len(rString))
            Else
                initialState = True
            End If
            Dim timeout As System.Int32 = 200 ' ms
            Dim waitTime As New System.Diagnostics.Stopwatch
            waitTime.Restart()
            DirectCast(_Connection, UDPConnection).Write(myCommandString, 0, Len(rString))

            Dim numBytes As Integer
            ' Polling wait: it reads once at least nine bytes are queued; setting timeout to 0
            ' ends the loop at the next check, because elapsed time is never below zero.
            Do Until waitTime.ElapsedMilliseconds >= timeout
                'timeout monitor
                numBytes = DirectCast(_Connection, UDPConnection).Available
                If numBytes >= 9 Then
                    transferred = DirectCast(_Connection, UDPConnection).Read(myByteString1, 0, numBytes)
                    ' Decodes the whole 513-byte buffer rather than only the transferred bytes, so
                    ' the string is 513 characters long whenever something was read and the length
                    ' test of 9 further down passes.
                    rString = System.Text.Encoding.ASCII.GetString(myByteString1)
                    timeout = 0 ' end loop
                End If
            Loop

            ' Resetting rString here means a reply to the first exchange is never parsed; if the
            ' second exchange hears nothing, rString stays "info 3", six characters, and the
            ' result is empty.
            rString = "info 3"
            myCommandString = System.Text.Encoding.ASCII.GetBytes(rString)
            myConnection.Write(myCommandString, 0, Len(rString))
            timeout = 200 ' ms
            waitTime.Restart()
            Do Until waitTime.ElapsedMilliseconds >= timeout
                'timeout monitor
                numBytes = DirectCast(_Connection, UDPConnection).Available
                If numBytes >= 9 Then
                    transferred = DirectCast(_Connection, UDPConnection).Read(myByteString1, 0, numBytes)
                    rString = System.Text.Encoding.ASCII.GetString(myByteString1)
                    timeout = 0 ' end loop
                End If
            Loop

            If Len(rString) >= 9 Then
                Try
                    Dim index1 As Integer
                    index1 = rString.IndexOf("info 3")
                    ' The revision is the two characters that start seven past the echo, for
                    ' example indices 7 and 8 when the echo sits at index 0.
                    rString = rString.Substring(index1 + 7, 2) ' gets the hardware rev number
                Catch ex As System.Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    rString = ""
                End Try
            Else
                rString = ""
            End If
            ' Disconnects only when this method made the connection.
            If initialState = False Then
                myConnection.Disconnect()
            End If
        Catch ex As System.Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            ' On an exception this returns an empty string, which HardwareRev does not keep.
            rString = ""
        End Try
        Return rString
    End Function
    ''' <summary>
    ''' Variant of the UDP revision query: its first wait polls _UDPListener.Available while reading
    ''' from the connection, it never disconnects, and on an exception it returns the exception
    ''' message instead of an empty string.
    ''' </summary>
    Private Function GetHardwareRev2(ByVal myConnection As UDPConnection) As String
        Dim rString As String
        Dim myByteString(512) As Byte
        rString = "info 3"
        Dim transferred As Integer
        Dim myCommandString() As Byte = System.Text.Encoding.ASCII.GetBytes(rString)
        Dim initialState As Boolean = False
        Dim myRemoteEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Any, 0)
        Dim myByteString1(512) As Byte
        Try
            If Not myConnection.IsConnected Then
                initialState = False
                myConnection.Port = 51235
                myConnection.Connect()
                myRemoteEndPoint = myConnection._UDPSocket.Client.LocalEndPoint
                rString = "port " & myRemoteEndPoint.Port.ToString
                myCommandString = System.Text.Encoding.ASCII.GetBytes(rString)
                myConnection.Write(myCommandString, 0, Len(rString))
            Else
                initialState = True
            End If
            Dim timeout As System.Int32 = 200 ' ms
            Dim waitTime As New System.Diagnostics.Stopwatch
            waitTime.Restart()
            DirectCast(_Connection, UDPConnection).Write(myCommandString, 0, Len(rString))

            Dim numBytes As Integer
            Do Until waitTime.ElapsedMilliseconds >= timeout
                'timeout monitor
                numBytes = _UDPListener.Available
                If numBytes >= 9 Then
                    transferred = DirectCast(_Connection, UDPConnection).Read(myByteString1, 0, numBytes)
                    rString = System.Text.Encoding.ASCII.GetString(myByteString1)
                    timeout = 0 ' end loop
                End If
            Loop

            ' As in GetHardwareRev, only the answer to this second "info 3" is parsed.
            rString = "info 3"
            myCommandString = System.Text.Encoding.ASCII.GetBytes(rString)
            myConnection.Write(myCommandString, 0, Len(rString))
            timeout = 200 ' ms
            waitTime.Restart()
            Do Until waitTime.ElapsedMilliseconds >= timeout
                'timeout monitor
                numBytes = DirectCast(_Connection, UDPConnection).Available
                If numBytes >= 9 Then
                    transferred = DirectCast(_Connection, UDPConnection).Read(myByteString1, 0, numBytes)
                    rString = System.Text.Encoding.ASCII.GetString(myByteString1)
                    timeout = 0 ' end loop
                End If
            Loop

            If Len(rString) >= 9 Then
                Try
                    Dim index1 As Integer
                    index1 = rString.IndexOf("info 3")
                    rString = rString.Substring(index1 + 7, 2) ' gets the hardware rev number
                Catch ex As System.Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    rString = ""
                End Try
            Else
                rString = ""
            End If
        Catch ex As System.Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            rString = ex.Message
        End Try
        Return rString
    End Function
    ''' <summary>
    ''' Reads the device key with "info 4", asking for 16 answer characters within 200 ms through
    ''' the public SendCommandWithEcho. Over USB it opens the connection if needed and closes it
    ''' only if it opened it; over UDP it sends without managing the connection. The answer is
    ''' returned untrimmed, and an exception gives an empty string, which leaves Key free to ask
    ''' again.
    ''' </summary>
    Private Function GetKey() As String
        Dim rString As String
        Dim myByteString(512) As Byte
        rString = "info 4"
        Dim transferred As Integer
        Dim myCommandString() As Byte = System.Text.Encoding.ASCII.GetBytes(rString)
        Dim initialState As Boolean = False
        Try
            If TypeOf _Connection Is LibUSBConnection Then
                If Not DirectCast(_Connection, LibUSBConnection).IsConnected Then
                    DirectCast(_Connection, LibUSBConnection).Connect()
                Else
                    initialState = True
                End If
            End If
            rString = SendCommandWithEcho(rString, 16, 200)
            If TypeOf _Connection Is LibUSBConnection Then
                If initialState Then
                Else
                    DirectCast(_Connection, LibUSBConnection).Disconnect()
                End If
            End If
        Catch ex As System.Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            rString = ""
        End Try
        Return rString
    End Function
    ''' <summary>
    ''' Direct USB key read with one write and one read instead of the echo helper; the same
    ''' open-if-closed, close-if-opened rule applies to the connection.
    ''' </summary>
    Private Function GetKey1() As String
        Dim rString As String
        Dim myByteString(512) As Byte
        rString = "info 4"
        Dim transferred As Integer
        Dim myCommandString() As Byte = System.Text.Encoding.ASCII.GetBytes(rString)
        Dim initialState As Boolean = False
        Try

            If Not DirectCast(_Connection, LibUSBConnection).IsConnected Then
                initialState = False
                DirectCast(_Connection, LibUSBConnection).Connect()
            Else
                initialState = True
            End If

            DirectCast(_Connection, LibUSBConnection).Write(myCommandString, 0, Len(rString))
            transferred = DirectCast(_Connection, LibUSBConnection).Read(myByteString, 0, 5)
            rString = System.Text.Encoding.ASCII.GetString(myByteString, 0, transferred)
            ' A usable answer is parsed as the 16 characters that start seven past the echoed
            ' "info 4"; anything shorter than 24 characters gives an empty string.
            If Len(rString) >= 24 Then
                Try
                    Dim index1 As Integer
                    index1 = rString.IndexOf("info 4")
                    rString = rString.Substring(index1 + 7, 16) ' gets the key
                Catch ex As System.Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    rString = ""
                End Try
            Else
                rString = ""
            End If
            If initialState = False Then
                DirectCast(_Connection, LibUSBConnection).Disconnect()
            End If
        Catch ex As System.Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            rString = ""
        End Try
        Return rString
    End Function
    ''' <summary>
    ''' Derives the current interval in seconds as burst divider × decimation × averaging / 60E6;
    ''' the defaults give 60000 × 1 × 1 / 60E6 = 0.001 s, and 375, 160 and 1 also give 0.001 s. The
    ''' product is formed in Double from the first assignment on, so the largest settable counters,
    ''' 65535 × 512 × 32767 ≈ 1.1E+12, do not overflow Integer arithmetic. Although Private, it is
    ''' reachable through IDevice.GetSampleInterval.
    ''' </summary>
    Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval
        Dim interval As Double = 0.0
        Dim intervalDouble As Double = 0.0
        Try
            intervalDouble = _burstrateDivider
            intervalDouble *= _decimationFactor
            intervalDouble *= _averagingCounter
            intervalDouble /= DI2104.BASE_CLOCK_FREQUENCY
            interval = intervalDouble
        Catch ex As System.Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim temp As String = ex.Message
        End Try

        Return interval
    End Function

    'private function used by SetSampleInterval
    Private Function FindClosestInterval(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        ' Searches burst divider, averaging and decimation for the tick product nearest
        ' desiredInterval × 60E6, returning seconds and the counts through srCounter (burst), dec
        ' (decimation) and deca (averaging). A candidate needs decimation 1..512, averaging at
        ' most 40000, an analog rate 60E6 / burst × count of at most 160000, and in file-storage
        ' mode at least 1 ms. It returns -5 above 6.144E+10 ticks (1024 s), -1 on an exception,
        ' and 0 with zero counts when no candidate passes.
        Dim foundInterval As Double = 0.0
        Dim finalProduct As Double
        Dim temp As Double
        Dim temp2 As Double
        Dim minDelta As Double = 6.144E+10
        Dim multiplier2 As Long
        Dim finalMultiplier2 As Long
        Dim finalMultiplier1 As Long
        Dim multiplier3 As Long
        Dim finalMultiplier3 As Long
        Dim myMatch3 As Double = 0.0
        Dim TOF As Double = desiredInterval
        Dim myConstants As Header.Constants = New Header.Constants
        Dim Channel As Channels.IChannel
        Dim dummy2 As Double
        Dim dummy3 As Double = 0.0
        Dim dummy4 As Double = 0.0
        Dim test2 As Double
        Dim quotient2 As Long
        Dim quotient3 As Long
        Dim frequencySampleIntervalFlag As Boolean = False
        Dim numAnalogChannelsEnabled As Integer = 0
        Dim frequencyMultiplier As Double = 0
        ' Defaults: burst search from 375 and a frequency limit of 160000 (MAX_THROUGHPUT narrowed
        ' to Integer); an enabled frequency channel changes them to 3000 and 40000 below.
        Dim myFrequencyMinBurstCounter As Integer = DI2104.MIN_BURST_COUNTER
        Dim myFrequencyMaxDecaCounter As Integer = DI2104.MAX_THROUGHPUT
        Dim myFrequencyMaxThroughput As Integer = DI2104.MAX_THROUGHPUT

        Try

            ' The analog count drives the throughput check; frequencyMultiplier counts every
            ' enabled channel of any kind for the frequency-rate check.
            For Each Channel In _Channels
                If Channel.Enabled Then
                    If TypeOf Channel Is Channels.IAnalogVoltage Then
                        numAnalogChannelsEnabled += 1
                    End If
                    If TypeOf Channel Is Channels.IFrequency Then
                        frequencySampleIntervalFlag = True
                        myFrequencyMinBurstCounter = DI2104.MIN_BURST_COUNTER_WITH_RATE
                        myFrequencyMaxDecaCounter = DI2104.MAX_DECA_VALUE
                    End If
                    frequencyMultiplier += 1
                End If
            Next
            ' In file-storage mode a request below 1 ms is raised to 1 ms before the search.
            If myHeader.FileStorageMode = Header.StorageMode.FILE_STORAGE Then
                If TOF < 0.001 Then
                    TOF = 0.001
                End If
            End If
            ' With a frequency channel on, all enabled channels together may not exceed 40000
            ' samples per second: for two channels at 0.00002 s, 2 / 0.00002 = 100000 > 40000, so
            ' the target becomes 2 / 40000 = 0.00005 s.
            If frequencySampleIntervalFlag Then
                If myFrequencyMaxDecaCounter < (1.0 / TOF) * frequencyMultiplier Then
                    TOF = frequencyMultiplier / myFrequencyMaxDecaCounter
                End If
            End If
            ' Target in base-clock ticks, e.g. 0.001 s × 60E6 = 60000.
            test2 = TOF * BASE_CLOCK_FREQUENCY
            temp2 = 40000.0 * 3000.0 * 512.0
            If test2 > temp2 Then
                'Return a negative number flag that we're producing a value that's too large
                Return (-5)
            End If

            ' For each burst divider, quotient3 is an estimate of the smallest averaging count
            ' that keeps decimation at or below 512, floored and raised to at least 1, and
            ' quotient2 is the averaging count beyond which decimation would fall below 1; up to
            ' eleven averaging counts from that start are tried.
            For multiplier3 = myFrequencyMinBurstCounter To MAX_BURST_COUNTER
                quotient3 = Math.Floor(test2 / (512 * multiplier3))
                If quotient3 < 1 Then
                    quotient3 = 1
                End If
                quotient2 = Math.Ceiling(test2 / (1 * multiplier3))
                ' If even that estimate exceeds 40000, this burst divider is skipped.
                If quotient3 <= DI2104.MAX_DECA_VALUE Then
                    ' VB evaluates the loop bounds once, so reusing quotient3 for the decimation
                    ' inside the loop does not move the range of averaging counts being tried.
                    For multiplier2 = quotient3 To quotient3 + 10
                        If multiplier2 > 40000 Or multiplier2 > quotient2 Then
                            'go up on the deca counter
                        Else
                            ' Decimation is the remaining factor, rounded to a whole number by the
                            ' Double-to-Long conversion; values outside 1..512 skip this averaging
                            ' count.
                            quotient3 = (test2 / (multiplier3 * multiplier2))
                            If quotient3 > 512 Then
                                'go up on the deca counter
                            Else
                                If quotient3 < 1 Then
                                Else
                                    temp2 = (BASE_CLOCK_FREQUENCY / (multiplier2 * quotient3 * multiplier3)) * numAnalogChannelsEnabled
                                    dummy4 = (multiplier2 * quotient3 * multiplier3) / BASE_CLOCK_FREQUENCY
                                    ' File-storage check: a candidate whose interval is under 1 ms
                                    ' is skipped.
                                    If myHeader.FileStorageMode = Header.StorageMode.FILE_STORAGE Then
                                        If dummy4 < 0.001 Then
                                            Continue For
                                        End If
                                    End If
                                    ' Throughput depends only on the burst divider and the analog
                                    ' count: with two analog channels, burst 375 gives 320000
                                    ' samples per second and is rejected, while burst 750 gives
                                    ' exactly 160000 and passes.
                                    myMatch3 = (BASE_CLOCK_FREQUENCY / multiplier3) * numAnalogChannelsEnabled
                                    dummy3 = (multiplier3 * quotient3 * multiplier2) / BASE_CLOCK_FREQUENCY
                                    If myMatch3 <= myFrequencyMaxThroughput Then
                                        dummy2 = multiplier3 * quotient3 * multiplier2
                                        ' With a frequency channel on, all enabled channels at
                                        ' this candidate's interval must stay within 40000 samples
                                        ' per second.
                                        If frequencySampleIntervalFlag Then
                                            dummy3 = (frequencyMultiplier * BASE_CLOCK_FREQUENCY) / dummy2
                                            If dummy3 > myFrequencyMaxDecaCounter Then
                                                'go up on the deca counter
                                                Continue For
                                            End If
                                        End If
                                        ' One of these values could be the best possible match so far.
                                        temp = Math.Abs(dummy2 - test2)
                                        ' Strict less-than keeps the first candidate found for a
                                        ' given error, which is the one with the smallest burst
                                        ' divider and, within it, the smallest averaging count.
                                        If temp < minDelta Then
                                            ' This is the best candidate so far.
                                            finalMultiplier3 = multiplier3
                                            finalMultiplier1 = quotient3
                                            minDelta = temp
                                            finalProduct = dummy2
                                            finalMultiplier2 = multiplier2
                                            ' An exact match leaves only the inner averaging loop;
                                            ' later burst dividers are still tried but cannot beat
                                            ' an error of zero.
                                            If temp = 0 Then
                                                ' Excellent - found the optimum value
                                                Exit For
                                            End If
                                        End If
                                    Else
                                        'go up on the burst counter
                                    End If
                                End If
                            End If
                        End If
                    Next
                Else
                    'go up on the burst counter
                End If
            Next

            ' Example: 0.001 s with one analog channel and no frequency channel is 60000 ticks; at
            ' burst 375 the first averaging count 1 gives decimation 160, rate 160000 and product
            ' 60000 with error 0, so the results are 375, 160, 1 and 0.001 s.
            srCounter = finalMultiplier3
            dec = finalMultiplier1
            deca = finalMultiplier2
            foundInterval = (finalMultiplier3 * finalMultiplier1 * finalMultiplier2) / BASE_CLOCK_FREQUENCY

        Catch ex As System.Exception
            ' An exception leaves the ByRef counts as they were when it struck and reports -1.
            foundInterval = -1
            Dim temp3 As String = ex.Message
        End Try
        Return foundInterval
    End Function
    ''' <summary>
    ''' Decimation-first search from 512 down to 1: for each value, averaging is the smallest count
    ''' keeping the burst divider at or below 3000, and the burst divider is the rounded remainder.
    ''' In file-storage mode a target under 1 ms only raises a message box and the search continues.
    ''' Candidates under 1 ms in file storage, above 160000 samples per second, or with a burst
    ''' under 375 are skipped; a burst above 3000 ends the search. It returns seconds, -5 above
    ''' 6.144E+10 ticks and -1 on an exception.
    ''' </summary>
    Private Function FindClosestInterval4(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        Dim foundInterval As Double = 0.0
        Dim finalProduct As Double
        Dim dummy As Double
        Dim temp As Double
        Dim deltaPercent As Double
        Dim minDelta As Double

        Dim multiplier2 As Long
        Dim finalMultiplier2 As Long
        Dim multiplier1 As Long
        Dim finalMultiplier1 As Long
        Dim finalMultiplier3 As Long
        Dim myMatch2 As Double = 0.0
        Dim myMatch3 As Double = 0.0
        Dim Channel As Channels.IChannel
        Dim dummy2 As Double = 0.0
        Dim test2 As Double
        Dim quotient2 As Long
        Dim numAnalogChannelsEnabled As Integer = 0
        Dim baseClockRate As Integer = DI2104.BASE_CLOCK_FREQUENCY
        Dim maxBurstCount As Integer = DI2104.MAX_BURST_COUNTER
        Dim minBurstCount As Integer = DI2104.MIN_BURST_COUNTER
        Dim maxDecValue As Integer = DI2104._maxDecimationFactor
        Dim maxDecaValue As Integer = DI2104.MAX_DECA_VALUE
        Dim maxThroughput As Double = DI2104.MAX_THROUGHPUT
        Try
            If myHeader.FileStorageMode = Header.StorageMode.FILE_STORAGE Then
                If desiredInterval < 0.001 Then
                    MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
                End If
            End If
            For Each Channel In _Channels
                If Channel.Enabled Then
                    If TypeOf Channel Is Channels.IAnalogVoltage Then
                        numAnalogChannelsEnabled += 1
                    End If
                End If
            Next
            test2 = desiredInterval * baseClockRate
            minDelta = CDbl(maxBurstCount) * maxDecValue * maxDecaValue
            If test2 > minDelta Then
                'Return a negative number flag that we're producing a value that's too large
                Return (-5)
            End If
            For multiplier2 = maxDecValue To 1 Step -1  'dec count
                ' Example for 60000 ticks: at decimation 512, averaging is ceil(60000 / 1536000) =
                ' 1 and burst round(117.19) = 117, below 375, so it is skipped; decimation keeps
                ' falling until 160, where burst 375 gives 375 × 160 × 1 = 60000 exactly and the
                ' loop exits.
                quotient2 = Math.Ceiling(test2 / (maxBurstCount * multiplier2))
                multiplier1 = Math.Round(test2 / (multiplier2 * quotient2))
                myMatch2 = baseClockRate / (multiplier1 * multiplier2 * quotient2) * numAnalogChannelsEnabled
                dummy = (multiplier1 * multiplier2 * quotient2) / baseClockRate
                If myHeader.FileStorageMode = Header.StorageMode.FILE_STORAGE Then
                    If dummy < 0.001 Then
                        Continue For
                    End If
                End If
                myMatch3 = baseClockRate / multiplier1 * numAnalogChannelsEnabled
                dummy2 = (multiplier1 * multiplier2 * quotient2) / baseClockRate
                ' Throughput, then the burst bounds are checked in that order; only an oversized
                ' burst stops the whole loop, the other two just move to the next decimation.
                If myMatch3 > maxThroughput Then
                    Continue For
                ElseIf multiplier1 > maxBurstCount Then
                    Exit For
                ElseIf multiplier1 < minBurstCount Then
                    Continue For
                End If
                temp = multiplier1 * multiplier2 * quotient2
                deltaPercent = (Math.Abs(temp - test2))
                If deltaPercent < minDelta Then
                    ' This is the best candidate so far.
                    finalMultiplier1 = multiplier1
                    finalMultiplier2 = multiplier2
                    minDelta = deltaPercent
                    finalProduct = temp
                    finalMultiplier3 = quotient2
                    If deltaPercent = 0 Then
                        ' Excellent - found the optimum value
                        Exit For
                    End If
                End If
            Next
            ' srCounter receives the burst divider, dec the decimation and deca the averaging
            ' count; with no passing candidate all three are 0 and so is the result.
            srCounter = finalMultiplier1
            dec = finalMultiplier2
            deca = finalMultiplier3
            foundInterval = (finalMultiplier1 * finalMultiplier2 * finalMultiplier3) / BASE_CLOCK_FREQUENCY

        Catch ex As System.Exception
            foundInterval = -1
            Dim temp3 As String = ex.Message
        End Try
        Return foundInterval
    End Function
    ''' <summary>
    ''' Same decimation-first search as FindClosestInterval4 but with no channel, throughput or
    ''' file-storage checks; only the burst range 375..3000 and the 6.144E+10-tick cap limit the
    ''' result.
    ''' </summary>
    Private Function FindClosestInterval2(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        Dim foundInterval As Double = 0.0
        Dim finalProduct As Double
        Dim temp As Double
        Dim deltaPercent As Double
        Dim minDelta As Double
        Dim finalMultiplier2 As Long
        Dim finalMultiplier1 As Long
        Dim finalMultiplier3 As Long
        Dim multiplier2 As Long
        Dim multiplier1 As Long
        Dim quotient2 As Long
        Dim baseClockRate As Integer = DI2104.BASE_CLOCK_FREQUENCY
        Dim maxBurstCount As Integer = DI2104.MAX_BURST_COUNTER
        Dim minBurstCount As Integer = DI2104.MIN_BURST_COUNTER
        Dim maxDecValue As Integer = DI2104._maxDecimationFactor
        Dim maxDecaValue As Integer = DI2104.MAX_DECA_VALUE
        Dim test2 As Double
        Try
            test2 = desiredInterval * baseClockRate
            minDelta = CDbl(maxBurstCount) * maxDecValue * maxDecaValue
            If test2 > minDelta Then
                'Return a negative number flag that we're producing a value that's too large
                Return (-5)
            End If
            For multiplier2 = maxDecValue To 1 Step -1  'dec count
                quotient2 = Math.Ceiling(test2 / (maxBurstCount * multiplier2))
                ' Math.Round rounds halves to the even neighbour, so a remainder of exactly x.5
                ' can go either way depending on x.
                multiplier1 = Math.Round(test2 / (multiplier2 * quotient2))
                If multiplier1 > maxBurstCount Then
                    Exit For
                ElseIf multiplier1 < minBurstCount Then
                    Continue For
                End If
                ' The error is measured in ticks, not seconds; an exact product ends the search at
                ' once.
                temp = multiplier1 * multiplier2 * quotient2
                deltaPercent = (Math.Abs(temp - test2))
                If deltaPercent < minDelta Then
                    ' This is the best candidate so far.
                    finalMultiplier1 = multiplier1
                    finalMultiplier2 = multiplier2
                    minDelta = deltaPercent
                    finalProduct = temp
                    finalMultiplier3 = quotient2
                    If deltaPercent = 0 Then
                        ' Excellent - found the optimum value
                        Exit For
                    End If
                End If
            Next
            srCounter = finalMultiplier1
            dec = finalMultiplier2
            deca = finalMultiplier3
            foundInterval = (finalMultiplier1 * finalMultiplier2 * finalMultiplier3) / BASE_CLOCK_FREQUENCY

        Catch ex As System.Exception
            foundInterval = -1
            Dim temp3 As String = ex.Message
        End Try
        Return foundInterval
    End Function
    ''' <summary>
    ''' Averaging-first search: averaging is the smallest count keeping burst × decimation within
    ''' 3000 × 512 = 1536000 ticks, then for each burst divider from 375 to 3000 the two decimation
    ''' values bracketing the remaining product are tried and the closest product wins. For 0.001 s
    ''' the target is 60000 ticks, averaging is 1, and burst 375 with decimation 160 matches
    ''' exactly. An exception is logged and gives -1.
    ''' </summary>
    Private Function FindClosestInterval1(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        Dim foundInterval As Double = 0.0
        Dim finalMultiplier1 As Long
        Dim finalMultiplier2 As Long
        Dim finalMultiplier3 As Long
        Dim multiplier1 As Long
        Dim multiplier2 As Long
        Dim multiplier3 As Long
        Dim finalProduct As Double
        Dim newProduct As Double
        Dim original As Double
        Dim product As Double
        Dim dummy As Double
        Dim tempDeltaPercent As Double = 0

        Try
            'default values for the first solution
            original = desiredInterval * DI2104.BASE_CLOCK_FREQUENCY
            ' Integer division rounded up when there is a remainder: 60000 ticks give 0, then 1.
            ' The \ operator first converts original to a whole number.
            multiplier3 = original \ 1536000
            If multiplier3 <> original / 1536000 Then
                multiplier3 += 1
            End If
            If multiplier3 > 40000 Then
                foundInterval = -2
            Else
                finalMultiplier3 = multiplier3
                ' What burst × decimation has to reach once averaging is fixed.
                product = original / multiplier3
                ' firstPass forces the first tried decimation to be taken, since the best error
                ' starts at 0.
                Dim firstPass As Boolean = True
                For multiplier1 = 375 To 3000 'MAX_BURST_COUNTER
                    ' Floor decimation for this burst divider; the block further down tries one
                    ' above it, so both neighbours of the exact quotient are considered.
                    multiplier2 = product \ multiplier1
                    If multiplier2 > 512 Then
                        'do not try to instert these values and move on to the next burst counter
                        Continue For
                    End If
                    'try the first product
                    newProduct = (multiplier1 * multiplier2)
                    dummy = Math.Abs(newProduct - product)
                    If dummy < tempDeltaPercent Or firstPass = True Then
                        ' This value can be the default return
                        finalMultiplier1 = multiplier1
                        finalMultiplier2 = multiplier2
                        tempDeltaPercent = dummy
                        finalProduct = newProduct
                        firstPass = False
                    End If
                    'try the second product
                    multiplier2 += 1
                    If multiplier2 > 512 Then
                        'do not try to instert these values and move on to the next burst counter
                        Continue For
                    End If
                    newProduct = (multiplier1 * multiplier2)
                    dummy = Math.Abs(newProduct - product)
                    If dummy < tempDeltaPercent Or dummy = -1 Then
                        ' This value can be the default return
                        finalMultiplier1 = multiplier1
                        finalMultiplier2 = multiplier2
                        tempDeltaPercent = dummy
                        finalProduct = newProduct
                    End If
                Next
            End If
            srCounter = finalMultiplier1
            dec = finalMultiplier2
            deca = finalMultiplier3
            foundInterval = (finalMultiplier1 * finalMultiplier2 * finalMultiplier3) / DI2104.BASE_CLOCK_FREQUENCY
        Catch ex As System.Exception
            foundInterval = -1
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim temp As String = ex.Message
        End Try
        Return foundInterval
    End Function
    ''' <summary>
    ''' Scans burst dividers 375..3000 with decimation and averaging both 1 and stops at the first
    ''' divider whose error from the target is not smaller than the best so far, returning that
    ''' divider's product in ticks, not seconds: a target of 600 ticks matches at 600 and returns
    ''' 601. The counter parameters are ByVal, so the values it assigns them do not reach the
    ''' caller. If every step improves, it returns 0; an exception gives -1.
    ''' </summary>
    Private Function FindClosestInterval3(ByVal desiredInterval As Double, ByVal srCounter As Integer, ByVal dec As Integer, ByVal deca As Integer) As Double
        Dim foundInterval As Double = 0.0
        Dim finalMultiplier1 As Long
        Dim finalMultiplier2 As Long
        Dim finalMultiplier3 As Long
        Dim multiplier1 As Long
        Dim multiplier2 As Long
        Dim multiplier3 As Long
        Dim finalProduct As Double
        Dim newProduct As Double
        Dim original As Double
        Dim minDelta As Double
        Dim testValue As Double
        Try
            'default values for the first solution
            original = desiredInterval * DI2104.BASE_CLOCK_FREQUENCY
            multiplier1 = 375
            multiplier2 = 1
            multiplier3 = 1
            testValue = (multiplier1 * multiplier2 * multiplier3)
            minDelta = Math.Abs(testValue - original) + 100 ' one extra just so we can insure we enter the loop

            For multiplier1 = 375 To 3000 '(3000 = MAX_BURST_COUNTER)
                testValue = (multiplier1 * multiplier2 * multiplier3)
                newProduct = Math.Abs(testValue - original)
                ' Errors shrink while the product approaches the target from below, so the first
                ' step that does not improve marks the point just past the closest divider.
                If newProduct < minDelta Then
                    finalMultiplier1 = multiplier1
                    finalMultiplier2 = multiplier2
                    finalMultiplier3 = multiplier3
                    minDelta = newProduct
                    finalProduct = testValue
                Else
                    srCounter = finalMultiplier1
                    dec = multiplier2
                    deca = multiplier3
                    Return testValue
                    ' The minimum prouct test will only work because the array is 1...512 and 375...3000
                End If

            Next
        Catch ex As System.Exception
            Dim temp As String = ex.Message
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            foundInterval = -1
        End Try
        Return foundInterval
    End Function

    ''' <summary>
    ''' Applies the closest achievable interval: it returns -1 when the enabled-channel count
    ''' divided by Interval exceeds 160000, searches counters with FindClosestInterval, and stores
    ''' them only when the resulting total rate stays within 160000. On success it returns the found
    ''' interval in seconds; when the rate test fails it shows a message and returns 0, the
    ''' function's default value. An exception is logged and returns -1.
    ''' </summary>
    Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval
        Dim foundInterval1 As Double = 0.0
        Dim srCounter As Long
        Dim dec As Long
        Dim deca As Long
        Dim throughPut As Double
        Dim acquisitionRate As Double
        Dim packetSize As Integer
        Dim numAnalogChannelsEnabled As Double = 0.0
        Dim Interval1 As Double = Interval
        Try
            ' Counts every enabled channel, digital and frequency included; e.g. four enabled
            ' channels at 0.00002 s need 200000 samples per second and are refused with -1. An
            ' Interval of 0 with any channel enabled divides to infinity and is refused the same
            ' way.
            For Each channel In Me.Channels
                If channel.Enabled Then
                    numAnalogChannelsEnabled += 1
                End If
            Next
            If numAnalogChannelsEnabled / Interval > DI2104.MAX_THROUGHPUT Then
                Return -1
            End If
            ' srCounter, dec and deca are Long while FindClosestInterval takes ByRef Integer; VB
            ' passes them by copy-in and copy-out, so the values still come back. After a -5
            ' result they stay 0.
            foundInterval1 = FindClosestInterval(Interval, srCounter, dec, deca)
            If numAnalogChannelsEnabled > 0 Then
                ' Example: one channel with counters 375, 160 and 1 gives 60E6 × 1 / 60000 = 1000
                ' samples per second. With no channels the rate stays 0 after the message and the
                ' counters are still applied; zero counters from a failed search make the rate
                ' infinite, which fails the test below.
                acquisitionRate = BASE_CLOCK_FREQUENCY * numAnalogChannelsEnabled / (srCounter * dec * deca)
            Else
                MsgBox("no channels enabled")
            End If
            If acquisitionRate <= DI2104.MAX_THROUGHPUT Then
                ' The counters go straight into the fields, bypassing the range check and clamps
                ' of the BurstRateDivider, DecimationFactor and AveragingCounter setters.
                _burstrateDivider = srCounter
                _decimationFactor = dec
                _averagingCounter = deca
                SetSampleInterval = foundInterval1
                _sampleInterval = foundInterval1

                packetSize = _decimationFactor * _averagingCounter
            Else ' the desired interval is too high
                MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
            End If

        Catch ex As System.Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Reports intervals from 1 / 160000 = 6.25E-06 s up to 1024 s, which is the 6.144E+10-tick
    ''' search cap divided by 60E6. A new Range object is built on each call.
    ''' </summary>
    Private Function GetSampleIntervalRange() As Range(Of Double)
        Dim _sampleRate As New Range(Of Double)
        Try
            Dim rate As Double = 1024.0
            _sampleRate.Maximum = rate
            rate = 1.0 / 160000.0
            _sampleRate.Minimum = rate
        Catch ex As System.Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim temp As String = ex.Message
        End Try
        Return _sampleRate
    End Function

#Region "Properties"

    Public Property Connection As IConnection Implements IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(value As IConnection)
            _Connection = value
        End Set
    End Property

    ''' <summary>
    ''' Private, yet reachable through IDevice; _sampleIntervalMode keeps its initial 0 within this
    ''' class.
    ''' </summary>
    Private ReadOnly Property sampleIntervalMode As Integer Implements IDevice.sampleIntervalMode
        Get
            Return _sampleIntervalMode
        End Get
    End Property

    ''' <summary>
    ''' The getter derives the interval from the three counters; the setter only stores
    ''' _sampleInterval, so the value read back changes only through SetSampleInterval or the
    ''' individual counter properties.
    ''' </summary>
    Public Property SampleInterval As Double Implements IDevice.SampleInterval
        Get
            Return GetSampleInterval()
        End Get
        Set(value As Double)
            _sampleInterval = value
        End Set
    End Property

    Public ReadOnly Property SampleIntervalRange As Range(Of Double) Implements IDevice.SampleIntervalRange
        Get
            Return GetSampleIntervalRange()
        End Get

    End Property

    Public Property DecimationFactor As Integer Implements IDevice.DecimationFactor
        Get
            Return _decimationFactor
        End Get
        Set(value As Integer)
            ' Values above 512 are clamped to 512; anything else, zero and negatives included, is
            ' stored as given.
            If value > DI2104.MAX_DEC_VALUE Then
                _decimationFactor = DI2104.MAX_DEC_VALUE
            Else
                _decimationFactor = value
            End If
        End Set
    End Property

    Public Property AveragingCounter As Integer Implements IDevice.AveragingCounter
        Get
            Return _averagingCounter
        End Get
        Set(value As Integer)
            ' Values above 32767 are clamped; e.g. 40000 becomes 32767.
            If value > _maxAveragingCounter Then
                _averagingCounter = _maxAveragingCounter ' 32767 is the Maximum averaging counter
            Else
                _averagingCounter = value
            End If
        End Set
    End Property

    Public Property BurstRateDivider As Integer
        Get
            Return _burstrateDivider
        End Get
        Set(value As Integer)
            ' Values that _burstRateDividerRange, set to 375..65535 by the constructors, does not
            ' contain are dropped without notice and the previous divider stays.
            If _burstRateDividerRange.ContainsValue(value) Then
                _burstrateDivider = value
            End If
        End Set
    End Property

    Public ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
        Get
            Return _Running
        End Get
    End Property

    ''' <summary>
    ''' Reads HardwareRev, which may query the device on first use, and parses it as hexadecimal:
    ''' "4E" is 78 and qualifies, "4D" is 77 and does not. The result is recomputed on every read.
    ''' </summary>
    Public ReadOnly Property StandaloneSupported As Boolean Implements IDevice.StandaloneSupported
        Get
            If Val("&H" & Me.HardwareRev) >= DI2104.HARDWARE_REV_STAND_ALONE_SUPPORTED Then
                _StandaloneFlag = True
            Else
                _StandaloneFlag = False
            End If
            Return _StandaloneFlag
        End Get
    End Property

    Public ReadOnly Property EthernetSupported As Boolean Implements IDevice.EthernetSupported
        Get
            Dim initialState As Boolean = False
            ' Over USB, Ethernet needs revision &H100 (256) or higher. A UDP connection counts as
            ' supported without asking. Over USB the device is asked with "info E", and any "1" in
            ' the reply counts as supported.
            If _Connection.GetType() Is GetType(UDPConnection) OrElse Val("&H" & Me.HardwareRev) >= DI2104.HARDWARE_REV_ETHERNET_SUPPORTED Then
                If _Connection.GetType() Is GetType(UDPConnection) Then
                    _ethernetSupportedFlag = True
                Else
                    ' The device is opened only when closed and closed again only in that case,
                    ' the same rule as the revision and key queries.
                    If Not DirectCast(_Connection, LibUSBConnection).IsConnected Then
                        DirectCast(_Connection, LibUSBConnection).Connect()
                    Else
                        initialState = True
                    End If
                    Dim commandString As String = "info E"
                    Dim myString1 As String
                    myString1 = SendCommandWithEcho(commandString, 1, 200)
                    If myString1.Contains("1") Then
                        _ethernetSupportedFlag = True
                    Else
                        _ethernetSupportedFlag = False
                    End If
                    If Not initialState Then
                        DirectCast(_Connection, LibUSBConnection).Disconnect()
                    End If
                End If
            Else
                _ethernetSupportedFlag = False
            End If
            Return _ethernetSupportedFlag
        End Get
    End Property

    ''' <summary>
    ''' Plain flag, True by default, with no device query behind it.
    ''' </summary>
    Public Property SyncSupported As Boolean
        Get
            Return _syncSupportedFlag
        End Get
        Set(value As Boolean)
            _syncSupportedFlag = value
        End Set
    End Property

    Public ReadOnly Property RecordOnPUSupported As Boolean Implements IDevice.RecordOnPUSupported
        Get
            ' The revision must parse to &HFF (255) or more: "FF" qualifies, "FE" (254) does not;
            ' like StandaloneSupported, reading this may trigger the revision query.
            If Val("&H" & Me.HardwareRev) >= DI2104.HARDWARE_REV_RECORD_ON_PU_SUPPORTED Then
                _recordOnPUSupportedFlag = True
            Else
                _recordOnPUSupportedFlag = False
            End If
            Return _recordOnPUSupportedFlag
        End Get
    End Property

    ''' <summary>
    ''' The getter hands out the stored list itself, so a caller that changes it changes the
    ''' device's serial numbers.
    ''' </summary>
    Public Property SerialNumber As List(Of String) Implements IDevice.SerialNumber
        Get
            Return _serialNumber
        End Get
        Set(value As List(Of String))
            _serialNumber = value
        End Set
    End Property

    Public Property Status As Integer Implements IDevice.Status
        Get
            Return _status
        End Get
        Set(value As Integer)
            _status = value
        End Set
    End Property

    ''' <summary>
    ''' Lazily read: GetKey runs only while _key is empty, so an empty answer makes the next read
    ''' query the device again.
    ''' </summary>
    Public ReadOnly Property Key As String Implements IDevice.Key
        Get
            If _key = "" Then

                _key = GetKey()
            End If
            Return _key
        End Get
    End Property

    Public ReadOnly Property BaseClockFrequency As Double Implements IDevice.BaseClockFrequency
        Get
            Return DI2104.BASE_CLOCK_FREQUENCY
        End Get
    End Property

    Public ReadOnly Property ModelNumber As String Implements IDevice.ModelNumber
        Get
            Return _ModelNumber
        End Get
    End Property
    ''' <summary>
    ''' Set only from outside; LocaltimeSupported converts it with CDbl.
    ''' </summary>
    Public Property FirmwareRev As String Implements IDevice.FirmwareRev
        Get
            Return _firwareRev
        End Get
        Set(value As String)
            _firwareRev = value
        End Set
    End Property

    ''' <summary>
    ''' Cached revision: the device is asked only while _HardwareRev is empty. Over USB a "timeout"
    ''' result is cleared so the next read retries; over UDP whatever GetHardwareRev returns, empty
    ''' string included, is stored; any other connection type leaves it empty.
    ''' </summary>
    Public ReadOnly Property HardwareRev As String Implements IDevice.HardwareRev
        Get
            Dim count As Integer = 3
            If Me._HardwareRev = "" Then
                If TypeOf Me._Connection Is LibUSBConnection Then
                    Me._HardwareRev = Me.GetHardwareRev(DirectCast(Me._Connection, LibUSBConnection))
                    If Me._HardwareRev = "timeout" Then
                        Me._HardwareRev = ""
                    End If
                ElseIf TypeOf Me._Connection Is UDPConnection Then
                    Me._HardwareRev = Me.GetHardwareRev(DirectCast(Me._Connection, UDPConnection))
                End If
            End If
            Return _HardwareRev

        End Get
    End Property
    Public ReadOnly Property Channels As List(Of Channels.IChannel) Implements IDevice.Channels
        Get
            ' Each read returns a new list, so adding or removing items does not change the
            ' device, but the channel objects are shared and changes such as Enabled take effect
            ' on the device.
            Return New List(Of Channels.IChannel)(_Channels)
        End Get
    End Property
    ''***********************************************************************
    ''Storage
    Public Property FileFormat As Pribero.Storage.FileFormat Implements Pribero.Storage.IStorage.FileFormat
        Get
            Return _fileFormat
        End Get
        Set(value As Pribero.Storage.FileFormat)
            Me._fileFormat = value
        End Set
    End Property
    Public Property FileSize As Long Implements Pribero.Storage.IStorage.FileSize
        Get
            Return _fileSize
        End Get
        Set(value As Long)
            _fileSize = value
        End Set
    End Property
    Public Property HeaderSize As Long Implements Pribero.Storage.IStorage.HeaderSize
        Get
            ' The field is Integer while the property is Long; the setter narrows, and a value
            ' outside Integer range throws OverflowException under VB's default overflow checking.
            Return _headerSize
        End Get
        Set(value As Long)
            _headerSize = value
        End Set
    End Property
    Public Property RecordingLength As Long Implements Pribero.Storage.IStorage.RecordingLength
        Get
            Return _recordingLength
        End Get
        Set(value As Long)
            _recordingLength = value
        End Set
    End Property
    Public Property RecordingMode As Pribero.Storage.RecordingMode Implements Pribero.Storage.IStorage.RecordingMode
        Get
            Return _recordingMode
        End Get
        Set(value As Pribero.Storage.RecordingMode)
            _recordingMode = value
        End Set
    End Property
    ''************************************************************************
    ''ITrigger
    Public Property Enabled As Integer Implements Pribero.Trigger.ITrigger.Enabled
        Get
            ' Trigger enable is an Integer from ITrigger, separate from each channel's Boolean
            ' Enabled.
            Return Me._triggerEnabled
        End Get
        Set(value As Integer)
            Me._triggerEnabled = value
        End Set
    End Property
    Public Property ChannelNumber As Integer Implements Pribero.Trigger.ITrigger.ChannelNumber
        Get
            Return _triggerChannel
        End Get
        Set(value As Integer)
            _triggerChannel = value
        End Set
    End Property
    Public Property ChannelIndex As Integer Implements Pribero.Trigger.ITrigger.ChannelIndex
        Get
            Return _triggerIndex
        End Get
        Set(value As Integer)
            _triggerIndex = value
        End Set
    End Property
    Public Property HysteresisValue As Double Implements Pribero.Trigger.ITrigger.HysteresisValue
        Get
            Return _triggerHysteresis
        End Get
        Set(value As Double)
            _triggerHysteresis = value
        End Set
    End Property
    Public Property Level As Double Implements Pribero.Trigger.ITrigger.Level
        Get
            Return _triggerLevel
        End Get
        Set(value As Double)
            _triggerLevel = value
        End Set
    End Property
    Public Property PostTriggerLength As UInteger Implements Pribero.Trigger.ITrigger.PostTriggerLength
        Get
            Return _postTriggerLength
        End Get
        Set(value As UInteger)
            _postTriggerLength = value
        End Set
    End Property
    Public Property PreTriggerLength As UInteger Implements Pribero.Trigger.ITrigger.PreTriggerLength
        Get
            Return _preTriggerLength
        End Get
        Set(value As UInteger)
            _preTriggerLength = value
        End Set
    End Property
    Public Property ReArm As Boolean Implements Pribero.Trigger.ITrigger.ReArm
        Get
            Return _triggerReArm
        End Get
        Set(value As Boolean)
            _triggerReArm = value
        End Set
    End Property
    Public Property Slope As Integer Implements Pribero.Trigger.ITrigger.Slope
        Get
            Return _TriggerSlope
        End Get
        Set(value As Integer)
            _TriggerSlope = value
        End Set
    End Property
    Public Property Units As String Implements Pribero.Trigger.ITrigger.Units
        Get
            Return _triggerUnits
        End Get
        Set(value As String)
            _triggerUnits = value
        End Set
    End Property
    Public ReadOnly Property PossibleHysteresisValues As List(Of Double) Implements Pribero.Trigger.ITrigger.PossibleHysteresisValues
        Get
            ' Returns the stored list itself; a caller that changes it changes what later readers
            ' see.
            Return _possibleHysteresisValues
        End Get
    End Property
    Public Property RemoteStorageEnabled As Integer Implements Pribero.Storage.IStorage.RemoteStorageEnabled
        Get
            Return _remoteStorageEnabled
        End Get
        Set(value As Integer)
            _remoteStorageEnabled = value
        End Set
    End Property
    Public Property RemoteStorageLevel As Integer Implements Pribero.Storage.IStorage.RemoteStorageLevel
        Get
            Return _remoteStorageLevel
        End Get
        Set(value As Integer)
            _remoteStorageLevel = value
        End Set
    End Property
    Public ReadOnly Property MaxThroughput As Double Implements Pribero.Storage.IStorage.MaxThroughput
        Get
            ' Index 5 is the frequency channel, as the constructors add it sixth; enabling it
            ' lowers the reported limit from 160000 to 40000.
            If Me.Channels(5).Enabled Then
                Return DI2104.MAX_THROUGHPUT_WITH_RATE
            Else
                Return DI2104.MAX_THROUGHPUT
            End If
        End Get
    End Property

    Public Property VeiwerAvailable As Boolean Implements Pribero.Storage.IStorage.VeiwerAvailable
        Get
            Return _viewerAvailable
        End Get
        Set(value As Boolean)
            _viewerAvailable = value
        End Set
    End Property
    ''***************************************************************************************
    ''ITimedStorage
    Public Property StartDateTime As Date Implements ITimedStorage.StartDateTime
        Get
            Return _startDateTime
        End Get
        Set(value As Date)
            _startDateTime = value
        End Set
    End Property
    Public Property endDateTime As Date Implements ITimedStorage.endDateTime
        Get
            Return _endDateTime
        End Get
        Set(value As Date)
            _endDateTime = value
        End Set
    End Property
    Public Property DailyRecordFlag As Boolean Implements ITimedStorage.DailyRecordFlag
        Get
            Return _dailyRecordFlag
        End Get
        Set(value As Boolean)
            _dailyRecordFlag = value
        End Set
    End Property
    Public Property TimedStorageFlag As Boolean Implements ITimedStorage.TimedStorageFlag
        Get
            Return _timedStorageFlag
        End Get
        Set(value As Boolean)
            _timedStorageFlag = value
        End Set
    End Property
    Public ReadOnly Property UTCSupportFlag As Boolean Implements ITimedStorage.UTCSupportFlag
        Get
            Return _UTCSupportFlag
        End Get
    End Property
    Public Property UTCFlag As Boolean Implements ITimedStorage.UTCFlag
        Get
            Return _UTCFlag
        End Get
        Set(value As Boolean)
            _UTCFlag = value
        End Set
    End Property

    Public Property RecordOnPowerUp As Boolean Implements Pribero.Storage.IStorage.RecordOnPowerUp
        Get
            Return _recordOnPowerUpFlag
        End Get
        Set(value As Boolean)
            _recordOnPowerUpFlag = value
        End Set
    End Property

    Public ReadOnly Property LocaltimeSupported As Boolean Implements Pribero.Storage.IStorage.LocaltimeSupported
        Get
            ' FirmwareRev must hold a number in the current culture's format; an empty string counts
            ' as not supported. As a Single, 1.39 widens to about 1.3899999857, so firmware "1.39"
            ' qualifies.
            If FirmwareRev <> "" AndAlso CDbl(FirmwareRev) >= FIRMWARE_REV_UTC_SUPPORTED Then
                ' Apart from the second constructor, this getter is the one place that assigns
                ' _UTCSupportFlag, so UTCSupportFlag reflects the last read of this property.
                _UTCSupportFlag = True
            Else
                _UTCSupportFlag = False
            End If
            Return _UTCSupportFlag
        End Get
    End Property

#End Region

#Region "Channels"

    ''' <summary>
    ''' One ±10 V analog input. It offers a single input range with gain index 0, converts raw
    ''' counts with a slope of 20 / 16384 = 0.001220703125 and an offset of 0, and keeps sensor
    ''' scaling (m, b and the sensor ranges) as plain values. Initialize restores the construction
    ''' defaults and also copies the input range into both sensor ranges.
    ''' </summary>
    Private Class DI2104AnalogIn
        Implements IChannel
        Implements Channels.IAnalogVoltage
        Implements Channels.IIn
        Implements Channels.ISensor
        Implements IWelrovanChannel
        Private _number As Integer
        ''' <summary>
        ''' Raw data span of a signed 16-bit sample.
        ''' </summary>
        Private _dataRange As New Range(Of Double)(-(32768), 32767)
        Private _enabled As Boolean = False
        Private _oversamplingFactor As Double = 0.0
        Private _oversamplingMethod As KeyValuePair(Of Integer, String)
        Private _sampleRate As Double = 1
        Private _supportedTypes As New List(Of Type)
        Private _available As Boolean = True
        Private _inputRange As New Range(Of Double)(-10, 10)
        Private _possibleInputRanges As New List(Of Range(Of Double))
        Private _sensorInputRange As New Range(Of Double)(-10, 10)
        Private _sensorOutputRange As New Range(Of Double)(-10, 10)
        Private _sensorOutputUnits As String = "Volts"
        Private _sensorInputUnits As String = "Volts"
        Private _annotation As String = " "
        ''' <summary>
        ''' Reporting methods keyed by code; the constructors and Initialize take the entry at
        ''' position 1 of the dictionary's enumeration as the default.
        ''' </summary>
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
        Private _units As String = "Volts"
        Private _m As Double = 1.0
        Private _b As Double = 0.0
        Private _changedFlag As Boolean = False
        Private _windowSlope As Single = 1.0!
        Private _windowOffset As Single = 0.0!
        ''' <summary>
        ''' The field default equals what the constructors compute: (10 − −10) / 16384.
        ''' </summary>
        Private _euSlope As Double = 1.220703125E-03
        Private _euOffset As Double = 0.0#
        Private _engineeringUnits As String = "Volts"
        Private _physicalChannel As Integer = 1
        Private _mvFullScaleIndex As Integer = 1
        Private _gainIndex As Integer = 0
        Private _acquisitionMode As Integer = &H1
        Private _thermocoupleIndex As Integer = 0
        ''' <summary>
        ''' physicalChannel follows the channel number, so the device's analog channels 0..3 get
        ''' physical channels 0..3.
        ''' </summary>
        Public Sub New(ByVal number As Integer)
            _number = number
            _possibleInputRanges.Add(New Range(Of Double)(-10, 10))
            _supportedTypes.Add(GetType(DI2104AnalogIn))
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1.0
            _windowOffset = 0.0
            ' The offset is the range midpoint over 16384 × 2; for the symmetric ±10 V range it is
            ' 0.
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (16384.0 * 2)
            _engineeringUnits = "Volts"
            _physicalChannel = number
            _mvFullScaleIndex = 1
            _gainIndex = 0
            _acquisitionMode = 0
            _thermocoupleIndex = 0
        End Sub
        ''' <summary>
        ''' Parameterless form: _number is assigned from Number, which returns _number itself, so
        ''' the channel number and physical channel both stay 0.
        ''' </summary>
        Public Sub New()
            _number = Number
            _possibleInputRanges.Add(New Range(Of Double)(-10, 10))
            _supportedTypes.Add(GetType(DI2104AnalogIn))
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1.0
            _windowOffset = 0.0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (16384.0 * 2)
            _engineeringUnits = "Volts"
            _physicalChannel = Number
            _mvFullScaleIndex = 1
            _gainIndex = 0
            _acquisitionMode = 0
            _thermocoupleIndex = 0
        End Sub
        ''' <summary>
        ''' Resets settings and returns 0; an exception is logged and gives -1. The channel number
        ''' and Enabled are left as they were.
        ''' </summary>
        Public Function Initialize() As Integer Implements IChannel.Initialize
            Dim myReturn As Integer = 0
            Try
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (16384.0 * 2)
                _engineeringUnits = "Volts"
                _physicalChannel = Number
                _mvFullScaleIndex = 1
                _gainIndex = 0
                _acquisitionMode = 0
                _thermocoupleIndex = 0
                _sensorInputRange.Maximum = _inputRange.Maximum
                _sensorInputRange.Minimum = _inputRange.Minimum
                _sensorOutputRange.Maximum = _inputRange.Maximum
                _sensorOutputRange.Minimum = _inputRange.Minimum
            Catch ex As System.Exception
                myReturn = -1
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return myReturn
        End Function

        Public ReadOnly Property DataRange As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _dataRange
            End Get
        End Property

        Public Property Enabled As Boolean Implements IChannel.Enabled
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
            End Set
        End Property

        Public ReadOnly Property Number As Integer Implements IChannel.Number
            Get
                Return _number
            End Get
        End Property

        Public Property OversamplingFactor As Double Implements IChannel.OversamplingFactor
            Get
                Return _oversamplingFactor
            End Get
            Set(value As Double)
                _oversamplingFactor = value
            End Set
        End Property

        Public Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
            Get
                Return _oversamplingMethod
            End Get
            Set(value As KeyValuePair(Of Integer, String))
                _oversamplingMethod = value
            End Set
        End Property

        Public Property Annotation As String Implements IChannel.Annotation
            Get
                Return _annotation
            End Get
            Set(value As String)
                _annotation = value
            End Set
        End Property

        Public Property Units As String Implements IChannel.Units
            Get
                Return _units
            End Get
            Set(value As String)
                ' Units longer than five characters are cut to five, so "Millivolts" becomes
                ' "Milli". value.Count counts characters through LINQ, so a Nothing value throws.
                If value.Count > 5 Then
                    Dim temp As String = value.Substring(0, 5)
                    _units = temp
                Else
                    _units = value
                End If
            End Set
        End Property

        Public ReadOnly Property SupportedTypes As List(Of Type) Implements IChannel.SupportedTypes
            Get
                ' A fresh copy each time, so callers cannot change the supported list.
                Dim temp As New List(Of Type)(_supportedTypes)
                Return temp
            End Get
        End Property

        Public ReadOnly Property Available As Integer Implements Channels.IIn.Available
            Get
                ' _available is Boolean; converting True to Integer gives -1 in VB, so an
                ' available channel reports -1.
                Return _available
            End Get
        End Property

        Private _inputRangeIndex As Integer = 0
        Private _possibleGainIndexes As New List(Of Integer) From {0}
        Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
            Get
                Return _inputRangeIndex
            End Get
            Set(value As Integer)
                ' Only indexes of existing entries in PossibleInputRanges are accepted; with the
                ' one ±10 V range only 0 passes.
                If value >= 0 And value < Me.PossibleInputRanges.Count Then
                    _inputRangeIndex = value
                End If
            End Set
        End Property
        Public Property InputRange As Range(Of Double) Implements Channels.IIn.InputRange
            Get
                ' The getter refreshes and returns the same _inputRange object each time, so a
                ' caller holding it sees later changes; the setter ignores its value.
                _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
                _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                Return _inputRange
            End Get
            Set(value As Range(Of Double))

            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements Channels.IIn.PossibleInputRanges
            Get
                Return _possibleInputRanges
            End Get
        End Property

        Public ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements Channels.IIn.PossibleReportingMethods
            Get
                Return _possibleOversamplingModes
            End Get
        End Property

#Region "Sensor Interface"

        Public Property SensorInputRange As Range(Of Double) Implements Channels.ISensor.SensorInputRange
            Get
                Return _sensorInputRange ' inputrange
            End Get
            Set(value As Range(Of Double))
                _sensorInputRange.Maximum = value.Maximum
                _sensorInputRange.Minimum = value.Minimum
            End Set
        End Property

        Public Property SensorOutputRange As Range(Of Double) Implements Channels.ISensor.SensorOutputRange
            Get
                Return _sensorOutputRange ' output Volts range
            End Get
            Set(value As Range(Of Double))
                _sensorOutputRange.Maximum = value.Maximum
                _sensorOutputRange.Minimum = value.Minimum
            End Set
        End Property

        Public Property SensorOutputUnits As String Implements Channels.ISensor.SensorOutputUnits
            Get
                Return _sensorOutputUnits ' volts or mv constant
            End Get
            Set(value As String)
                _sensorOutputUnits = value
            End Set
        End Property

        Public Property SensorUnits As String Implements Channels.ISensor.SensorUnits
            Get
                Return _sensorInputUnits ' units constant
            End Get
            Set(value As String)
                _sensorInputUnits = value
            End Set
        End Property

#End Region

        Public Property m As Double Implements Channels.ISensor.m
            Get
                Return _m
            End Get
            Set(value As Double)
                _m = value
            End Set
        End Property

        Public Property b As Double Implements Channels.ISensor.b
            Get
                Return _b
            End Get
            Set(value As Double)
                _b = value
            End Set
        End Property

        Public Property changedFlag As Boolean Implements IWelrovanChannel.changedFlag
            Get
                Return _changedFlag
            End Get
            Set(value As Boolean)
                _changedFlag = value
            End Set
        End Property

        Public Property acquisitionMode As Byte Implements IWelrovanChannel.acquisitionMode
            Get
                Return _acquisitionMode
            End Get
            Set(value As Byte)
                _acquisitionMode = value And HARDWARE_REV_RECORD_ON_PU_SUPPORTED
            End Set
        End Property

        Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
            Get
                ' Reports the gain index paired with the current input-range index; the lists are
                ' parallel, so entry i of _possibleGainIndexes belongs to entry i of
                ' PossibleInputRanges.
                Return _possibleGainIndexes(_inputRangeIndex)
            End Get
            Set(value As Byte)
                Dim i As Integer = 0
                ' value is a Byte, so And 65535 leaves it unchanged.
                _gainIndex = value And 65535
                For i = 0 To _possibleGainIndexes.Count - 1
                    If _gainIndex = _possibleGainIndexes(i) Then
                        Exit For
                    End If
                Next
                ' If nothing matched, the loop ended with i equal to Count, which sends the index
                ' back to 0; e.g. 0 selects index 0, and 5 also falls back to 0.
                If i < _possibleGainIndexes.Count Then
                    _inputRangeIndex = i
                Else
                    _inputRangeIndex = 0
                End If
                _inputRange.Minimum = Me.PossibleInputRanges(_inputRangeIndex).Minimum ' Use new property to set appropriate values
                _inputRange.Maximum = Me.PossibleInputRanges(_inputRangeIndex).Maximum
            End Set
        End Property

        Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
            Get
                Return _engineeringUnits
            End Get
            Set(value As String)
                ' Engineering units are always exactly five characters: "V" becomes "V" plus four
                ' spaces, an empty string becomes five spaces, and longer text is cut to five.
                If value.Length > 5 Then
                    _engineeringUnits = value.Substring(0, 5)
                ElseIf value.Length < 1 Then
                    _engineeringUnits = Space(5)
                Else
                    _engineeringUnits = value & Space(5 - value.Length)
                End If
            End Set
        End Property

        Public Property euOffset As Double Implements IWelrovanChannel.euOffset
            Get
                Return _euOffset
            End Get
            Set(value As Double)
                _euOffset = value
            End Set
        End Property

        Public Property euSlope As Double Implements IWelrovanChannel.euSlope
            Get
                Return _euSlope
            End Get
            Set(value As Double)
                _euSlope = value
            End Set
        End Property
        Public Property mvFullScale As Byte Implements IWelrovanChannel.mvFullScale
            Get
                Return _mvFullScaleIndex
            End Get
            Set(value As Byte)
                _mvFullScaleIndex = value And HARDWARE_REV_RECORD_ON_PU_SUPPORTED
            End Set
        End Property

        Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
            Get
                Return _physicalChannel
            End Get
            Set(value As Byte)
                _physicalChannel = value And HARDWARE_REV_RECORD_ON_PU_SUPPORTED
            End Set
        End Property

        Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
            Get
                Return _thermocoupleIndex
            End Get
            Set(value As Byte)
                _thermocoupleIndex = value And HARDWARE_REV_RECORD_ON_PU_SUPPORTED
            End Set
        End Property

        Public Property windowOFfset As Single Implements IWelrovanChannel.windowOFfset
            Get
                Return _windowOffset
            End Get
            Set(value As Single)
                _windowOffset = value
            End Set
        End Property

        Public Property windowSlope As Single Implements IWelrovanChannel.windowSlope
            Get
                Return _windowSlope
            End Get
            Set(value As Single)
                _windowSlope = value
            End Set
        End Property

        Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
            Get
                ' Always False; the setter ignores its value.
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

        Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

        Public Property unipolarFlag As Boolean Implements Channels.IAnalogVoltage.unipolarFlag
            Get
                ' Always False, so the channel always reports bipolar; the setter ignores its
                ' value.
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

    End Class
    ''' <summary>
    ''' Digital input channel with a fixed -128..128 range, units "LSB  ", acquisition mode 40
    ''' (&amp;H28) and ports 0..6. Its Units, InputRangeIndex and acquisitionMode setters ignore
    ''' their values, and InputRange copies bounds into the existing range object. The raw
    ''' conversion slope is 256 / 16384 = 0.015625.
    ''' </summary>
    Private Class DI2104DigitalIn
        Implements IChannel
        Implements IDigital
        Implements Channels.IIn
        Implements IWelrovanChannel
        Private _number As Integer
        Private _priberoRange As New Range(Of Double)(-32768, 32767)
        Private _enabled As Boolean = False
        Private _oversamplingFactor As Double = 0.0
        Private _oversamplingMethod As KeyValuePair(Of Integer, String)
        Private _sampleRate As Double = 1.0
        Private _supportedTypes As New List(Of Type)
        Private _available As Boolean = True
        Private _inputRange As New Range(Of Double)(-128, 128)
        Private _possibleInputRanges As New List(Of Range(Of Double))
        Private _iODirection As Integer = 0
        Private _annotation As String = " "
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
        Private _units As String = "LSB  "
        Private _ports As New Range(Of Integer)(0, 6)
        Private _changedFlag As Boolean = False
        Private _windowSlope As Single = 1.0!
        Private _windowOffset As Single = 0.0!
        Private _euSlope As Double = 1.220703125E-03
        Private _euOffset As Double = 0.0#
        Private _engineeringUnits As String = "LSB  "
        Private _physicalChannel As Integer = 9
        Private _mvFullScaleIndex As Integer = 0
        Private _gainIndex As Integer = 0
        Private _acquisitionMode As Integer = &H28
        Private _thermocoupleIndex As Integer = 0
        ''' <summary>
        ''' The device creates this as channel 4, so physicalChannel is 4.
        ''' </summary>
        Public Sub New(ByVal number As Integer)
            _number = number
            _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
            _supportedTypes.Add(GetType(DI2104DigitalIn))
            _iODirection = 0
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1.0
            _windowOffset = 0.0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (16384.0 * 2)
            _engineeringUnits = "LSB  "
            _physicalChannel = number
            _mvFullScaleIndex = 0
            _gainIndex = 0
            _acquisitionMode = 40
            _thermocoupleIndex = 0
        End Sub
        ''' <summary>
        ''' The parameterless form never assigns _number, so Number and physicalChannel stay 0.
        ''' </summary>
        Public Sub New()
            _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
            _supportedTypes.Add(GetType(DI2104DigitalIn))
            _iODirection = 0
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1.0
            _windowOffset = 0.0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (16384.0 * 2)
            _engineeringUnits = "LSB  "
            _physicalChannel = Number
            _mvFullScaleIndex = 0
            _gainIndex = 0
            _acquisitionMode = 40
            _thermocoupleIndex = 0
        End Sub
        ''' <summary>
        ''' Resets settings to construction defaults; returns -1 only after logging an exception.
        ''' </summary>
        Public Function Initialize() As Integer Implements IChannel.Initialize
            Dim myReturn As Integer = 0
            Try
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (16384.0 * 2)
                _engineeringUnits = "LSB  "
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = 40
                _thermocoupleIndex = 0
            Catch ex As System.Exception
                myReturn = -1
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return myReturn
        End Function

        Public ReadOnly Property Available As Integer Implements Channels.IIn.Available
            Get
                Return _available
            End Get
        End Property

        Public Property Annotation As String Implements IChannel.Annotation
            Get
                Return _annotation
            End Get
            Set(value As String)
                _annotation = value
            End Set
        End Property

        Public ReadOnly Property DataRange As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _priberoRange
            End Get
        End Property

        Public Property Enabled As Boolean Implements IChannel.Enabled
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
            End Set
        End Property

        Public ReadOnly Property Number As Integer Implements IChannel.Number
            Get
                Return _number
            End Get
        End Property

        Public Property OversamplingFactor As Double Implements IChannel.OversamplingFactor
            Get
                Return _oversamplingFactor
            End Get
            Set(value As Double)
                _oversamplingFactor = value
            End Set
        End Property

        Public Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
            Get
                Return _oversamplingMethod
            End Get
            Set(value As KeyValuePair(Of Integer, String))
                _oversamplingMethod = value
            End Set
        End Property

        Public ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements Channels.IIn.PossibleReportingMethods
            Get
                Return _possibleOversamplingModes
            End Get
        End Property

        Public ReadOnly Property SupportedTypes As List(Of Type) Implements IChannel.SupportedTypes
            Get
                Dim temp As New List(Of Type)(_supportedTypes)
                Return temp
            End Get
        End Property
        Public Property Direction As Integer Implements IDigital.Direction
            Get
                Return _iODirection
            End Get
            Set(value As Integer)
                _iODirection = value
            End Set
        End Property

        Public Property Units As String Implements IChannel.Units
            Get
                Return _units
            End Get
            Set(value As String)

            End Set
        End Property
        Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
            Get
                ' Always 0, matching the single possible range.
                Return 0
            End Get
            Set(value As Integer)

            End Set
        End Property
        Public Property InputRange As Range(Of Double) Implements Channels.IIn.InputRange
            Get
                Return _inputRange
            End Get
            Set(value As Range(Of Double))
                ' Bounds are copied into the existing object, so a previously returned InputRange
                ' reference sees the new bounds.
                _inputRange.Maximum = value.Maximum
                _inputRange.Minimum = value.Minimum
            End Set
        End Property
        Public Property Ports As Range(Of Integer) Implements Channels.IDigital.Ports
            Get
                Return _ports
            End Get
            Set(value As Range(Of Integer))
                _ports = value
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements Channels.IIn.PossibleInputRanges
            Get
                Return _possibleInputRanges
            End Get
        End Property
        Public Property changedFlag As Boolean Implements IWelrovanChannel.changedFlag
            Get
                Return _changedFlag
            End Get
            Set(value As Boolean)
                _changedFlag = value
            End Set
        End Property
        Public Property acquisitionMode As Byte Implements IWelrovanChannel.acquisitionMode
            Get
                Return _acquisitionMode
            End Get
            Set(value As Byte)

            End Set
        End Property
        Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
            Get
                Return _gainIndex
            End Get
            Set(value As Byte)
                ' Unlike the analog and frequency channels, the gain index is kept as given with
                ' no range lookup; And 65535 leaves a Byte unchanged.
                _gainIndex = value And 65535
            End Set
        End Property
        Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
            Get
                Return _engineeringUnits
            End Get
            Set(value As String)
                If value.Length > 5 Then
                    _engineeringUnits = value.Substring(0, 5)
                ElseIf value.Length < 1 Then
                    _engineeringUnits = Space(5)
                Else
                    _engineeringUnits = value & Space(5 - value.Length)
                End If
            End Set
        End Property
        Public Property euOffset As Double Implements IWelrovanChannel.euOffset
            Get
                Return _euOffset
            End Get
            Set(value As Double)
                _euOffset = value
            End Set
        End Property

        Public Property euSlope As Double Implements IWelrovanChannel.euSlope
            Get
                Return _euSlope
            End Get
            Set(value As Double)
                _euSlope = value
            End Set
        End Property

        Public Property mvFullScale As Byte Implements IWelrovanChannel.mvFullScale
            Get
                Return _mvFullScaleIndex
            End Get
            Set(value As Byte)
                _mvFullScaleIndex = value And HARDWARE_REV_RECORD_ON_PU_SUPPORTED
            End Set
        End Property

        Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
            Get
                Return _physicalChannel
            End Get
            Set(value As Byte)
                _physicalChannel = value And HARDWARE_REV_RECORD_ON_PU_SUPPORTED
            End Set
        End Property

        Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
            Get
                Return _thermocoupleIndex
            End Get
            Set(value As Byte)
                _thermocoupleIndex = value And HARDWARE_REV_RECORD_ON_PU_SUPPORTED
            End Set
        End Property

        Public Property windowOFfset As Single Implements IWelrovanChannel.windowOFfset
            Get
                Return _windowOffset
            End Get
            Set(value As Single)
                _windowOffset = value
            End Set
        End Property

        Public Property windowSlope As Single Implements IWelrovanChannel.windowSlope
            Get
                Return _windowSlope
            End Get
            Set(value As Single)
                _windowSlope = value
            End Set
        End Property

        Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

        Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

    End Class
    ''' <summary>
    ''' Frequency input. It offers ten full-scale ranges from 0..10000 Hz down to 0..10 Hz, paired
    ''' by position with gain indexes 3 to 12, and starts on 0..10000 Hz, gain 3, rate 10000 and
    ''' acquisition mode 101 (&amp;H65). Rate picks a gain index from _frequencyIndex, while
    ''' gGainIndex selects an input range from _possibleGainIndexes.
    ''' </summary>
    Private Class DI2104FrequencyIn
        Implements IChannel
        Implements Channels.IIn
        Implements Channels.IFrequency
        Implements Channels.IDigital
        Implements IWelrovanChannel
        Private _number As Integer
        Private _dataRange As New Range(Of Double)(-32768, 32767)
        Private _enabled As Boolean = False
        Private _oversamplingFactor As Double = 0.0
        Private _oversamplingMethod As KeyValuePair(Of Integer, String)
        Private _sampleRate As Double = 1.0
        Private _supportedTypes As New List(Of Type)
        Private _available As Boolean = True
        Private _inputRange As New Range(Of Double)(0, 65536)
        Private _iODirection As Integer
        Private _rate As Double = 10000
        Private _possibleFrequencyRanges As New List(Of Range(Of Double))
        Private _annotation As String = " "
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
        ''' <summary>
        ''' Rate in Hz to gain index; 10000 maps to 3, which matches the default gain and the first
        ''' entry of _possibleGainIndexes.
        ''' </summary>
        Private _frequencyIndex As New Dictionary(Of Integer, Integer) From {{50000, 1}, {20000, 2}, {10000, 3}, {5000, 4}, _
                            {2000, 5}, {1000, 6}, {500, 7}, {200, 8}, {100, 9}, {50, 10}, {20, 11}, {10, 12}}
        Private _units As String = "Hz"
        Private _ports As New Range(Of Integer)(2, 2)
        Private _changedFlag As Boolean = False
        Private _windowSlope As Single = 1.0!
        Private _windowOffset As Single = 0.0!
        Private _euSlope As Double = 1.220703125E-03
        Private _euOffset As Double = 0.0#
        Private _engineeringUnits As String = "Hz"
        Private _physicalChannel As Integer = 1
        Private _mvFullScaleIndex As Integer = 0
        Private _gainIndex As Integer = 3
        Private _acquisitionMode As Integer = &H65
        Private _thermocoupleIndex As Integer = 0
        Private _newGainFlag As Boolean = False
        Private myConstants As Header.Constants = New Header.Constants
        Private _baseFrequency As Double = 100000.0
        ''' <summary>
        ''' The device creates this as channel 5, so physicalChannel is 5. The range 0..10000
        ''' replaces the field's 0..65536, giving a slope of 10000 / 16384 = 0.6103515625 and an
        ''' offset of 10000 / 32768 = 0.30517578125.
        ''' </summary>
        Public Sub New(ByVal number As Integer)
            _number = number
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 10000))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 5000))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 2000))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 1000))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 500))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 200))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 100))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 50))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 20))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 10))
            _supportedTypes.Add(GetType(DI2104FrequencyIn))
            _iODirection = 0
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange = New Range(Of Double)(0, 10000)
            _windowSlope = 1.0!
            _windowOffset = 0.0!
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (16384.0 * 2)
            _engineeringUnits = "Hz"
            _physicalChannel = number
            _mvFullScaleIndex = 0
            _gainIndex = 3
            _acquisitionMode = 101
            _thermocoupleIndex = 0
        End Sub
        ''' <summary>
        ''' The parameterless form leaves _number at 0, so physicalChannel is 0.
        ''' </summary>
        Public Sub New()
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 10000))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 5000))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 2000))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 1000))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 500))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 200))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 100))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 50))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 20))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0, 10))
            _supportedTypes.Add(GetType(DI2104FrequencyIn))
            _iODirection = 0
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange = New Range(Of Double)(0, 10000)
            _windowSlope = 1.0!
            _windowOffset = 0.0!
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (16384.0 * 2)
            _engineeringUnits = "Hz"
            _physicalChannel = Number
            _mvFullScaleIndex = 0
            _gainIndex = 3
            _acquisitionMode = 101
            _thermocoupleIndex = 0
        End Sub
        ''' <summary>
        ''' Restores defaults by building a new 0..10000 range object, so a reference to the old
        ''' InputRange object no longer follows the channel.
        ''' </summary>
        Public Function Initialize() As Integer Implements IChannel.Initialize
            Dim myReturn As Integer = 0
            Try
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(0, 10000)
                _windowSlope = 1.0!
                _windowOffset = 0.0!
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (16384.0 * 2)
                _engineeringUnits = "Hz"
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 3
                _acquisitionMode = 101
                _thermocoupleIndex = 0
            Catch ex As System.Exception
                myReturn = -1
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return myReturn
        End Function

        Public ReadOnly Property DataRange As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _dataRange
            End Get
        End Property

        Public Property Enabled As Boolean Implements IChannel.Enabled
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
            End Set
        End Property

        Public ReadOnly Property Number As Integer Implements IChannel.Number
            Get
                Return _number
            End Get
        End Property

        Public Property OversamplingFactor As Double Implements IChannel.OversamplingFactor
            Get
                Return _oversamplingFactor
            End Get
            Set(value As Double)
                _oversamplingFactor = value
            End Set
        End Property

        Public Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
            Get
                Return _oversamplingMethod
            End Get
            Set(value As KeyValuePair(Of Integer, String))
                _oversamplingMethod = value
            End Set
        End Property

        Public Property Annotation As String Implements IChannel.Annotation
            Get
                Return _annotation
            End Get
            Set(value As String)
                _annotation = value
            End Set
        End Property

        Public Property Units As String Implements IChannel.Units
            Get
                Return _units
            End Get
            Set(value As String)
                'Do nothing
            End Set
        End Property

        Public ReadOnly Property SupportedTypes As List(Of Type) Implements IChannel.SupportedTypes
            Get
                Dim temp As New List(Of Type)(_supportedTypes)
                Return temp
            End Get
        End Property

        Public Property Direction As Integer Implements IDigital.Direction
            Get
                Return _iODirection
            End Get
            Set(value As Integer)
                'Do nothing
            End Set
        End Property

        Public ReadOnly Property Available As Integer Implements IIn.Available
            Get
                Return _available
            End Get
        End Property

        Public Property InputRange As Range(Of Double) Implements Channels.IIn.InputRange
            Get
                Return _inputRange
            End Get
            Set(value As Range(Of Double))
                ' Bounds are copied into the current object, the same one gGainIndex updates.
                _inputRange.Maximum = value.Maximum
                _inputRange.Minimum = value.Minimum
            End Set
        End Property

        Public Property Ports As Range(Of Integer) Implements Channels.IDigital.Ports
            Get
                Return _ports
            End Get
            Set(value As Range(Of Integer))
                _ports = value
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements Channels.IIn.PossibleInputRanges
            Get
                Return _possibleFrequencyRanges
            End Get
        End Property

        Public ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements Channels.IIn.PossibleReportingMethods
            Get
                Return _possibleOversamplingModes
            End Get
        End Property

        ''' <summary>
        ''' Stores the rate, then looks up the gain index with the rate converted to Integer: 1000
        ''' gives 6. A rate not among the table's keys, such as 3000, throws KeyNotFoundException
        ''' with _rate already changed.
        ''' </summary>
        Public Property Rate As Double Implements Channels.IFrequency.Rate
            Get
                Return _rate
            End Get
            Set(value As Double)
                _rate = value
                _gainIndex = _frequencyIndex(CInt(_rate))
            End Set
        End Property

        Public ReadOnly Property SupportedFrequencyRanges As List(Of Range(Of Double)) Implements Channels.IFrequency.SupportedFrequencyRanges
            Get
                Return _possibleFrequencyRanges
            End Get
        End Property
        Public Property changedFlag As Boolean Implements IWelrovanChannel.changedFlag
            Get
                Return _changedFlag
            End Get
            Set(value As Boolean)
                _changedFlag = value
            End Set
        End Property

        Public Property acquisitionMode As Byte Implements IWelrovanChannel.acquisitionMode
            Get
                Return _acquisitionMode
            End Get
            Set(value As Byte)

            End Set
        End Property

        Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
            Get
                ' Reports the gain paired with _inputRangeIndex, not the _gainIndex that Rate
                ' writes.
                Return _possibleGainIndexes(_inputRangeIndex)
            End Get
            Set(value As Byte)
                Dim gainFoundFlag As Boolean = False
                Dim i As Integer = 0
                _gainIndex = value And 65535
                For i = 0 To _possibleGainIndexes.Count - 1
                    If _gainIndex = _possibleGainIndexes(i) Then
                        gainFoundFlag = True
                        Exit For
                    End If
                Next
                ' Example: 6 is found at position 3, selecting 0..1000 Hz; a value not in the
                ' list, such as 1, falls back to position 0, 0..10000 Hz.
                If gainFoundFlag Then
                    _inputRangeIndex = i
                Else
                    _inputRangeIndex = 0
                End If
                _inputRange.Minimum = Me.PossibleInputRanges(_inputRangeIndex).Minimum ' Use new property to set appropriate values
                _inputRange.Maximum = Me.PossibleInputRanges(_inputRangeIndex).Maximum
            End Set
        End Property
        ''' <summary>
        ''' Gain indexes 3..12, paired by position with the ten frequency ranges added in the
        ''' constructors.
        ''' </summary>
        Private _possibleGainIndexes As New List(Of Integer) From {{3}, {4}, {5}, {6}, {7}, {8}, {9}, {10}, {11}, {12}}
        Private _inputRangeIndex As Integer = 0
        Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
            Get
                Return _inputRangeIndex
            End Get
            Set(value As Integer)
                ' Accepts only 0..9, one per frequency range; other values are ignored, and
                ' changing it alone does not update _inputRange.
                If value >= 0 And value < Me.PossibleInputRanges.Count Then
                    _inputRangeIndex = value
                End If
            End Set
        End Property

        Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
            Get
                Return _engineeringUnits
            End Get
            Set(value As String)
                ' Same fixed five-character rule as the analog channel; "Hz" becomes "Hz" plus
                ' three spaces.
                If value.Length > 5 Then
                    _engineeringUnits = value.Substring(0, 5)
                ElseIf value.Length < 1 Then
                    _engineeringUnits = Space(5)
                Else
                    _engineeringUnits = value & Space(5 - value.Length)
                End If
            End Set
        End Property

        Public Property euOffset As Double Implements IWelrovanChannel.euOffset
            Get
                Return _euOffset
            End Get
            Set(value As Double)
                _euOffset = value
            End Set
        End Property

        Public Property euSlope As Double Implements IWelrovanChannel.euSlope
            Get
                Return _euSlope
            End Get
            Set(value As Double)
                _euSlope = value
            End Set
        End Property

        Public Property mvFullScale As Byte Implements IWelrovanChannel.mvFullScale
            Get
                Return _mvFullScaleIndex
            End Get
            Set(value As Byte)
                _mvFullScaleIndex = value And HARDWARE_REV_RECORD_ON_PU_SUPPORTED
            End Set
        End Property

        Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
            Get
                Return _physicalChannel
            End Get
            Set(value As Byte)
                _physicalChannel = value And HARDWARE_REV_RECORD_ON_PU_SUPPORTED
            End Set
        End Property

        Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
            Get
                Return _thermocoupleIndex
            End Get
            Set(value As Byte)
                _thermocoupleIndex = value And HARDWARE_REV_RECORD_ON_PU_SUPPORTED
            End Set
        End Property

        Public Property windowOFfset As Single Implements IWelrovanChannel.windowOFfset
            Get
                Return _windowOffset
            End Get
            Set(value As Single)
                _windowOffset = value
            End Set
        End Property

        Public Property windowSlope As Single Implements IWelrovanChannel.windowSlope
            Get
                Return _windowSlope
            End Get
            Set(value As Single)
                _windowSlope = value
            End Set
        End Property

        Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

        Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property


    End Class

#End Region

End Class
#End Region


End Namespace
