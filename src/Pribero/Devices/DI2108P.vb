' Models a DI-2108P data logger, or its DI-2108PE network variant, as one object that the rest of
' the program uses as a device, a storage configuration, a trigger and a timed-storage
' configuration. Each constructor wraps either a LibUSB or a UDP connection and builds the same
' eleven channels in _Channels: analog inputs 0 to 7, then the digital input as 8, the frequency
' input as 9 and the counter input as 10. Hardware revision, key and Ethernet support are fetched
' lazily by sending text commands such as "info 3" and stripping the echoed command from the
' reply. On USB, a query opens the link when needed and closes it again only if it was closed
' before. Sample timing is held as three dividers of the 120 MHz base clock; SetSampleInterval
' picks them through FindClosestInterval, and GetSampleInterval multiplies them back into seconds.
' Most storage, trigger and timed-storage members are plain stored values that this class does not
' act on itself.
Imports System
Imports System.Text
Imports LibUsbDotNet
Imports LibUsbDotNet.Main
Imports System.Net.Sockets
Imports System.Net
Imports System.ServiceProcess
Imports WindowsApplication1.Pribero.Storage
Imports WindowsApplication1.Pribero.Trigger
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.WDHC

Namespace Pribero.Devices


''' <summary>
''' DI-2108P Datalogger
''' </summary>
''' <remarks></remarks>
Public Class DI2108P
    Implements IDevice, IStorage, ITrigger, ITimedStorage

#Region "members"

    ''' <summary>
    ''' Also the default of _ModelNumber; the network constructor replaces it with "DI-2108PE".
    ''' </summary>
    Friend Const ModelName As String = "DI-2108P"
    ''' <summary>
    ''' Every interval in this class is a whole number of ticks of this clock: seconds = burst
    ''' divider × decimation × averaging counter / 120,000,000.
    ''' </summary>
    Friend Const BASE_CLOCK_FREQUENCY As Double = 120000000  '120 MHz.
    ''' <summary>
    ''' FindClosestInterval runs its burst-divider loop up to this count, written there as the
    ''' literal 6000; 6000 × 512 × 40000 = 122,880,000,000 ticks is the largest divider product,
    ''' which is 1024 s.
    ''' </summary>
    Friend Const MAX_BURST_COUNTER As Integer = 6000    'number of scans under burst mode DecaCounter set to 1.
    ''' <summary>
    ''' Equals 120,000,000 / 160,000: with one channel enabled, a burst divider below 750 would push
    ''' the scan rate past MAX_THROUGHPUT.
    ''' </summary>
    Friend Const MIN_BURST_COUNTER As Integer = 750 'number of scans under burst mode DecaCounter set to 1.
    ''' <summary>
    ''' Upper bound on the decimation divider tried by FindClosestInterval, which writes the bound
    ''' there as the literal 512.
    ''' </summary>
    Friend Const MAX_DEC_VALUE As Integer = 512
    Friend Const MIN_DEC_VALUE As Integer = 1
    ''' <summary>
    ''' Upper bound on the averaging counter in FindClosestInterval; the same search also uses this
    ''' value, 40000, as its throughput ceiling when a frequency channel is enabled.
    ''' </summary>
    Friend Const MAX_DECA_VALUE As Integer = 40000
    Friend Const MIN_DECA_VALUE As Integer = 1
    ''' <summary>
    ''' Total samples per second across all enabled channels; SetSampleInterval refuses requests
    ''' above it, and 1 / 160000 gives the 6.25 µs minimum in GetSampleIntervalRange.
    ''' </summary>
    Friend Const MAX_THROUGHPUT As Double = 160000
    ''' <summary>
    ''' Returned by MaxThroughput while the frequency channel, index 9 of _Channels, is enabled.
    ''' </summary>
    Friend Const MAX_THROUGHPUT_WITH_RATE As Double = 40000
    ''' <summary>
    ''' Equals 120,000,000 / 40,000; FindClosestInterval starts its burst-divider loop here instead
    ''' of at MIN_BURST_COUNTER when any frequency channel is enabled.
    ''' </summary>
    Friend Const MIN_BURST_COUNTER_WITH_RATE As Integer = 3000  'with Rate Measurements, final throughput should be a minimum of 40,000. This implies a minimum Burst RateDivider of 3000
    ''' <summary>
    ''' Compared with the hardware revision read as hexadecimal, so 80 corresponds to a revision
    ''' string of "50".
    ''' </summary>
    Friend Const HARDWARE_REV_RECORD_ON_PU_SUPPORTED As Integer = 80 'starting at hardware revision 80 record On PU is supported
    ''' <summary>
    ''' LocaltimeSupported compares the parsed FirmwareRev text against this value.
    ''' </summary>
    Friend Const FIRMWARE_REV_UTC_SUPPORTED As Single = 1.39F
    ''' <summary>
    ''' The DecimationFactor setter clamps larger assignments to this value.
    ''' </summary>
    Friend Const _maxDecimationFactor As Integer = 512
    ''' <summary>
    ''' Same threshold as record-on-power-up: a hexadecimal revision of "50" or higher.
    ''' </summary>
    Friend Const HARDWARE_REV_STAND_ALONE_SUPPORTED As Integer = 80
    ''' <summary>
    ''' The revision read as hexadecimal must reach "100", which is 256, before EthernetSupported
    ''' asks the device; below that Ethernet is reported as unsupported without any query.
    ''' </summary>
    Friend Const HARDWARE_REV_ETHERNET_SUPPORTED As Integer = 256
    ''' <summary>
    ''' Replaced by 375 to 65535 in every constructor; the BurstRateDivider setter ignores values
    ''' outside it.
    ''' </summary>
    Friend _burstRateDividerRange As New Range(Of Integer)
    Private _Description As String
    Private _Running As Boolean
    ''' <summary>
    ''' The only path to the hardware; each query method branches on whether it holds a
    ''' LibUSBConnection or a UDPConnection.
    ''' </summary>
    Public WithEvents _Connection As Connections.IConnection
    Public WithEvents _UDPListener As New System.Net.Sockets.UdpClient

    Private _acquiring As Boolean = False
    Private _DataBuffer() As Short
    Private _asciData As String = ""
    ''' <summary>
    ''' Filled by copying in the constructors; the list constructor also uses its first element to
    ''' build the USB connection.
    ''' </summary>
    Friend _serialNumber As List(Of String)
    Private _dllName As String
    ''' <summary>
    ''' Set to 2 when GetSerialNumber fails outside its inner error handler; otherwise only the
    ''' Status property changes it.
    ''' </summary>
    Friend _status As Integer = 0
    Private _ModelNumber As String = ModelName
    Friend _commandBuffer() As Byte
    ''' <summary>
    ''' Empty means the key has not been fetched yet; the Key property fills it on first read.
    ''' </summary>
    Friend _key As String = ""

    Private _analogChannelsRange As New Range(Of Integer)
    Private _digitalChannelsRange As New Range(Of Integer)
    Private _rateChannelsRange As New Range(Of Integer)
    Private _counterChannelsRange As New Range(Of Integer)

    ''' <summary>
    ''' Written by the SampleInterval setter and by a successful SetSampleInterval; the
    ''' SampleInterval getter computes its value from the three dividers through GetSampleInterval
    ''' instead of reading this field.
    ''' </summary>
    Private _sampleInterval As Double = 0.001
    Private _decimationFactor As Integer = 1
    ''' <summary>
    ''' With the default dividers 60000 × 1 × 1 the interval is 60000 / 120,000,000 = 0.5 ms until
    ''' SetSampleInterval chooses new dividers.
    ''' </summary>
    Private _burstrateDivider As Integer = 60000
    Private _averagingCounter As Integer = 1    'used to increase the effective# of bits above 16.
    ''' <summary>
    ''' The AveragingCounter setter clamps to this value; SetSampleInterval writes _averagingCounter
    ''' directly.
    ''' </summary>
    Private _maxAveragingCounter As Integer = 32767

    ''' <summary>
    ''' Cached revision text; empty means not yet read, and HardwareRev queries the device again on
    ''' every read while it stays empty.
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
    ''' &amp;H600 is 1536 bytes.
    ''' </summary>
    Private _headerSize As Integer = &H600&

    Private _triggerChannel As Integer = 0
    Private _triggerIndex As Integer = 0
    Private _triggerHysteresis As Double = 0.0
    Private _triggerLevel As Double = 0.0
    Private _postTriggerLength As UInt32 = 0
    Private _preTriggerLength As UInt32 = 0
    Private _triggerReArm As Boolean = False
    Private _TriggerSlope As Integer = 0
    Private _triggerUnits As String = ""
    Private _triggerEnabled As Integer = 0
    Private _remoteStorageEnabled As Integer = 0
    Private _remoteStorageLevel As Integer = 0
    ''' <summary>
    ''' Filled from the values of HYSTERESIS_VALUES by every constructor.
    ''' </summary>
    Private _possibleHysteresisValues As List(Of Double) = New List(Of Double)
    Private _viewerAvailable As Boolean = False
    Private _firwareRev As String = ""
    ''' <summary>
    ''' Returned unchanged by the read-only sampleIntervalMode property; no member of this class
    ''' changes it.
    ''' </summary>
    Private _sampleIntervalMode As Integer = 1

    Private _recordOnPUSupportedFlag As Boolean = False
    Private _syncSupportedFlag As Boolean = True
    Private _recordOnPowerUpFlag As Boolean = False

    Private _startDateTime As Date = Now
    Private _endDateTime As Date = Now
    Private _dailyRecordFlag As Boolean = False

    Private _timedStorageFlag As Boolean = False

    Private _UTCSupportFlag As Boolean = False
    Private _UTCFlag As Boolean = True
    ''' <summary>
    ''' Index equals channel number: 0 to 7 analog, 8 digital, 9 frequency, 10 counter.
    ''' MaxThroughput relies on the frequency channel sitting at index 9.
    ''' </summary>
    Private _Channels As New List(Of Channels.IChannel)
    ''' <summary>
    ''' Sixteen entries keyed 0 to 15; only the values are used, copied into
    ''' _possibleHysteresisValues as Doubles.
    ''' </summary>
    Private HYSTERESIS_VALUES As New Dictionary(Of Integer, Integer) From {{0, 0}, {1, 16}, {2, 32}, {3, 48}, {4, 64}, {5, 96}, {6, 144}, {7, 208}, {8, 304}, {9, 448}, {10, 640}, {11, 928}, {12, 1344}, {13, 1592}, {14, 2816}, {15, 4080}}
#End Region

    ''' <summary>
    ''' Builds a USB device. The connection is made from the first serial number in the list, while
    ''' every serial number in the list is kept in _serialNumber.
    ''' </summary>
    Public Sub New(ByVal myUSBDevice As LibUsbDotNet.Main.UsbRegistry, ByVal serialNumber As List(Of String))
        ' The list must hold at least one entry; indexing an empty list throws before any other
        ' field is set.
        _Connection = New LibUSBConnection(myUSBDevice, serialNumber(0))
        _Description = ""
        _Running = False
        _acquiring = False
        _serialNumber = New List(Of String)
        For Each serial As String In serialNumber
            _serialNumber.Add(serial)
        Next
        Dim channel As IChannel
        Dim i As Integer

        '****************************************
        _ModelNumber = ModelName
        ' Channel number ranges; only the analog range drives the channel loop below.
        _analogChannelsRange = New Range(Of Integer)(0, 7)
        _digitalChannelsRange = New Range(Of Integer)(0, 6)
        _rateChannelsRange = New Range(Of Integer)(1, 1)
        _counterChannelsRange = New Range(Of Integer)(1, 1)
        ' 375 is half of MIN_BURST_COUNTER. The BurstRateDivider setter accepts values down to
        ' here, while FindClosestInterval never picks a burst divider below 750.
        _burstRateDividerRange = New Range(Of Integer)(375, 65535)

        ' After this loop the Visual Basic For variable holds Maximum + 1, which is 8, so the
        ' digital, frequency and counter channels take numbers 8, 9 and 10.
        For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
            channel = New DI2108PAnalogIn(i)
            _Channels.Add(channel)
        Next
        channel = New DI2108PDigitalIn(i)
        _Channels.Add(channel)
        i += 1
        ' Frequency channel at index 9. While it is enabled, MaxThroughput reports the lower
        ' limit, and FindClosestInterval, which checks for IFrequency, switches to the rate
        ' limits.
        channel = New DI2108PFrequencyIn(i)
        _Channels.Add(channel)
        i += 1
        channel = New DI2108PCounterIn(i)
        _Channels.Add(channel)
        '******************************************
        _possibleHysteresisValues.Clear()
        ' Each table value is converted to Double in the order the dictionary enumerates, so the
        ' list holds sixteen values from 0 to 4080.
        For Each kvp As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
            _possibleHysteresisValues.Add(kvp.Value)
        Next
    End Sub

    ''' <summary>
    ''' Same construction as the list overload, for a device known by a single serial number.
    ''' </summary>
    Public Sub New(ByVal myUSBDevice As LibUsbDotNet.Main.UsbRegistry, ByVal serialNumber As String)
        _Connection = New LibUSBConnection(myUSBDevice, serialNumber)
        _Description = ""
        _Running = False
        _acquiring = False
        _serialNumber = New List(Of String)
        _serialNumber.Add(serialNumber)
        Dim channel As IChannel
        Dim i As Integer
        '****************************************
        _ModelNumber = ModelName
        _analogChannelsRange = New Range(Of Integer)(0, 7)
        _digitalChannelsRange = New Range(Of Integer)(0, 6)
        _rateChannelsRange = New Range(Of Integer)(1, 1)
        _counterChannelsRange = New Range(Of Integer)(1, 1)
        _burstRateDividerRange = New Range(Of Integer)(375, 65535)

        For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
            channel = New DI2108PAnalogIn(i)
            _Channels.Add(channel)
        Next
        channel = New DI2108PDigitalIn(i)
        _Channels.Add(channel)
        i += 1
        channel = New DI2108PFrequencyIn(i)
        _Channels.Add(channel)
        i += 1
        channel = New DI2108PCounterIn(i)
        _Channels.Add(channel)
        '******************************************
        _possibleHysteresisValues.Clear()
        For Each kvp As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
            _possibleHysteresisValues.Add(kvp.Value)
        Next

    End Sub
    'Ethernet Connection
    Public Sub New(ByVal myConnection As UDPConnection)
        ' Network constructor: takes an already built UDPConnection, names the model DI-2108PE,
        ' reads the serial number from the connection and stores a 10 ms interval. Any exception
        ' is caught and discarded, so a failure part way through leaves the object with only the
        ' fields and channels set before it.
        Try
            _Connection = myConnection
            _Description = ""
            _Running = False
            _acquiring = False
            _ModelNumber = "DI-2108PE"
            _serialNumber = New List(Of String)
            _serialNumber.Add(myConnection._SerialNumber)

            ' Only this field changes; the dividers keep their defaults, so SampleInterval still
            ' reads 0.5 ms until SetSampleInterval runs.
            _sampleInterval = 0.01
            Dim channel As IChannel
            Dim i As Integer

            '****************************************
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            _digitalChannelsRange = New Range(Of Integer)(0, 6)
            _rateChannelsRange = New Range(Of Integer)(1, 1)
            _counterChannelsRange = New Range(Of Integer)(1, 1)
            _burstRateDividerRange = New Range(Of Integer)(375, 65535)

            _status = 0
            For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                channel = New DI2108PAnalogIn(i)
                _Channels.Add(channel)
            Next
            channel = New DI2108PDigitalIn(i)
            _Channels.Add(channel)
            i += 1
            channel = New DI2108PFrequencyIn(i)
            _Channels.Add(channel)
            i += 1
            channel = New DI2108PCounterIn(i)
            _Channels.Add(channel)
            '******************************************
            _possibleHysteresisValues.Clear()
            For Each kvp As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(kvp.Value)
            Next
        Catch ex As Exception
            Dim str As String = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Replacing the connection does not clear _HardwareRev or _key, which keep the values read
    ''' through the previous connection.
    ''' </summary>
    Public Property Connection As IConnection Implements IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(value As IConnection)
            _Connection = value
        End Set
    End Property

    Private ReadOnly Property sampleIntervalMode As Integer Implements IDevice.sampleIntervalMode
        Get
            Return _sampleIntervalMode
        End Get
    End Property
    ''' <summary>
    ''' Reads are computed from the current dividers by GetSampleInterval. Writes only store
    ''' _sampleInterval and leave the dividers unchanged, so a written value does not come back on
    ''' the next read; SetSampleInterval is the member that changes the timing.
    ''' </summary>
    Public Property SampleInterval As Double Implements IDevice.SampleInterval
        Get
            Return GetSampleInterval()
        End Get
        Set(value As Double)
            _sampleInterval = value
        End Set
    End Property

    ''' <summary>
    ''' A fixed range that does not depend on which channels are enabled; see
    ''' GetSampleIntervalRange.
    ''' </summary>
    Public ReadOnly Property SampleIntervalRange As Range(Of Double) Implements IDevice.SampleIntervalRange
        Get
            Return GetSampleIntervalRange()
        End Get
    End Property
    'set via getsampleinterval()
    Public Property DecimationFactor As Integer Implements IDevice.DecimationFactor
        Get
            Return _decimationFactor
        End Get
        Set(value As Integer)
            ' Values above 512 are clamped to 512; zero and negative values are stored as given.
            If value <= _maxDecimationFactor Then
                _decimationFactor = value
            Else
                _decimationFactor = _maxDecimationFactor
            End If
        End Set
    End Property

    Public Property AveragingCounter As Integer Implements IDevice.AveragingCounter
        Get
            Return _averagingCounter
        End Get
        Set(value As Integer)
            'need to check if >32767. If so, then set it in Deca counter
            If value <= _maxAveragingCounter Then
                _averagingCounter = value
            Else
                ' Anything above 32767 becomes 32767; smaller values, including zero or negatives,
                ' pass through unchanged.
                _averagingCounter = _maxAveragingCounter
            End If
        End Set
    End Property

    Public Property BurstRateDivider As Integer
        Get
            Return _burstrateDivider
        End Get
        Set(value As Integer)
            ' Values the range does not contain, 375 to 65535 as the constructors set it, are
            ' dropped without notice and the previous divider stays.
            If _burstRateDividerRange.ContainsValue(value) Then
                _burstrateDivider = value
            End If
        End Set
    End Property

    ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
        Get
            ' Returns False whatever _Running or _acquiring hold.
            Return False
        End Get
    End Property

    ReadOnly Property StandaloneSupported As Boolean Implements IDevice.StandaloneSupported
        Get
            ' Val with an "&H" prefix parses the revision as hexadecimal, so "50" gives 80 and
            ' passes, while an empty revision from a failed query gives 0 and fails. Reading
            ' HardwareRev here may itself send a query to the device.
            If Val("&H" & HardwareRev) >= HARDWARE_REV_STAND_ALONE_SUPPORTED Then
                _StandaloneFlag = True
            Else
                _StandaloneFlag = False
            End If
            Return _StandaloneFlag
        End Get
    End Property

    ReadOnly Property EthernetSupported As Boolean Implements IDevice.EthernetSupported
        Get
            Dim value As Boolean = False
            'Check if Ethernet is enabled first (Hardware version needs to be at least 100 for firware upgrades.
            'if 100 or greater, check the appropriate firmware version.
            If Val("&H" & HardwareRev) >= HARDWARE_REV_ETHERNET_SUPPORTED Then
                ' A device already reached through UDP is taken as Ethernet-capable without asking
                ' it.
                If _Connection.GetType() Is GetType(UDPConnection) Then
                    _ethernetSupportedFlag = True
                Else
                    ' value ends up True only when the USB link was already open, so the link is
                    ' closed afterwards only if this property opened it.
                    If Not (CType(_Connection, LibUSBConnection).IsConnected) Then
                        CType(_Connection, LibUSBConnection).Connect()
                    Else
                        value = True
                    End If
                    ' Sent through SendCommandWithEcho, which takes its USB path because the UDP
                    ' case was handled above.
                    Dim cmd As String = "info E"
                    ' Asks for one character after the echo. Any reply containing "1" counts as
                    ' supported; an empty reply from a failed query counts as not supported.
                    Dim reply As String = SendCommandWithEcho(cmd, 1, 200)
                    If reply.Contains("1") Then
                        _ethernetSupportedFlag = True
                    Else
                        _ethernetSupportedFlag = False
                    End If
                    If value = False Then    'the USB was not connected before
                        CType(_Connection, LibUSBConnection).Disconnect()
                    End If
                End If
            Else
                _ethernetSupportedFlag = False
            End If
            Return _ethernetSupportedFlag
        End Get
    End Property

    Public Property SyncSupported As Boolean
        Get
            Return _syncSupportedFlag
        End Get

        Set(value As Boolean)
            _syncSupportedFlag = value
        End Set
    End Property

    ReadOnly Property RecordOnPUSupported As Boolean Implements IDevice.RecordOnPUSupported
        Get
            ' Same hexadecimal comparison as StandaloneSupported, with the threshold 80.
            If Val("&H" & HardwareRev) >= HARDWARE_REV_RECORD_ON_PU_SUPPORTED Then
                _recordOnPUSupportedFlag = True
            Else
                _recordOnPUSupportedFlag = False
            End If
            Return _recordOnPUSupportedFlag
        End Get
    End Property

    ''' <summary>
    ''' The setter replaces the list reference; the existing connection is not rebuilt with the new
    ''' serial number.
    ''' </summary>
    Public Property SerialNumber As System.Collections.Generic.List(Of String) Implements IDevice.SerialNumber
        Get
            Return _serialNumber
        End Get
        Set(value As System.Collections.Generic.List(Of String))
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

    Public ReadOnly Property Key As String Implements IDevice.Key
        Get
            ' An empty result from GetKey leaves _key empty, so the next read asks the device
            ' again.
            If _key = "" Then
                _key = GetKey()
            End If
            Return _key
        End Get
    End Property

    ReadOnly Property BaseClockFrequency As Double Implements IDevice.BaseClockFrequency
        Get
            Return BASE_CLOCK_FREQUENCY
        End Get
    End Property

    ReadOnly Property ModelNumber As String Implements IDevice.ModelNumber
        Get
            Return _ModelNumber
        End Get
    End Property

    ''' <summary>
    ''' Stored only; LocaltimeSupported is the member that parses it.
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
    ''' The query runs only while the cache is empty, so a device that never answers is asked again
    ''' on every read, each time waiting out the reply timeouts of the query.
    ''' </summary>
    Public ReadOnly Property HardwareRev As String Implements IDevice.HardwareRev
        Get
            Dim count As Integer = 3
            If _HardwareRev = "" Then
                If TypeOf _Connection Is LibUSBConnection Then
                    _HardwareRev = GetHardwareRev(CType(_Connection, LibUSBConnection))
                    ' A reply of "timeout" is not cached, so a later read retries.
                    If _HardwareRev = "timeout" Then
                        _HardwareRev = ""
                    End If
                ElseIf TypeOf _Connection Is UDPConnection Then
                    ' The network result is kept as returned. GetHardwareRev returns an empty
                    ' string when the query throws, so the next read tries again.
                    _HardwareRev = GetHardwareRev(CType(_Connection, UDPConnection))
                End If
            End If
            Return _HardwareRev
        End Get
    End Property

    ReadOnly Property Channels As List(Of Channels.IChannel) Implements IDevice.Channels
        Get
            ' Returns a new list on each call, so adding or removing entries does not touch
            ' _Channels. The channel objects inside are shared, so changing one changes the
            ' device's channel.
            Dim list As New List(Of Channels.IChannel)(_Channels)
            Return list
        End Get
    End Property

    Public Property FileFormat As FileFormat Implements IStorage.FileFormat
        Get
            Return _fileFormat
        End Get
        Set(value As FileFormat)
            _fileFormat = value
        End Set
    End Property

    Public Property FileSize As Long Implements IStorage.FileSize
        Get
            Return _fileSize
        End Get
        Set(value As Long)
            _fileSize = value
        End Set
    End Property

    ''' <summary>
    ''' A Long property over an Integer field: assigning a value above Integer.MaxValue throws an
    ''' OverflowException in the implicit conversion.
    ''' </summary>
    Public Property HeaderSize As Long Implements IStorage.HeaderSize
        Get
            Return _headerSize
        End Get
        Set(value As Long)
            _headerSize = value
        End Set
    End Property

    Public Property RecordingLength As Long Implements IStorage.RecordingLength
        Get
            Return _recordingLength
        End Get
        Set(value As Long)
            _recordingLength = value
        End Set
    End Property

    ''' <summary>
    ''' FindClosestInterval decides whether continuous recording applies from
    ''' myHeader.FileStorageMode, not from this property.
    ''' </summary>
    Public Property RecordingMode As RecordingMode Implements IStorage.RecordingMode
        Get
            Return _recordingMode
        End Get
        Set(value As RecordingMode)
            _recordingMode = value
        End Set
    End Property

    ''' <summary>
    ''' The trigger settings from here on are stored as given; no channel, level or slope checks are
    ''' made.
    ''' </summary>
    Public Property Enabled As Int32 Implements ITrigger.Enabled
        Get
            Return _triggerEnabled
        End Get
        Set(value As Int32)
            _triggerEnabled = value
        End Set
    End Property

    Public Property ChannelNumber As Int32 Implements ITrigger.ChannelNumber
        Get
            Return _triggerChannel
        End Get
        Set(value As Int32)
            _triggerChannel = value
        End Set
    End Property

    Public Property ChannelIndex As Integer Implements ITrigger.ChannelIndex
        Get
            Return _triggerIndex
        End Get
        Set(value As Integer)
            _triggerIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Any Double is accepted; PossibleHysteresisValues lists the table values, but this setter
    ''' does not check against them.
    ''' </summary>
    Public Property HysteresisValue As Double Implements ITrigger.HysteresisValue
        Get
            Return _triggerHysteresis
        End Get
        Set(value As Double)
            _triggerHysteresis = value
        End Set
    End Property

    Public Property Level As Double Implements ITrigger.Level
        Get
            Return _triggerLevel
        End Get
        Set(value As Double)
            _triggerLevel = value
        End Set
    End Property

    Public Property PostTriggerLength As UInt32 Implements ITrigger.PostTriggerLength
        Get
            Return _postTriggerLength
        End Get
        Set(value As UInt32)
            _postTriggerLength = value
        End Set
    End Property

    Public Property PreTriggerLength As UInt32 Implements ITrigger.PreTriggerLength
        Get
            Return _preTriggerLength
        End Get

        Set(value As UInt32)
            _preTriggerLength = value
        End Set
    End Property

    Public Property ReArm As Boolean Implements ITrigger.ReArm
        Get
            Return _triggerReArm
        End Get
        Set(value As Boolean)
            _triggerReArm = value
        End Set
    End Property

    Public Property Slope As Integer Implements ITrigger.Slope
        Get
            Return _TriggerSlope
        End Get
        Set(value As Integer)
            _TriggerSlope = value
        End Set
    End Property

    Public Property Units As String Implements ITrigger.Units
        Get
            Return _triggerUnits
        End Get
        Set(value As String)
            _triggerUnits = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the device's own list, not a copy, so a caller that modifies it changes what later
    ''' readers see.
    ''' </summary>
    ReadOnly Property PossibleHysteresisValues As List(Of Double) Implements ITrigger.PossibleHysteresisValues
        Get
            Return _possibleHysteresisValues
        End Get
    End Property

    Public Property RemoteStorageEnabled As Integer Implements IStorage.RemoteStorageEnabled
        Get
            Return _remoteStorageEnabled
        End Get
        Set(value As Integer)
            _remoteStorageEnabled = value
        End Set
    End Property

    Public Property RemoteStorageLevel As Integer Implements IStorage.RemoteStorageLevel
        Get
            Return _remoteStorageLevel
        End Get
        Set(value As Integer)
            _remoteStorageLevel = value
        End Set
    End Property

    Public Property VeiwerAvailable As Boolean Implements IStorage.VeiwerAvailable
        Get
            Return _viewerAvailable
        End Get
        Set(value As Boolean)
            _viewerAvailable = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the time the object was created, as does endDateTime.
    ''' </summary>
    Public Property StartDateTime As Date Implements ITimedStorage.StartDateTime
        Get
            Return _startDateTime
        End Get
        Set(value As Date)
            _startDateTime = value
        End Set
    End Property

    Property endDateTime As Date Implements ITimedStorage.endDateTime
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

    ''' <summary>
    ''' Starts True and is independent of UTCSupportFlag, which reports whether the firmware
    ''' supports it.
    ''' </summary>
    Property UTCFlag As Boolean Implements ITimedStorage.UTCFlag
        Get
            Return _UTCFlag
        End Get
        Set(value As Boolean)
            _UTCFlag = value
        End Set
    End Property

    Public ReadOnly Property MaxThroughput As Double Implements IStorage.MaxThroughput
        Get
            ' Index 9 holds the frequency channel as the constructors build the list.
            If Channels.Item(9).Enabled Then
                Return MAX_THROUGHPUT_WITH_RATE
            Else
                Return MAX_THROUGHPUT
            End If

        End Get
    End Property

    Public Property RecordOnPowerUp As Boolean Implements IStorage.RecordOnPowerUp
        Get
            Return _recordOnPowerUpFlag
        End Get
        Set(value As Boolean)
            _recordOnPowerUpFlag = value
        End Set
    End Property
    ReadOnly Property LocaltimeSupported As Boolean Implements IStorage.LocaltimeSupported
        Get
            ' FirmwareRev is read with the current culture's number format, the one it was
            ' written with. Text that does not convert to a number, such as the default empty
            ' string, counts as not supported.
            Dim firmware As Double
            If Double.TryParse(FirmwareRev, firmware) AndAlso firmware >= FIRMWARE_REV_UTC_SUPPORTED Then
                _UTCSupportFlag = True
            Else
                _UTCSupportFlag = False
            End If
            ' UTCSupportFlag reports the flag this property last set, so it stays False until
            ' LocaltimeSupported has been read at least once.
            Return _UTCSupportFlag
        End Get
    End Property


    ''' <summary>
    ''' Network-only serial number query: casts _Connection to UDPConnection, sends "info 6", waits
    ''' a full second, reads the reply once and takes the 8 characters that follow the echoed
    ''' command and one separator. Replies shorter than 12 characters, or too short for the
    ''' substring, give an empty string. The connection is disconnected afterwards even if it was
    ''' open before.
    ''' </summary>
    Private Function GetSerialNumber() As String
        Dim myString As String = ""
        Dim outputInfo As String = ""

        Try
            'now ask for serial number
            myString = "info 6"

            Dim sendBytes As [Byte]() = Encoding.ASCII.GetBytes(myString)

            Try
                CType(_Connection, UDPConnection).Connect()
                CType(_Connection, UDPConnection).Write(sendBytes, 0, Len(myString))
                ' The reply is read once after this fixed wait, with no polling or retry.
                System.Threading.Thread.Sleep(1000)

                Dim replyBytes(512) As Byte
                Dim replyLen As Integer = CType(_Connection, UDPConnection).Read(replyBytes, 0, 16)
                myString = Encoding.ASCII.GetString(replyBytes, 0, replyLen)

                ' At least 12 characters are needed before the echo is searched for; anything
                ' shorter gives an empty serial number.
                If Len(myString) >= 12 Then
                    'serial number is stored as info 65151546 (18 bytes) (16+2 as echo is on)
                    Try
                        Dim position As Integer = myString.IndexOf("info 6")
                        ' position + 7 skips the six echoed characters and one separator; for a
                        ' reply that starts with the echo, the serial number is characters 7 to
                        ' 14.
                        myString = myString.Substring(position + 7, 8)
                    Catch ex As Exception
                        myString = ""
                    End Try

                Else
                    myString = ""
                End If
                outputInfo = myString

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)

            End Try

            ' Runs whether or not the inner query failed, since the inner handler only logs.
            CType(_Connection, UDPConnection).Disconnect()

            'Return values as a text string
            Return outputInfo

        Catch ex As Exception
            ' Reached when casting or disconnecting the connection after the query throws; the
            ' serial text gathered so far is still returned.
            _status = 2
            Return outputInfo
        End Try

    End Function

    ''' <summary>
    ''' Send a command with expected echo to the device
    ''' </summary>
    ''' <returns>The reply, minus the echo only</returns>
    ''' <remarks></remarks>
    Public Function SendCommandWithEcho(command As String, returnLength As Integer, timeout As Integer) As String Implements IDevice.SendCommandWithEcho
        Dim outputData As String = ""
        Try
            ' Dispatches on the runtime type of _Connection to the matching SendCommandEcho
            ' overload. Any other connection type gives an empty string, and so does an exception,
            ' which is logged.
            If TypeOf _Connection Is UDPConnection Then
                outputData = SendCommandEcho(CType(_Connection, UDPConnection), command, returnLength, timeout)
            ElseIf TypeOf _Connection Is LibUSBConnection Then
                outputData = SendCommandEcho(CType(_Connection, LibUSBConnection), command, returnLength, timeout)
            End If
        Catch ex As Exception

            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
        Return outputData
    End Function
    ''' <summary>
    ''' Send a command with expected echo to the device using USB connection
    ''' </summary>
    ''' <param name="myConnection"></param>
    ''' <param name="command"></param>
    ''' <param name="timeout"></param>
    ''' <returns>The reply, minus the echo only</returns>
    ''' <remarks></remarks>
    Private Function SendCommandWithEcho1(myConnection As LibUSBConnection, command As String, returnLength As Integer, timeout As Integer) As String
        Dim outputData As String = ""
        ' A 513-byte buffer; only expectedLength bytes are requested from it.
        Dim transactionReply(512) As Byte
        Dim myReply As Integer
        Dim myTransaction As String = ""
        Dim sendingString As [String] = command
        ' The read asks for exactly the echo plus the expected reply, e.g. "info 3" with
        ' returnLength 2 asks for 8 bytes.
        Dim expectedLength As Integer = command.Length + returnLength
        Dim sendingBytes As [Byte]() = Encoding.ASCII.GetBytes(sendingString)

        Try
            ' The body works on _Connection; the myConnection argument is not read. While the link
            ' is closed nothing is sent and the result is empty.
            If CType(_Connection, LibUSBConnection).IsConnected Then
                CType(_Connection, LibUSBConnection).Write(sendingBytes, 0, Len(sendingString))

                'get Reply()
                myReply = CType(_Connection, LibUSBConnection).Read(transactionReply, 0, expectedLength)
                'convert to String
                myTransaction = Encoding.ASCII.GetString(transactionReply, 0, myReply)
                ' A short read gives an empty result rather than a partial one.
                If Len(myTransaction) >= expectedLength Then
                    'eliminate the echo from string
                    Dim index As Integer = myTransaction.IndexOf(sendingString) + (sendingString).Length + 1 'as length of sending string gets element+1,place index to element
                    ' With the echo at position 0 and a command of n characters, the reply starts
                    ' at n + 1 and runs to the end of what was read: with n = 6 and 8 bytes read,
                    ' one character is returned.
                    If index > 0 Then
                        expectedLength = myTransaction.Length - index
                    End If
                    ' If the echo is absent the result is empty, even though an index was
                    ' computed.
                    If myTransaction.IndexOf(sendingString) >= 0 Then outputData = myTransaction.Substring(index, expectedLength) Else outputData = ""

                Else
                    outputData = ""
                End If
            End If



        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim myString As String = ex.Message
        End Try

        Return outputData
    End Function
    ''' <summary>
    ''' USB revision query. The argument only selects this overload; the body uses _Connection. It
    ''' opens the link if needed, asks "info 3" for two characters after the echo, trims whitespace,
    ''' and closes the link only if it opened it. Any exception gives an empty string and leaves the
    ''' link in whatever state the exception found it.
    ''' </summary>
    Private Function GetHardwareRev(myConnection As LibUSBConnection) As String
        Dim myReply(512) As Byte
        Dim myLen As Integer
        Dim myString As String = "info 3"
        Dim sendingBytes As [Byte]() = Encoding.ASCII.GetBytes(myString)
        Dim isConnected As Boolean = False
        Try
            If Not CType(_Connection, LibUSBConnection).IsConnected Then
                CType(_Connection, LibUSBConnection).Connect()
            Else
                isConnected = True
            End If
            myString = SendCommandWithEcho(myString, 2, 200)
            myString = myString.Trim
            If isConnected = False Then 'if it was connected before beginning, don't disconnect it
                CType(_Connection, LibUSBConnection).Disconnect()
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            myString = ""
        End Try
        Return myString
    End Function

    ''' <summary>
    ''' Network version of the revision query. It returns the two characters after "info 3" and a
    ''' separator. It returns an empty string when no reply of at least 9 characters arrives, and
    ''' also on failure.
    ''' </summary>
    Private Function GetHardwareRev(myConnection As UDPConnection) As String
        Dim myReply(512) As Byte
        Dim myLen As Integer
        Dim myString As String = "info 3"
        Dim sendingBytes As [Byte]() = Encoding.ASCII.GetBytes(myString)
        Dim isConnected As Boolean = False

        ' Replaced by the socket's actual local endpoint once connected.
        Dim localEndPoint As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)

        ' New Byte(&H200) has upper bound 512, so the buffer holds 513 bytes.
        Dim socketData As Byte() = New Byte(&H200) {}    'http://msdn.microsoft.com/en-us/library/2d7c53h8.aspx

        Try
            ' Only a closed connection is given port 51235 before connecting; an open one is used
            ' as it is.
            If Not myConnection.IsConnected Then
                isConnected = False
                myConnection.Port = 51235
                myConnection.Connect()
                'the local port of the socket is reported to the instrument, so that it replies to this program
                localEndPoint = CType(myConnection._UDPSocket.Client.LocalEndPoint, IPEndPoint)
                myString = "port " + (localEndPoint.Port).ToString()
                sendingBytes = Encoding.ASCII.GetBytes(myString)
                myConnection.Write(sendingBytes, 0, Len(myString))
            Else
                isConnected = True
            End If

            'wait for 200 ms for a reply
            Dim delay As Integer = 200
            Dim aSW As Stopwatch = New Stopwatch
            aSW.Restart()
            ' sendingBytes and myString now hold either "info 3", when the connection was already
            ' open, or the "port N" message just built, which this write sends a second time.
            CType(_Connection, UDPConnection).Write(sendingBytes, 0, Len(myString))
            Dim value As Integer
            ' Polls Available until at least 9 bytes are waiting or 200 ms pass; setting delay to
            ' 0 ends the loop right after the single read.
            While aSW.ElapsedMilliseconds < delay
                value = CType(_Connection, UDPConnection).Available
                If value >= 9 Then
                    myLen = CType(_Connection, UDPConnection).Read(socketData, 0, value)
                    ' Decodes the whole 513-byte buffer, not just the myLen bytes read, so after
                    ' any read myString is 513 characters long, with NUL characters after the
                    ' reply.
                    myString = Encoding.ASCII.GetString(socketData)
                    delay = 0
                End If
            End While

            ' Any reply from the first wait is discarded here; only the answer to this explicit
            ' "info 3" is parsed.
            myString = "info 3"
            sendingBytes = Encoding.ASCII.GetBytes(myString)
            myConnection.Write(sendingBytes, 0, Len(myString))
            delay = 200
            aSW.Restart()
            ' Same polling as the first wait, with the stopwatch restarted from zero.
            While aSW.ElapsedMilliseconds < delay
                value = CType(_Connection, UDPConnection).Available
                If value >= 9 Then
                    myLen = CType(_Connection, UDPConnection).Read(socketData, 0, value)
                    'convert to string
                    myString = Encoding.ASCII.GetString(socketData)
                    delay = 0
                End If
            End While

            ' With no read, myString is the six-character "info 3" and fails this test; after any
            ' read it is 513 characters long and passes.
            If Len(myString) >= 9 Then
                Try
                    Dim position As Integer = myString.IndexOf("info 3")
                    ' position + 7 skips the echo and one separator and takes two characters. If
                    ' "info 3" is not in the reply, position is -1 and characters 6 and 7 are
                    ' taken.
                    myString = myString.Substring(position + 7, 2)
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    myString = ""
                End Try

            Else    'hardware revision not received
                myString = ""
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            ' Returns an empty string, so HardwareRev queries again on the next read.
            myString = ""
        End Try


        Return myString
    End Function

    ''' <summary>
    ''' Get Hardware Rev from UDP connection, to be used when rebooting the device and trying to reconnect
    ''' </summary>
    ''' <param name="myConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetHardwareRev2(myConnection As UDPConnection) As String
        Dim myReply(512) As Byte
        Dim myLen As Integer
        Dim myString As String = "info 3"
        Dim sendingBytes As [Byte]() = Encoding.ASCII.GetBytes(myString)
        Dim isConnected As Boolean = False

        Dim localEndPoint As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)

        Dim socketData As Byte() = New Byte(&H200) {}    'http://msdn.microsoft.com/en-us/library/2d7c53h8.aspx

        Try
            ' Connects and announces the local port exactly as GetHardwareRev does, so this can
            ' run on a connection that is currently closed.
            If Not myConnection.IsConnected Then
                isConnected = False
                myConnection.Port = 51235
                myConnection.Connect()
                'the local port of the socket is reported to the instrument, so that it replies to this program
                localEndPoint = CType(myConnection._UDPSocket.Client.LocalEndPoint, IPEndPoint)
                myString = "port " + (localEndPoint.Port).ToString()
                sendingBytes = Encoding.ASCII.GetBytes(myString)
                myConnection.Write(sendingBytes, 0, Len(myString))
            Else
                isConnected = True
            End If

            'wait for 200 ms for a reply
            Dim delay As Integer = 200
            Dim aSW As Stopwatch = New Stopwatch
            aSW.Restart()
            ' Same double send as GetHardwareRev: this write repeats the "port N" message when the
            ' connection was just opened, or sends "info 3" when it was already open.
            CType(_Connection, UDPConnection).Write(sendingBytes, 0, Len(myString))
            Dim value As Integer
            While aSW.ElapsedMilliseconds < delay
                value = CType(_Connection, UDPConnection).Available
                If value >= 9 Then
                    myLen = CType(_Connection, UDPConnection).Read(socketData, 0, value)
                    myString = Encoding.ASCII.GetString(socketData)
                    delay = 0
                End If
            End While

            ' The first reply is dropped; the revision is parsed only from the answer to this
            ' query.
            myString = "info 3"
            sendingBytes = Encoding.ASCII.GetBytes(myString)
            myConnection.Write(sendingBytes, 0, Len(myString))
            delay = 200
            aSW.Restart()
            While aSW.ElapsedMilliseconds < delay
                value = CType(_Connection, UDPConnection).Available
                If value >= 9 Then
                    myLen = CType(_Connection, UDPConnection).Read(socketData, 0, value)
                    'convert to string
                    myString = Encoding.ASCII.GetString(socketData)
                    delay = 0
                End If
            End While

            ' Same parsing as GetHardwareRev: the two characters after the echo and one separator.
            If Len(myString) >= 9 Then
                Try
                    Dim position As Integer = myString.IndexOf("info 3")
                    myString = myString.Substring(position + 7, 2)
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    myString = ""
                End Try

            Else    'hardware revision not received
                myString = ""
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            ' Unlike GetHardwareRev, a failure here returns the exception message instead of an
            ' empty string, so a non-empty result is not by itself a revision.
            myString = ex.Message
        End Try


        Return myString
    End Function

    ''' <summary>
    ''' Fetches the key with "info 4", expecting 16 characters after the echo. Both connection types
    ''' go through SendCommandWithEcho, but only a USB link is opened here when closed and closed
    ''' again afterwards; a UDP link is used in whatever state it is in. Any exception gives an
    ''' empty string, which makes Key ask again on its next read.
    ''' </summary>
    Private Function GetKey() As String
        Dim myReply(512) As Byte
        Dim myLen As Integer
        Dim myString As String = "info 4"
        Dim sendingBytes As [Byte]() = Encoding.ASCII.GetBytes(myString)
        Dim isConnected As Boolean = False
        Try
            If TypeOf _Connection Is LibUSBConnection Then
                If Not CType(_Connection, LibUSBConnection).IsConnected Then
                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    isConnected = True
                End If
            End If
            ' Unlike the revision, the key reply is returned untrimmed.
            myString = SendCommandWithEcho(myString, 16, 200)
            If TypeOf _Connection Is LibUSBConnection Then
                If isConnected Then   'if it was connected before beginning, don't disconnect it
                    'do nothing
                Else
                    CType(_Connection, LibUSBConnection).Disconnect()
                End If
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            myString = ""
        End Try

        Return myString
    End Function
    ''' <summary>
    ''' USB-only variant that writes and reads on _Connection directly instead of going through
    ''' SendCommandWithEcho. It needs at least 24 characters before taking the 16 that follow the
    ''' echoed "info 4" and one separator, returns an empty string otherwise, and closes the link
    ''' only if it opened it.
    ''' </summary>
    Private Function GetKey1() As String
        Dim myReply(512) As Byte
        Dim myLen As Integer
        Dim myString As String = "info 4"
        Dim sendingBytes As [Byte]() = Encoding.ASCII.GetBytes(myString)
        Dim isConnected As Boolean = False
        Try
            If Not CType(_Connection, LibUSBConnection).IsConnected Then
                isConnected = False
                CType(_Connection, LibUSBConnection).Connect()
            Else
                isConnected = True
            End If
            CType(_Connection, LibUSBConnection).Write(sendingBytes, 0, Len(myString))

            myLen = CType(_Connection, LibUSBConnection).Read(myReply, 0, 5)
            'Convert to String
            myString = Encoding.ASCII.GetString(myReply, 0, myLen)
            If Len(myString) >= 24 Then
                Try
                    Dim position As Integer = myString.IndexOf("info 4")
                    myString = myString.Substring(position + 7, 16)
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    myString = ""
                End Try

            Else    'key not received
                myString = ""
            End If

            If isConnected = False Then   'if it was connected before beginning, don't disconnect it
                CType(_Connection, LibUSBConnection).Disconnect()
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            myString = ""
        End Try
        Return myString
    End Function

#Region "Settings"

#Region "get settings"
    ''' <summary>
    ''' Multiplies the three dividers and divides by the 120 MHz clock. With the defaults 60000 × 1
    ''' × 1 the result is 0.0005 s; after SetSampleInterval picks 750, 160 and 1 it is 120000 /
    ''' 120,000,000 = 0.001 s.
    ''' </summary>
    Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval
        Dim myInterval As Double = 0
        Dim myByte As Double = 0

        Try
            myByte = _burstrateDivider
            myByte *= _decimationFactor
            myByte *= _averagingCounter
            ' The product is formed in Double before the division, so no Integer overflow occurs;
            ' even the largest product, 122,880,000,000, is held exactly.
            myByte /= BASE_CLOCK_FREQUENCY
            myInterval = myByte

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim str As String = ex.Message
        End Try
        Return myInterval
    End Function

    ''' <summary>
    ''' Searches for the burst divider, decimation and averaging counter whose product in clock
    ''' ticks comes closest to desiredInterval. It hands them back through srCounter, dec and deca
    ''' and returns the achieved interval in seconds. It returns 0 when no channel is enabled, -5
    ''' when the target exceeds the largest product, and -1 on an exception; in those cases the
    ''' ByRef outputs are not assigned. When no candidate passes the checks, the outputs and the
    ''' result are all 0.
    ''' </summary>
    Private Function FindClosestInterval(desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        Dim myInterval As Double = 0
        Dim interval As Long
        Dim interval2 As Long
        Dim interval3 As Long
        Dim myj As Long
        Dim counter As Integer = 0
        Dim diff As Double
        Dim averageInterval As Double
        Dim possibleTimeInterval As Double = 0
        Dim possibleTimeInterval2 As Double = 0
        Dim possibleTimeInterval3 As Double = 0
        Dim desiredInterval1 As Double = desiredInterval
        Dim myConstant As New Header.Constants
        Dim rateFlag As Boolean = False
        Dim minBurstCounter As Integer = MIN_BURST_COUNTER
        ' A local that hides the MaxThroughput property inside this method; an enabled frequency
        ' channel lowers it to 40000.
        Dim MaxThroughput As Integer = 160000
        ' Stays 160000; the burst-rate check compares against this value, not against the
        ' MaxThroughput local that a frequency channel lowers.
        Dim minThroughput As Integer = 160000

        Dim enabledCounter As Double = 0
        Try
            ' counter tallies analog channels; enabledCounter tallies all enabled channels and
            ' scales every throughput check below.
            For Each c As IChannel In _Channels
                If c.Enabled Then
                    If TypeOf c Is IAnalogVoltage Then counter += 1
                    ' Any enabled frequency channel raises the burst-divider floor to 3000 and
                    ' lowers the throughput ceiling to 40000 samples/s for the whole search.
                    If TypeOf c Is IFrequency Then
                        rateFlag = True
                        minBurstCounter = MIN_BURST_COUNTER_WITH_RATE
                        MaxThroughput = MAX_DECA_VALUE
                    End If
                    enabledCounter += 1
                End If
            Next
            ' With no enabled channel the method returns 0 before touching the outputs, so the
            ' caller's ByRef variables keep their values.
            If enabledCounter < 1 Then Return 0

            If myHeader.FileStorageMode = Pribero.Storage.RecordingMode.Continuous Then   'in contnuous there is an interrut caused by latency
                If desiredInterval1 < 0.001 Then desiredInterval1 = 0.001   'in full speed mode from manufacturer's manual
            End If
            If rateFlag Then
                ' Example: two enabled channels at 10 µs would need 200000 samples/s, above 40000,
                ' so the target becomes 2 / 40000 = 50 µs.
                If MaxThroughput < (1 / desiredInterval1) * enabledCounter Then
                    desiredInterval1 = enabledCounter / MaxThroughput   'convert to timeInterval
                End If
            End If

            ' The target as a whole number of clock ticks; CLng rounds to the nearest integer, so
            ' 0.001 s becomes 120000 ticks.
            Dim possibleTimeInterval4 As Double = CLng(desiredInterval1 * BASE_CLOCK_FREQUENCY)

            ' Starts as the largest product, 6000 × 512 × 40000 = 122,880,000,000 ticks or 1024 s.
            ' It first bounds the target and then serves as the best distance found so far.
            Dim ChosenTimeInterval4 As Double = 122880000000

            Dim possibleTimeInterval5 As Double
            ' A target beyond 1024 s cannot be reached with any divider combination.
            If possibleTimeInterval4 > ChosenTimeInterval4 Then Return -5
            ' Example: one analog channel, a 1 ms target and no continuous mode give a target of
            ' 120000 ticks. At i = 750, decaCounter1 is 1 and myj is 160. The scan rate is exactly
            ' 160000, which is allowed, and the distance is 0, so the dividers 750, 160 and 1 give
            ' exactly 0.001 s.
            For i As Int64 = minBurstCounter To 6000
                ' Floor(target / (512 × i)) approximates the smallest averaging counter that keeps
                ' decimation within 512. decaCounter2 is the largest that keeps decimation at
                ' least 1. Only eleven averaging counters from decaCounter1 upward are tried for
                ' each burst divider.
                Dim decaCounter1 As Integer = Math.Floor(possibleTimeInterval4 / (512 * i)) 'calculate interval)
                If decaCounter1 < 1 Then decaCounter1 = 1
                Dim decaCounter2 As Integer = Math.Ceiling(possibleTimeInterval4 / (1 * i))
                If decaCounter1 <= MAX_DECA_VALUE Then
                    For k As Int64 = decaCounter1 To decaCounter1 + 10
                        If k <= MAX_DECA_VALUE And k <= decaCounter2 Then
                            ' Assigning to a Long rounds the quotient to the nearest integer, so
                            ' the product i × myj × k may differ from the target; that difference
                            ' is what the search minimises.
                            myj = possibleTimeInterval4 / (i * k)
                            If myj <= 512 Then
                                If myj >= 1 Then
                                    possibleTimeInterval5 = BASE_CLOCK_FREQUENCY / (k * myj * i) * enabledCounter
                                    ' The candidate interval in seconds, used only for the 1 ms
                                    ' floor in continuous mode.
                                    possibleTimeInterval3 = (k * myj * i) / BASE_CLOCK_FREQUENCY
                                    If myHeader.FileStorageMode = Pribero.Storage.RecordingMode.Continuous Then    'prevent interruptions in sampling
                                        ' Continue For here and below moves on to the next
                                        ' averaging counter, not the next burst divider.
                                        If possibleTimeInterval3 < 0.001 Then Continue For
                                    End If
                                    ' Scan rate set by the burst divider alone, 120,000,000 / i ×
                                    ' enabled channels. It must not exceed 160000, so one channel
                                    ' needs i of at least 750 and four channels need at least
                                    ' 3000.
                                    possibleTimeInterval2 = BASE_CLOCK_FREQUENCY / i * enabledCounter   'throughput is limited to 160000

                                    ' When a frequency channel is enabled this is overwritten
                                    ' below with a throughput, so the variable holds seconds or
                                    ' samples per second depending on rateFlag.
                                    possibleTimeInterval = (i * myj * k) / BASE_CLOCK_FREQUENCY   'calculate interval

                                    If possibleTimeInterval2 > minThroughput Then
                                        Continue For   'if Srate is too high continue for
                                    End If

                                    ' The whole product in ticks, the quantity compared with the
                                    ' target.
                                    Dim ChosenTimeInterval3 As Double = i * myj * k  'candidate divider product
                                    If rateFlag Then
                                        ' Final throughput after all three dividers; with a
                                        ' frequency channel enabled it must stay within 40000
                                        ' samples/s.
                                        possibleTimeInterval = (enabledCounter * BASE_CLOCK_FREQUENCY / ChosenTimeInterval3)
                                        If possibleTimeInterval > MaxThroughput Then   'in this case divider is lower
                                            Continue For
                                        End If
                                    End If

                                    ' Distance in ticks. A later candidate replaces the best one
                                    ' only when it is strictly closer, so of two equally close
                                    ' products the one with the smaller burst divider, found
                                    ' first, is kept.
                                    diff = Math.Abs(ChosenTimeInterval3 - possibleTimeInterval4)
                                    If diff < ChosenTimeInterval4 Then
                                        ' interval, interval2 and interval3 hold the best burst
                                        ' divider, decimation and averaging counter so far;
                                        ' averageInterval keeps their product.
                                        interval = i
                                        interval2 = myj
                                        ChosenTimeInterval4 = diff
                                        averageInterval = ChosenTimeInterval3
                                        interval3 = k
                                        ' An exact match whose decimation is a multiple of the
                                        ' channel count ends only the averaging-counter loop. The
                                        ' burst-divider loop keeps running, but no later candidate
                                        ' can beat a distance of 0.
                                        If diff = 0 Then    'a perfect divisor
                                            If ((myj Mod enabledCounter) = 0) Then
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Next
            ' If no candidate was accepted these are all still 0, and the returned interval is 0.
            srCounter = interval
            dec = interval2
            deca = interval3    'to set the BurstRateDivider
            ' The product of the returned dividers over the clock, e.g. 750 × 160 × 1 /
            ' 120,000,000 = 0.001 s.
            myInterval = interval * interval2 * interval3 / BASE_CLOCK_FREQUENCY
        Catch ex As Exception
            ' The ByRef outputs are assigned only after the search completes, so on this path they
            ' keep the values the caller passed in.
            myInterval = -1
            Dim str As String = ex.Message
        End Try
        Return myInterval

    End Function

    ''' <summary>
    ''' set sample interval for DI-2108P-> finds the closest divider rate 
    ''' </summary>
    ''' <param name="interval"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetSampleInterval(Interval As Double) As Double Implements IDevice.SetSampleInterval
        Dim myInterval As Double = 0
        Dim myByte As Int64
        Dim dec As Int64
        Dim deca As Int64
        Dim myTimeInterval As Double
        Dim mySrate As Double
        Dim counter As Double = 0
        Dim desiredInterval As Double = Interval
        Dim intervalProduct As Integer

        Try
            'Get the number of channels enabled
            For Each channel As IChannel In Channels
                ' Counts enabled channels through the Channels copy; FindClosestInterval counts
                ' the same channels again for its own checks.
                If channel.Enabled Then counter += 1
            Next

            'check if achievable max throughput less than sample rate
            If counter / Interval > MAX_THROUGHPUT Then Return -1

            ' Requests already above 160000 samples/s have returned -1 above without a search,
            ' e.g. 8 channels at 25 µs would need 320000. A zero interval with channels enabled
            ' divides to infinity and also returns -1.
            myTimeInterval = FindClosestInterval(Interval, myByte, dec, deca)

            If counter > 0 Then
                ' Rate from the chosen dividers. When the search returned 0, -1 or -5 without
                ' assigning dividers, the product is 0 and the Double division gives infinity,
                ' which fails the check below and shows the throughput message.
                mySrate = BASE_CLOCK_FREQUENCY * counter / (myByte * dec * deca)
            Else
                ' The user sees a message box and the method returns 0 with the dividers
                ' untouched.
                MsgBox("no channels enabled")
                Return myInterval
            End If
            'mySrate used to find max throughtput. Then max throughput is compared against apssed sample interval.
            If mySrate <= MAX_THROUGHPUT Then
                ' All three dividers are replaced together only here. The result is the achieved
                ' interval, which may differ from the requested one; on any other path the device
                ' keeps its previous timing and 0 is returned.
                _burstrateDivider = myByte
                _decimationFactor = dec
                _averagingCounter = deca
                myInterval = myTimeInterval
                _sampleInterval = myTimeInterval
                intervalProduct = _decimationFactor * _averagingCounter
            Else 'send message to user that rate is set beyond capabilites of the system.
                MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            myInterval = -1
        End Try
        Return myInterval
    End Function

    ''' <summary>
    ''' get Sample Interval range for DI-2108P 
    ''' 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSampleIntervalRange() As Range(Of Double)
        ' Both limits are constants. 1024 s is the largest divider product, 122,880,000,000 ticks
        ' at 120 MHz; the minimum is one sample at the full 160000 samples/s. Neither depends on
        ' how many channels are enabled.
        Dim myRange As New Range(Of Double)()

        Try

            '// sample rates are restricted; data displayed has variable throughput.
            Dim value As Double = 1024
            myRange.Maximum = value
            value = 6.25E-06 '1 / 160000, the maximum throughput
            myRange.Minimum = value

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim str As String = ex.Message
        End Try
        Return myRange
    End Function

#End Region


#End Region

#Region "channels"

    ''' <summary>
    ''' Analog input channel with five selectable ranges, three bipolar and two starting at 0 V. The
    ''' range index drives the rest: InputRange copies the selected range, the unipolar flag follows
    ''' a range that starts at 0, and gGainIndex maps between range index and gain code through
    ''' _possibleGainIndexes.
    ''' </summary>
    Private Class DI2108PAnalogIn
        Implements IChannel, IAnalogVoltage, IIn, ISensor, IWelrovanChannel

        Private _number As Integer
        ''' <summary>
        ''' Raw sample span of a signed 16-bit value.
        ''' </summary>
        Private _dataRange As New Range(Of Double)(-32768, 32767)
        Private _enabled As Boolean = False
        Private _oversamplingFactor As Double = 0
        Private _oversamplingMethod As KeyValuePair(Of Integer, String)
        Private _sampleRate As Double = 1
        Private _supportedTypes As New List(Of Type)
        Private _available As Boolean = True
        ''' <summary>
        ''' A separate object from the entries of _possibleInputRanges, so copying bounds into it
        ''' does not alter the list.
        ''' </summary>
        Private _inputRange As New Range(Of Double)(-10, 10)
        Private _possibleInputRanges As New List(Of Range(Of Double))
        ''' <summary>
        ''' The sensor setters copy bounds into these objects rather than replacing them; Initialize
        ''' resets them to the input range.
        ''' </summary>
        Private _sensorInputRange As New Range(Of Double)(-10, 10)
        Private _sensorOutputRange As New Range(Of Double)(-10, 10)
        Private _sensorOutputUnits As String = "Volts"
        Private _sensorInputUnits As String = "Volts"
        Private _annotation As String = " "
        ''' <summary>
        ''' The keys are the numbers OversamplingMethod carries alongside the names; the other three
        ''' channel classes hold the same table.
        ''' </summary>
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
        Private _units As String = "Volts"
        Private _m As Double = 1
        Private _b As Double = 0
        Private _changedFlag As Boolean = False
        Private _windowSlope As Single = 1
        Private _windowOffset As Single = 0
        ''' <summary>
        ''' 20 / 16384, the slope the constructors compute for the ±10 V default.
        ''' </summary>
        Private _euSlope As Double = 0.001220703125
        Private _euOffset As Double = 0
        Private _engineeringUnits As String = "Volts"
        Private _physicalChannel As Integer = 1
        Private _mvFullScaleIndex As Integer = 1
        Private _gainIndex As Integer = 0
        Private _acquisitionMode As Integer = 0
        Private _thermocoupleIndex As Integer = 0
        Private _unipolarFlag As Boolean = False
        Private _inputRangeIndex As Integer = 0
        ''' <summary>
        ''' Gain code per entry of _possibleInputRanges, by position: ±10 V, ±5 V and ±2.5 V map to
        ''' 0, 1 and 2; 0–10 V and 0–5 V map to 0 and 1. A gain code alone can stand for two ranges,
        ''' so gGainIndex also consults _unipolarFlag.
        ''' </summary>
        Private _possibleGainIndexes As New List(Of Integer) From {0, 1, 2, 0, 1}

        ''' <summary>
        ''' Starts on ±10 V with euSlope 20 / 16384 = 0.001220703125 and euOffset 0; the physical
        ''' channel equals the channel number.
        ''' </summary>
        Public Sub New(ByVal channelNumber As Integer)
            _number = channelNumber
            _possibleInputRanges.Add(New Range(Of Double)(-10, 10))
            _possibleInputRanges.Add(New Range(Of Double)(-5, 5))
            _possibleInputRanges.Add(New Range(Of Double)(-2.5, 2.5))
            _possibleInputRanges.Add(New Range(Of Double)(0, 10))
            _possibleInputRanges.Add(New Range(Of Double)(0, 5))
            _supportedTypes.Add(GetType(DI2108PAnalogIn))
            ' ElementAt(1) takes the second pair the dictionary enumerates.
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange = New Range(Of Double)(-10, 10)
            _windowSlope = 1
            _windowOffset = 0
            ' Span over 16384 and midpoint over 32768; for ±10 V these are 0.001220703125 and 0.
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
            _engineeringUnits = "Volts"
            _physicalChannel = channelNumber
            _mvFullScaleIndex = 1
            _gainIndex = 0
            _acquisitionMode = 0
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' Number reads _number, which is still 0 here, so a channel built this way has number and
        ''' physical channel 0.
        ''' </summary>
        Public Sub New()
            _number = Number
            _possibleInputRanges.Add(New Range(Of Double)(-10, 10))
            _possibleInputRanges.Add(New Range(Of Double)(-5, 5))
            _possibleInputRanges.Add(New Range(Of Double)(-2.5, 2.5))
            _possibleInputRanges.Add(New Range(Of Double)(0, 10))
            _possibleInputRanges.Add(New Range(Of Double)(0, 5))
            _supportedTypes.Add(GetType(DI2108PAnalogIn))
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange = New Range(Of Double)(-10, 10)
            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
            _engineeringUnits = "Volts"
            _physicalChannel = Number
            _mvFullScaleIndex = 1
            _gainIndex = 0
            _acquisitionMode = 0
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' Restores the ±10 V defaults, resets _inputRangeIndex to 0 and copies that range into
        ''' the sensor input and output ranges. _unipolarFlag is not reset.
        ''' </summary>
        Public Function Initialize() As Integer Implements IChannel.Initialize
            Dim result As Integer = 0
            Try
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRangeIndex = 0
                _inputRange = New Range(Of Double)(-10, 10)
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Volts"
                ' Taken from Number, not from any argument, so a channel built with the
                ' parameterless constructor gets physical channel 0.
                _physicalChannel = Number
                _mvFullScaleIndex = 1
                _gainIndex = 0
                _acquisitionMode = 0
                _thermocoupleIndex = 0
                ' Sensor ranges are overwritten with the ±10 V input range, replacing any sensor
                ' scaling set earlier.
                _sensorInputRange.Maximum = _inputRange.Maximum
                _sensorInputRange.Minimum = _inputRange.Minimum
                _sensorOutputRange.Maximum = _inputRange.Maximum
                _sensorOutputRange.Minimum = _inputRange.Minimum
            Catch ex As Exception
                result = -1
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return result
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
                ' Longer units are cut to five characters, e.g. "Celsius" becomes "Celsi"; shorter
                ' text is kept as is, unlike engineeringUnits, which pads.
                If value.Count() > 5 Then
                    Dim shortUnits As String = value.Substring(0, 5)
                    _units = shortUnits
                Else
                    _units = value
                End If
            End Set
        End Property

        Public ReadOnly Property SupportedTypes As List(Of Type) Implements IChannel.SupportedTypes
            Get
                Dim list As New List(Of Type)(_supportedTypes)
                Return list
            End Get
        End Property

        Public ReadOnly Property Available As Integer Implements IIn.Available
            Get
                ' CInt(True) is -1 in Visual Basic, so an available channel reports -1, not 1.
                Return CInt(_available)
            End Get
        End Property

        Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
            Get
                Return _inputRangeIndex
            End Get
            Set(value As Integer)
                ' Indexes outside the five ranges are ignored. Indexes 3 and 4, whose ranges start
                ' at 0 V, set the unipolar flag; the others clear it.
                If value >= 0 And value < PossibleInputRanges.Count Then
                    _inputRangeIndex = value
                    If PossibleInputRanges(_inputRangeIndex).Minimum = 0 Then
                        _unipolarFlag = True
                    Else
                        _unipolarFlag = False
                    End If
                End If
            End Set
        End Property

        Public Property InputRange As Range(Of Double) Implements IIn.InputRange
            Get
                ' Rebuilt from the selected range on every read, so the returned object always
                ' matches InputRangeIndex.
                _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
                _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                Return _inputRange
            End Get
            Set(value As Range(Of Double))

            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Return _possibleInputRanges
            End Get
        End Property

        Public ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
            Get
                Return _possibleOversamplingModes
            End Get
        End Property

        Public Property SensorInputRange As Range(Of Double) Implements ISensor.SensorInputRange
            Get
                Return _sensorInputRange
            End Get
            Set(value As Range(Of Double))
                ' Copies the bounds into the existing object rather than keeping the caller's
                ' Range, so later changes to the caller's object do not reach this channel.
                _sensorInputRange.Maximum = value.Maximum
                _sensorInputRange.Minimum = value.Minimum
            End Set
        End Property

        Public Property SensorOutputRange As Range(Of Double) Implements ISensor.SensorOutputRange
            Get
                Return _sensorOutputRange
            End Get
            Set(value As Range(Of Double))
                _sensorOutputRange.Maximum = value.Maximum
                _sensorOutputRange.Minimum = value.Minimum
            End Set
        End Property

        Public Property SensorOutputUnits As String Implements ISensor.SensorOutputUnits
            Get
                Return _sensorOutputUnits
            End Get
            Set(value As String)
                _sensorOutputUnits = value
            End Set
        End Property

        Public Property SensorUnits As String Implements ISensor.SensorUnits
            Get
                Return _sensorInputUnits
            End Get
            Set(value As String)
                _sensorInputUnits = value
            End Set
        End Property

        Public Property m As Double Implements ISensor.m
            Get
                Return _m
            End Get
            Set(value As Double)
                _m = value
            End Set
        End Property

        Public Property b As Double Implements ISensor.b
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

        ''' <summary>
        ''' Stored as given; the constructors and Initialize reset it to 0.
        ''' </summary>
        Public Property acquisitionMode As Byte Implements IWelrovanChannel.acquisitionMode
            Get
                Return CByte(_acquisitionMode)
            End Get
            Set(value As Byte)
                _acquisitionMode = value And 255
            End Set
        End Property

        Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
            Get
                ' Reports the gain code paired with the current range index, not the stored
                ' _gainIndex.
                Return CByte(_possibleGainIndexes(_inputRangeIndex))
            End Get
            Set(value As Byte)
                Dim index As Integer = 0
                _gainIndex = value And 65535
                ' Finds the first position holding the code, so 0, 1 and 2 match positions 0, 1
                ' and 2. If no entry matches, the loop leaves index at 5, one past the last entry.
                For index = 0 To _possibleGainIndexes.Count - 1
                    If _gainIndex = _possibleGainIndexes(index) Then
                        Exit For
                    End If
                Next
                ' For a unipolar channel the position moves to the matching range that starts at 0
                ' V: gain 1 gives 1 + 3 = 4, the 0–5 V range, and gain 0 gives 3, the 0–10 V
                ' range.
                If _unipolarFlag Then
                    If index + 3 < _possibleGainIndexes.Count Then _inputRangeIndex = index + 3
                Else
                    ' A gain not in the list, or one with no unipolar range, keeps the previous
                    ' range index in either branch.
                    If index < _possibleGainIndexes.Count Then _inputRangeIndex = index
                End If
                ' Copies the resulting range into _inputRange so the stored bounds agree with the
                ' range index.
                _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
            End Set
        End Property

        Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
            Get
                Return _engineeringUnits
            End Get
            Set(value As String)
                ' Engineering units are held at exactly five characters: "V" becomes "V" plus four
                ' spaces, "Millivolts" becomes "Milli", and an empty string becomes five spaces.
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
                Return CByte(_mvFullScaleIndex)
            End Get
            Set(value As Byte)
                _mvFullScaleIndex = value And 255
            End Set
        End Property

        Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
            Get
                Return CByte(_physicalChannel)
            End Get
            Set(value As Byte)
                _physicalChannel = value And 255
            End Set
        End Property

        Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
            Get
                Return CByte(_thermocoupleIndex)
            End Get
            Set(value As Byte)
                _thermocoupleIndex = value And 255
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

        ''' <summary>
        ''' Setting the flag directly does not change the range index; it only decides how the next
        ''' gGainIndex assignment picks a range, so it must be set before the gain.
        ''' </summary>
        Public Property unipolarFlag As Boolean Implements IAnalogVoltage.unipolarFlag
            Get
                Return _unipolarFlag
            End Get
            Set(value As Boolean)
                _unipolarFlag = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Digital input channel with a single fixed range of -128 to 128; its range index is always 0
    ''' and its units stay "LSB".
    ''' </summary>
    Private Class DI2108PDigitalIn
        Implements IChannel, IDigital, IIn, IWelrovanChannel

        Private _number As Integer
        Private _priberoRange As New Range(Of Double)(-32768, 32767)
        Private _enabled As Boolean = False
        Private _oversamplingFactor As Double = 0
        Private _oversamplingMethod As KeyValuePair(Of Integer, String)
        Private _sampleRate As Double = 1
        Private _supportedTypes As New List(Of Type)
        Private _available As Boolean = True
        Private _inputRange As New Range(Of Double)(-128, 128)
        Private _possibleInputRanges As New List(Of Range(Of Double))
        Private _iODirection As Integer = 0
        Private _annotation As String = " "
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
        Private _units As String = "LSB"
        ''' <summary>
        ''' Port range 0 to 6, the same span the device gives its digital channels.
        ''' </summary>
        Private _ports As New Range(Of Integer)(0, 6)
        Private _changedFlag As Boolean = False
        Private _windowSlope As Single = 1
        Private _windowOffset As Single = 0
        Private _euSlope As Double = 0.001220703125
        Private _euOffset As Double = 0
        Private _engineeringUnits As String = "LSB"
        ''' <summary>
        ''' Overwritten by the constructor that takes a number; the device passes 8.
        ''' </summary>
        Private _physicalChannel As Integer = 9
        Private _mvFullScaleIndex As Integer = 0
        Private _gainIndex As Integer = 0
        Private _acquisitionMode As Integer = 40
        Private _thermocoupleIndex As Integer = 0

        Public Sub New(ByVal channelNumber As Integer)
            _number = channelNumber
            _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
            _supportedTypes.Add(GetType(DI2108PDigitalIn))
            _iODirection = 0
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1
            _windowOffset = 0
            ' 256 / 16384 = 0.015625 per count, and an offset of 0 for the symmetric range.
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
            _engineeringUnits = "LSB"
            _physicalChannel = channelNumber
            _mvFullScaleIndex = 0
            _gainIndex = 0
            _acquisitionMode = 40
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' _number is not set here, so the channel number and physical channel stay 0.
        ''' </summary>
        Public Sub New()
            _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
            _supportedTypes.Add(GetType(DI2108PDigitalIn))
            _iODirection = 0
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
            _engineeringUnits = "LSB"
            _physicalChannel = Number
            _mvFullScaleIndex = 0
            _gainIndex = 0
            _acquisitionMode = 40
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' Resets to the constructor defaults but keeps Enabled, Annotation, Ports and
        ''' OversamplingFactor as they are.
        ''' </summary>
        Public Function Initialize() As Integer Implements IChannel.Initialize
            Dim result As Integer = 0
            Try
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "LSB"
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = 40
                _thermocoupleIndex = 0
            Catch ex As Exception
                result = -1
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return result
        End Function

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

            End Set
        End Property

        Public ReadOnly Property SupportedTypes As List(Of Type) Implements IChannel.SupportedTypes
            Get
                Dim list As New List(Of Type)(_supportedTypes)
                Return list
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

        Public ReadOnly Property Available As Integer Implements IIn.Available
            Get
                Return CInt(_available)
            End Get
        End Property

        Public Property InputRange As Range(Of Double) Implements IIn.InputRange
            Get
                Return _inputRange
            End Get
            Set(value As Range(Of Double))
                ' Bounds are copied into the existing range; InputRangeIndex and
                ' PossibleInputRanges are not affected.
                _inputRange.Maximum = value.Maximum
                _inputRange.Minimum = value.Minimum
            End Set
        End Property

        Public Property Ports As Range(Of Integer) Implements IDigital.Ports
            Get
                Return _ports
            End Get
            Set(value As Range(Of Integer))
                _ports = value
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Return _possibleInputRanges
            End Get
        End Property

        Public ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
            Get
                Return _possibleOversamplingModes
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
                Return CByte(_acquisitionMode)
            End Get
            Set(value As Byte)

            End Set
        End Property

        Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
            Get
                Return CByte(_gainIndex)
            End Get
            Set(value As Byte)
                ' Stores the code as given; unlike the analog channel, no range is looked up.
                _gainIndex = value And 65535
            End Set
        End Property

        Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
            Get
                Return 0
            End Get
            Set(value As Integer)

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
                Return CByte(_mvFullScaleIndex)
            End Get
            Set(value As Byte)
                _mvFullScaleIndex = value And 255
            End Set
        End Property

        Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
            Get
                Return CByte(_physicalChannel)
            End Get
            Set(value As Byte)
                _physicalChannel = value And 255
            End Set
        End Property

        Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
            Get
                Return CByte(_thermocoupleIndex)
            End Get
            Set(value As Byte)
                _thermocoupleIndex = value And 255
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
    ''' Counter input channel with a single 0–65536 count range; its acquisition mode, gain code,
    ''' range and units keep the values the constructors and Initialize set.
    ''' </summary>
    Private Class DI2108PCounterIn
        Implements IChannel, IDigital, IIn, ICounter, IWelrovanChannel

        Private _number As Integer
        Private _dataRange As New Range(Of Double)(-32768, 32767)
        Private _enabled As Boolean = False
        Private _oversamplingFactor As Double = 0
        Private _oversamplingMethod As KeyValuePair(Of Integer, String)
        Private _sampleRate As Double = 1
        Private _supportedTypes As New List(Of Type)
        Private _available As Boolean = True
        Private _inputRange As New Range(Of Double)(0, 65536)
        Private _possibleInputRanges As New List(Of Range(Of Double))
        Private _iODirection As Integer
        Private _annotation As String = " "
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
        Private _units As String = "Cnts"
        Private _ports As New Range(Of Integer)(3, 3)
        Private _changedFlag As Boolean = False
        Private _windowSlope As Single = 1
        Private _windowOffset As Single = 0
        Private _euSlope As Double = 0.001220703125
        Private _euOffset As Double = 0
        Private _engineeringUnits As String = "Cnts"
        Private _physicalChannel As Integer = 1
        Private _mvFullScaleIndex As Integer = 0
        Private _gainIndex As Integer = 16
        Private _acquisitionMode As Integer = 102
        Private _thermocoupleIndex As Integer = 0

        Public Sub New(ByVal channelNumber As Integer)
            _number = channelNumber
            _possibleInputRanges.Add(New Range(Of Double)(0, 65536))
            _supportedTypes.Add(GetType(DI2108PCounterIn))
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _iODirection = 0
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1
            _windowOffset = 0
            ' For the 0–65536 range these give euSlope 65536 / 16384 = 4 and euOffset 65536 /
            ' 32768 = 2.
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
            _engineeringUnits = "Cnts"
            _physicalChannel = channelNumber
            _mvFullScaleIndex = 0
            _gainIndex = 16
            _acquisitionMode = 102
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' _number is not set here, so the channel number and physical channel stay 0.
        ''' </summary>
        Public Sub New()
            _possibleInputRanges.Add(New Range(Of Double)(0, 65536))
            _supportedTypes.Add(GetType(DI2108PCounterIn))
            _iODirection = 0
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
            _engineeringUnits = "Cnts"
            _physicalChannel = Number
            _mvFullScaleIndex = 0
            _gainIndex = 16
            _acquisitionMode = 102
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' Restores the constructor defaults; Enabled, Annotation and Ports are kept.
        ''' </summary>
        Public Function Initialize() As Integer Implements IChannel.Initialize
            Dim result As Integer = 0
            Try
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Cnts"
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 16
                _acquisitionMode = 102
                _thermocoupleIndex = 0
            Catch ex As Exception
                result = -1
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return result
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

            End Set
        End Property

        Public ReadOnly Property SupportedTypes As List(Of Type) Implements IChannel.SupportedTypes
            Get
                Dim list As New List(Of Type)(_supportedTypes)
                Return list
            End Get
        End Property

        Public Property Direction As Integer Implements IDigital.Direction
            Get
                Return _iODirection
            End Get
            Set(value As Integer)

            End Set
        End Property

        Public ReadOnly Property Available As Integer Implements IIn.Available
            Get
                Return CInt(_available)
            End Get
        End Property

        Public Property InputRange As Range(Of Double) Implements IIn.InputRange
            Get
                Return _inputRange
            End Get
            Set(value As Range(Of Double))

            End Set
        End Property

        Public Property Ports As Range(Of Integer) Implements IDigital.Ports
            Get
                Return _ports
            End Get
            Set(value As Range(Of Integer))
                _ports = value
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Return _possibleInputRanges
            End Get
        End Property

        Public ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
            Get
                Return _possibleOversamplingModes
            End Get
        End Property

        Public Sub Reset() Implements ICounter.Reset

        End Sub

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
                Return CByte(_acquisitionMode)
            End Get
            Set(value As Byte)

            End Set
        End Property

        Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
            Get
                Return CByte(_gainIndex)
            End Get
            Set(value As Byte)

            End Set
        End Property

        Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
            Get
                Return 0
            End Get
            Set(value As Integer)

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
                Return CByte(_mvFullScaleIndex)
            End Get
            Set(value As Byte)
                _mvFullScaleIndex = value And 255
            End Set
        End Property

        Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
            Get
                Return CByte(_physicalChannel)
            End Get
            Set(value As Byte)
                _physicalChannel = value And 255
            End Set
        End Property

        Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
            Get
                Return CByte(_thermocoupleIndex)
            End Get
            Set(value As Byte)
                _thermocoupleIndex = value And 255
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
    ''' Frequency input with ten ranges from 0–10000 Hz down to 0–10 Hz. The range index pairs by
    ''' position with gain codes 3 to 12 in _possibleGainIndexes, and Rate maps a rate in Hz to a
    ''' code through _frequencyIndex. Enabling this channel switches the device to its lower
    ''' throughput limits.
    ''' </summary>
    Private Class DI2108PFrequencyIn
        Implements IChannel, IIn, IFrequency, IDigital, IWelrovanChannel

        Private _number As Integer
        Private _dataRange As New Range(Of Double)(-32768, 32767)
        Private _enabled As Boolean = False
        Private _oversamplingFactor As Double = 0
        Private _oversamplingMethod As KeyValuePair(Of Integer, String)
        Private _sampleRate As Double = 1
        Private _supportedTypes As New List(Of Type)
        Private _available As Boolean = True
        Private _inputRange As New Range(Of Double)(0, 65536)
        Private _iODirection As Integer
        ''' <summary>
        ''' Default 10000, which _frequencyIndex maps to code 3, the same code _gainIndex starts
        ''' with.
        ''' </summary>
        Private _rate As Double = 10000
        Private _possibleFrequencyRanges As New List(Of Range(Of Double))
        Private _annotation As String = " "
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
        ''' <summary>
        ''' Rate-to-code table: each range maximum maps to the code that _possibleGainIndexes pairs
        ''' with that range, e.g. 1000 maps to 6. 50000 and 20000 have codes 1 and 2 but no matching
        ''' range.
        ''' </summary>
        Private _frequencyIndex As New Dictionary(Of Integer, Integer) From {{50000, 1}, {20000, 2}, {10000, 3}, {5000, 4}, {2000, 5}, {1000, 6}, {500, 7}, {200, 8}, {100, 9}, {50, 10}, {20, 11}, {10, 12}}
        Private _units As String = "Hz"
        Private _ports As New Range(Of Integer)(2, 2)
        Private _changedFlag As Boolean = False
        Private _windowSlope As Single = 1
        Private _windowOffset As Single = 0
        Private _euSlope As Double = 0.001220703125
        Private _euOffset As Double = 0
        Private _engineeringUnits As String = "Hz"
        Private _physicalChannel As Integer = 1
        Private _mvFullScaleIndex As Integer = 0
        Private _gainIndex As Integer = 3
        Private _acquisitionMode As Integer = 101
        Private _thermocoupleIndex As Integer = 0
        Private _newGainFlag As Boolean = False
        Private myConstants As New Header.Constants
        Private _baseFrequency As Double = 100000
        Private _inputRangeIndex As Integer = 0
        ''' <summary>
        ''' Position i holds the code for range i: 3 for 0–10000 Hz through 12 for 0–10 Hz.
        ''' </summary>
        Private _possibleGainIndexes As New List(Of Integer) From {3, 4, 5, 6, 7, 8, 9, 10, 11, 12}

        Public Sub New(ByVal channelNumber As Integer)
            _number = channelNumber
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
            _supportedTypes.Add(GetType(DI2108PFrequencyIn))
            _iODirection = 0
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange = New Range(Of Double)(0, 10000)
            _windowSlope = 1
            _windowOffset = 0
            ' For 0–10000 Hz these are 10000 / 16384 = 0.6103515625 and 10000 / 32768 =
            ' 0.30517578125.
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
            _engineeringUnits = "Hz"
            _physicalChannel = channelNumber
            _mvFullScaleIndex = 0
            _gainIndex = 3
            _acquisitionMode = 101
            _thermocoupleIndex = 0
        End Sub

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
            _supportedTypes.Add(GetType(DI2108PFrequencyIn))
            _iODirection = 0
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange = New Range(Of Double)(0, 10000)
            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
            _engineeringUnits = "Hz"
            _physicalChannel = Number
            _mvFullScaleIndex = 0
            _gainIndex = 3
            _acquisitionMode = 101
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' Restores the defaults but keeps _inputRangeIndex, Rate, Enabled, Annotation and Ports.
        ''' </summary>
        Public Function Initialize() As Integer Implements IChannel.Initialize
            Dim result As Integer = 0
            Try
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                ' A new Range object replaces _inputRange; because _inputRangeIndex is not reset,
                ' gGainIndex keeps reporting the code of the last selected range.
                _inputRange = New Range(Of Double)(0, 10000)
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Hz"
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 3
                _acquisitionMode = 101
                _thermocoupleIndex = 0
            Catch ex As Exception
                result = -1
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return result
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

            End Set
        End Property

        Public ReadOnly Property SupportedTypes As List(Of Type) Implements IChannel.SupportedTypes
            Get
                Dim list As New List(Of Type)(_supportedTypes)
                Return list
            End Get
        End Property

        Public Property Direction As Integer Implements IDigital.Direction
            Get
                Return _iODirection
            End Get
            Set(value As Integer)

            End Set
        End Property

        Public ReadOnly Property Available As Integer Implements IIn.Available
            Get
                Return CInt(_available)
            End Get
        End Property

        Public Property InputRange As Range(Of Double) Implements IIn.InputRange
            Get
                Return _inputRange
            End Get
            Set(value As Range(Of Double))
                ' Copies bounds only; the range index and gain code stay as they were.
                _inputRange.Maximum = value.Maximum
                _inputRange.Minimum = value.Minimum
            End Set
        End Property

        Public Property Ports As Range(Of Integer) Implements IDigital.Ports
            Get
                Return _ports
            End Get
            Set(value As Range(Of Integer))
                _ports = value
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Return _possibleFrequencyRanges
            End Get
        End Property

        Public ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
            Get
                Return _possibleOversamplingModes
            End Get
        End Property

        Public Property Rate As Double Implements IFrequency.Rate
            Get
                Return _rate
            End Get
            Set(value As Double)
                ' CInt rounds the rate, which must then be a key of _frequencyIndex; otherwise the
                ' lookup throws KeyNotFoundException after _rate has already been stored. Example:
                ' 1000 Hz stores code 6. Only _gainIndex changes; the range index, and so
                ' gGainIndex, stay as they were.
                _rate = value
                _gainIndex = _frequencyIndex(CInt(_rate))
            End Set
        End Property

        Public ReadOnly Property SupportedFrequencyRanges As List(Of Range(Of Double)) Implements IFrequency.SupportedFrequencyRanges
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
                Return CByte(_acquisitionMode)
            End Get
            Set(value As Byte)

            End Set
        End Property

        Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
            Get
                ' Returns the code for the current range index, e.g. index 3, the 0–1000 Hz range,
                ' gives 6.
                Return CByte(_possibleGainIndexes(_inputRangeIndex))
            End Get
            Set(value As Byte)
                Dim found As Boolean = False
                Dim index As Integer = 0
                _gainIndex = value And 65535
                ' A known code selects its range, e.g. 6 gives index 3, 0–1000 Hz; an unknown code
                ' falls back to index 0, 0–10000 Hz.
                For index = 0 To _possibleGainIndexes.Count - 1
                    If _gainIndex = _possibleGainIndexes(index) Then
                        found = True
                        Exit For
                    End If
                Next
                If found Then
                    _inputRangeIndex = index
                Else
                    _inputRangeIndex = 0
                End If
                _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
            End Set
        End Property

        Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
            Get
                Return _inputRangeIndex
            End Get
            Set(value As Integer)
                ' Out-of-range indexes are ignored; unlike gGainIndex, this does not copy the
                ' range into _inputRange.
                If value >= 0 And value < PossibleInputRanges.Count Then _inputRangeIndex = value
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
                Return CByte(_mvFullScaleIndex)
            End Get
            Set(value As Byte)
                _mvFullScaleIndex = value And 255
            End Set
        End Property

        Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
            Get
                Return CByte(_physicalChannel)
            End Get
            Set(value As Byte)
                _physicalChannel = value And 255
            End Set
        End Property

        Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
            Get
                Return CByte(_thermocoupleIndex)
            End Get
            Set(value As Byte)
                _thermocoupleIndex = value And 255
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
                ' The only channel class here that stores useNewGainFlag; the others always report
                ' False.
                Return _newGainFlag
            End Get
            Set(value As Boolean)
                _newGainFlag = value
            End Set
        End Property
    End Class

#End Region

End Class

End Namespace
