' Models a DI-1210 data acquisition unit that is reached either over USB through LibUsbDotNet or
' over UDP. It holds the sampling, trigger and storage settings that other code reads through the
' IDevice, IStorage, ITimedStorage and ITrigger interfaces. Each connection-taking constructor
' stores the connection and builds the channel list: eight analog inputs numbered 0 to 7, then one
' digital, one frequency and one counter channel numbered 8, 9 and 10. Hardware revision, firmware
' revision and key are fetched on first use by sending ASCII commands of the form "info N", taking
' the text after the echoed command, and caching it; the capability properties are derived from
' those cached values. The sample interval is the product of burst divider, decimation factor and
' averaging counter divided by the 60 MHz base clock, and SetSampleInterval searches for the
' combination nearest a requested interval, so channels should be enabled before it is called.
Imports LibUsbDotNet
Imports LibUsbDotNet.Main
Imports WindowsApplication1.Pribero.Connections
Imports System.Net.Sockets
Imports WindowsApplication1.Pribero.Channels
Imports System.Net
Imports System.Threading
Imports System.ComponentModel

Imports System.Text

Namespace Pribero.Devices
''' <summary>
''' One object plays device, trigger and storage roles at once, so trigger and recording settings
''' live as plain fields beside the sampling counters and are read back through whichever interface
''' the caller holds.
''' </summary>
Public Class DI1210
    Implements IDevice, Storage.IStorage, Trigger.ITrigger, Storage.ITimedStorage


#Region "Properties"

    ''' <summary>
    ''' Holds either a LibUSBConnection or a UDPConnection, and most methods choose their path with
    ''' TypeOf or DirectCast against those two types. A connection of any other type matches no
    ''' TypeOf branch, so those methods return empty results, while the methods that DirectCast
    ''' straight to one type throw instead.
    ''' </summary>
    Public WithEvents _Connection As Connections.IConnection
    ''' <summary>
    ''' Only GetHardwareRev2 reads this client, polling its Available count; every other UDP
    ''' exchange goes through the UDPConnection held in _Connection.
    ''' </summary>
    Public WithEvents _UDPListener As New UdpClient

    Friend Const ModelName As String = "DI-1210"
    ''' <summary>
    ''' Every interval in the class is a tick count divided by this clock. With the default counters
    ''' of 60000, 1 and 1 the interval is 60000 / 60,000,000 = 0.001 s.
    ''' </summary>
    Friend Const BASE_CLOCK_FREQUENCY As Double = 60000000.0  'base clock frequency
    ''' <summary>
    ''' Burst counter bounds used by the interval searches. The minimum also forms the lower end of
    ''' _burstRateDividerRange, whose upper end is UShort.MaxValue, so BurstRateDivider accepts up
    ''' to 65535 while the searches produce at most 3000.
    ''' </summary>
    Friend Const MAX_BURST_COUNTER As Integer = 3000
    Friend Const MIN_BURST_COUNTER As Integer = 375
    Friend Const MAX_DEC_VALUE As Integer = 512
    Friend Const MIN_DEC_VALUE As Integer = 1
    Friend Const MAX_DECA_VALUE As Integer = 40000 'the maximum allowable oversampling factor (averaging counter)
    Friend Const MIN_DECA_VALUE As Integer = 1
    ''' <summary>
    ''' SetSampleInterval rejects a request when enabled channels divided by the interval exceeds
    ''' 160000, so ten channels at 50 µs (200000 per second) are refused. MaxThroughput reports the
    ''' lower figure instead whenever the frequency channel is enabled.
    ''' </summary>
    Friend Const MAX_THROUGHPUT As Double = 160000.0  'theoretical maximum throughput
    Friend Const MAX_THROUGHPUT_WITH_RATE As Double = 40000.0  'theoretical maximum throughput

    ''' <summary>
    ''' Equal to MAX_BURST_COUNTER, so with a frequency channel enabled FindClosestInterval's outer
    ''' loop runs for a burst count of 3000 only.
    ''' </summary>
    Friend Const MIN_BURST_COUNTER_WITH_RATE As Integer = 3000
    ''' <summary>
    ''' Caps the DecimationFactor setter and bounds the decimation value j that FindClosestInterval
    ''' accepts.
    ''' </summary>
    Friend Const _maxDecimationFactor As Integer = 512

    ''' <summary>
    ''' These thresholds are compared with HardwareRev read as hexadecimal through Val("&amp;H"
    ''' &amp; text). A revision "4E" gives 78 and passes the standalone and Ethernet checks, while
    ''' an empty revision parses as 0 and fails all three.
    ''' </summary>
    Friend Const HARDWARE_REV_STAND_ALONE_SUPPORTED As Integer = 78    '4E
    Friend Const HARDWARE_REV_RECORD_ON_PU_SUPPORTED As Integer = 80    '50
    Friend Const HARDWARE_REV_ETHERNET_SUPPORTED As Integer = 78        '4E

    ''' <summary>
    ''' LocaltimeSupported compares the firmware text, formatted with two decimals such as "1.40",
    ''' against this number.
    ''' </summary>
    Friend Const FIRMWARE_REV_UTC_SUPPORTED As Single = 1.39

    ''' <summary>
    ''' Limits the BurstRateDivider setter. The connection-taking constructors set it to 375..65535,
    ''' while the parameterless constructor leaves it as a default Range.
    ''' </summary>
    Friend _burstRateDividerRange As New Range(Of Integer)

    Private _Description As String 'short description
    Private _Running As Boolean 'running status

    Friend _commandBuffer As Byte()
    Private _acquiring As Boolean = False
    Private _DataBuffer As Short()
    Private _asciData As String = ""

    ''' <summary>
    ''' The list constructor copies every serial it is given, but only the first one is passed to
    ''' the USB connection.
    ''' </summary>
    Friend _serialNumber As List(Of String)

    Private _dllName As String
    ''' <summary>
    ''' Starts at 0, and GetSerialNumber sets it to 2 when its outer block fails; callers read it
    ''' through Status.
    ''' </summary>
    Friend _status As Integer = 0

    'Model Information 
    Private _ModelNumber As String = ModelName
    ''' <summary>
    ''' Cache for Key. An empty value means not yet read, so a device that returns nothing is
    ''' queried again on each read of Key.
    ''' </summary>
    Friend _key As String = ""

    'Channel Information
    Private _analogChannelsRange As New Range(Of Integer)
    Private _digitalChannelsRange As New Range(Of Integer)
    Private _rateChannelsRange As New Range(Of Integer)
    Private _counterChannelsRange As New Range(Of Integer)

    ''' <summary>
    ''' Written by the SampleInterval setter and by SetSampleInterval, but the SampleInterval getter
    ''' recomputes the interval from the three counters instead of reading this field.
    ''' </summary>
    Private _sampleInterval As Double = 0.001

    'Sampling vaiables
    Private _decimationFactor As Integer = 1
    ''' <summary>
    ''' Together with the decimation factor and averaging counter below, these defaults give 60000 ×
    ''' 1 × 1 / 60 MHz = 0.001 s, matching the _sampleInterval default.
    ''' </summary>
    Private _burstrateDivider As Integer = 60000
    Private _averagingCounter As Integer = 1
    ''' <summary>
    ''' Caps only the AveragingCounter setter; SetSampleInterval writes _averagingCounter directly
    ''' with whatever FindClosestInterval picked, which can be as high as MAX_DECA_VALUE.
    ''' </summary>
    Private _maxAveragingCounter As Integer = 32767
    ''' <summary>
    ''' An empty string means the revision has not been read yet, or the last read failed, so
    ''' HardwareRev queries the device again.
    ''' </summary>
    Private _HardwareRev As String = ""
    Private _StandaloneFlag As Boolean = False
    Private _connectionType As Type

    ''' <summary>
    ''' Rewritten on every read of EthernetSupported, so it reflects only the most recent check.
    ''' </summary>
    Private _ethernetSupportedFlag As Boolean = False


    'ITimedStorage
    Private _fileFormat As Storage.FileFormat = Storage.FileFormat.WHC
    Private _fileSize As Long = 0
    Private _recordingLength As Long = 0
    Private _recordingMode As Storage.RecordingMode
    Private _headerSize As Integer = 1536

    'Trigger variables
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
    ''' <summary>
    ''' Sixteen entries keyed 0 to 15. Each constructor copies only the values, converted to Double,
    ''' into _possibleHysteresisValues, so the keys are not kept.
    ''' </summary>
    Private HYSTERESIS_VALUES As New Dictionary(Of Integer, Integer) From {{0, 0}, {1, 16}, {2, 32}, {3, 48}, {4, 64}, {5, 96}, {6, 144}, {7, 208}, {8, 304}, {9, 448}, {10, 640}, {11, 928}, {12, 1344}, {13, 1592}, {14, 2816}, {15, 4080}}
    ''' <summary>
    ''' Returned by reference from PossibleHysteresisValues, so a caller that edits the list changes
    ''' the device's own list.
    ''' </summary>
    Private _possibleHysteresisValues As New List(Of Double)
    Private _remoteStorageEnabled As Integer = 0
    Private _remoteStorageLevel As Integer = 0

    ''' <summary>
    ''' Cache for FirmwareRev; an empty string means not yet read. The USB path also maps a
    ''' "timeout" reply back to empty so that it is retried.
    ''' </summary>
    Private _firwareRev As String = ""
    Private _viewerAvailable As Boolean = False

    ''' <summary>
    ''' Nothing in the class assigns this field, so sampleIntervalMode reports 0.
    ''' </summary>
    Private _sampleIntervalMode As Integer = 0

    ''' <summary>
    ''' Both capability caches below are rewritten every time their property is read. SyncSupported,
    ''' in contrast, is a plain flag that starts True.
    ''' </summary>
    Private _recordOnPUSupportedFlag As Boolean = False
    Private _syncSupportedFlag As Boolean = True
    Private _startDateTime As DateTime = Now
    Private _endDateTime As DateTime = Now
    Private _dailyRecordFlag As Boolean = False
    Private _timedStorageFlag As Boolean = False

    ''' <summary>
    ''' Written only by LocaltimeSupported, so UTCSupportFlag reads False until LocaltimeSupported
    ''' has been read at least once.
    ''' </summary>
    Private _UTCSupportFlag As Boolean = False
    Private _UTCFlag As Boolean = True
    Private _recordOnPowerUpFlag As Boolean = False

#End Region 'Properties

#Region "Field Definitions"
    ''' <summary>
    ''' The order is fixed by the constructors: indexes 0-7 are analog, 8 digital, 9 frequency and
    ''' 10 counter. MaxThroughput relies on index 9 being the frequency channel.
    ''' </summary>
    Private _Channels As New List(Of IChannel)
#End Region 'Fields

#Region "Methods"
    ''' <summary>
    ''' Leaves _Connection Nothing, _serialNumber Nothing and _Channels empty. In that state
    ''' HardwareRev and FirmwareRev return "" because no TypeOf branch matches, and MaxThroughput
    ''' fails because Channels(9) does not exist.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' An empty serial list throws at serialNumber(0), and there is no Try here, so the constructor
    ''' fails before any channel is built.
    ''' </summary>
    Sub New(ByVal myUSBDevice As UsbRegistry, ByVal serialNumber As List(Of String))
        Dim i As Integer


        ' Query methods below check IsConnected and call Connect themselves when needed, then
        ' disconnect only if they were the ones that opened the link.
        _Connection = New LibUSBConnection(myUSBDevice, serialNumber(0))

        _Description = ""
        _Running = False
        _acquiring = False
        _serialNumber = New List(Of String)
        For Each sn As String In serialNumber
            _serialNumber.Add(sn)
        Next
        _ModelNumber = ModelName
        _analogChannelsRange = New Range(Of Integer)(0, 7)
        _digitalChannelsRange = New Range(Of Integer)(0, 6)
        _rateChannelsRange = New Range(Of Integer)(1, 1)
        _counterChannelsRange = New Range(Of Integer)(1, 1)
        ' Values outside this range are ignored by the BurstRateDivider setter.
        _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, UShort.MaxValue)


        _startDateTime = DateAndTime.Now
        _endDateTime = DateAndTime.Now
        _dailyRecordFlag = False
        _timedStorageFlag = False

        'initialize channels:
        Dim myChannel As IChannel
        ' Creates analog channels numbered 0 to 7, each also using its number as its physical
        ' channel.
        For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
            myChannel = New DI1210AnalogIn(i)
            _Channels.Add(myChannel)
        Next

        ' A VB For loop leaves its counter one past Maximum, so i is 8 here, and the digital
        ' channel is numbered 8.
        myChannel = New DI1210DigitalIn(i)
        _Channels.Add(myChannel)
        i = i + 1

        ' i is now 9 for the frequency channel, matching the index MaxThroughput reads.
        myChannel = New DI1210FrequencyIn(i)
        _Channels.Add(myChannel)
        i = i + 1

        ' i is 10 here, giving the counter channel the last number and list index.
        myChannel = New DI1210CounterIn(i)
        _Channels.Add(myChannel)

        ' The list starts empty for a new object, so this fills it with the sixteen hysteresis
        ' values in the dictionary's enumeration order.
        _possibleHysteresisValues.Clear()
        For Each item As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
            _possibleHysteresisValues.Add(item.Value)
        Next

    End Sub

    ''' <summary>
    ''' Same setup as the list overload, but with a single serial. An empty string is passed to
    ''' LibUSBConnection as it is.
    ''' </summary>
    Sub New(ByVal myUSBDevice As UsbRegistry, ByVal serialNumber As String)
        Dim i As Integer


        _Connection = New LibUSBConnection(myUSBDevice, serialNumber)

        _Description = ""
        _Running = False
        _acquiring = False
        _serialNumber = New List(Of String)
        _serialNumber.Add(serialNumber)
        _ModelNumber = ModelName
        _analogChannelsRange = New Range(Of Integer)(0, 7)
        _digitalChannelsRange = New Range(Of Integer)(0, 6)
        _rateChannelsRange = New Range(Of Integer)(1, 1)
        _counterChannelsRange = New Range(Of Integer)(1, 1)
        _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, UShort.MaxValue)


        _startDateTime = DateAndTime.Now
        _endDateTime = DateAndTime.Now
        _dailyRecordFlag = False
        _timedStorageFlag = False

        'initialize channels:
        Dim myChannel As IChannel
        For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
            myChannel = New DI1210AnalogIn(i)
            _Channels.Add(myChannel)
        Next

        myChannel = New DI1210DigitalIn(i)
        _Channels.Add(myChannel)
        i = i + 1

        myChannel = New DI1210FrequencyIn(i)
        _Channels.Add(myChannel)
        i = i + 1

        myChannel = New DI1210CounterIn(i)
        _Channels.Add(myChannel)

        _possibleHysteresisValues.Clear()
        For Each item As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
            _possibleHysteresisValues.Add(item.Value)
        Next
    End Sub


    ''' <summary>
    ''' Ethernet variant: it keeps the given UDPConnection, reports model "DI-1210E" and takes its
    ''' serial from the connection's _SerialNumber field.
    ''' </summary>
    Sub New(ByVal myConnection As UDPConnection)
        Dim i As Integer

        ' Any exception here is caught and dropped, leaving an object with only the fields
        ' assigned before the failure, for example a null serial list or a partly built channel
        ' list.
        Try
            _Connection = myConnection
            _Description = ""
            _Running = False
            _acquiring = False
            _ModelNumber = "DI-1210E"

            _serialNumber = New List(Of String)
            _serialNumber.Add(myConnection._SerialNumber)

            ' Only stored. SampleInterval's getter still derives its value from the counters,
            ' which are unchanged by this line.
            _sampleInterval = 0.01
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            _digitalChannelsRange = New Range(Of Integer)(0, 6)
            _rateChannelsRange = New Range(Of Integer)(1, 1)
            _counterChannelsRange = New Range(Of Integer)(1, 1)
            _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, UShort.MaxValue)
            _status = 0

            _startDateTime = DateAndTime.Now
            _endDateTime = DateAndTime.Now
            _dailyRecordFlag = False
            _timedStorageFlag = False

            'initialize channels:
            Dim myChannel As IChannel
            For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                myChannel = New DI1210AnalogIn(i)
                _Channels.Add(myChannel)
            Next
            myChannel = New DI1210DigitalIn(i)
            _Channels.Add(myChannel)
            i = i + 1
            myChannel = New DI1210FrequencyIn(i)
            _Channels.Add(myChannel)
            i = i + 1
            myChannel = New DI1210CounterIn(i)
            _Channels.Add(myChannel)

            _possibleHysteresisValues.Clear()
            For Each item As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(item.Value)
            Next
        Catch ex As Exception
            Dim temp As String = ex.Message
        End Try
    End Sub

#End Region

#Region "Properties List"

    ''' <summary>
    ''' Swapping the connection does not clear the cached hardware revision, firmware revision or
    ''' key, so values read from the old device are still reported.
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
    ''' Private but bound to the interface member, so it can be read through an IDevice reference
    ''' only.
    ''' </summary>
    Private ReadOnly Property sampleIntervalMode As Integer Implements IDevice.sampleIntervalMode
        Get
            Return _sampleIntervalMode
        End Get
    End Property


    ''' <summary>
    ''' The getter always recomputes from the counters, while the setter only stores _sampleInterval
    ''' without touching them. Setting 0.5 with default counters still reads back 0.001, so use
    ''' SetSampleInterval to change the actual rate.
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
    ''' Fixed bounds of 6.25 µs to 1024 s taken from GetSampleIntervalRange; they do not depend on
    ''' which channels are enabled.
    ''' </summary>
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
            ' Only the upper bound is enforced: 600 becomes 512, while 0 or a negative value is
            ' stored as given and makes GetSampleInterval return 0 or a negative interval.
            If value <= _maxDecimationFactor Then
                _decimationFactor = value
            Else
                _decimationFactor = _maxDecimationFactor
            End If
        End Set
    End Property

    ''' <summary>
    ''' the averaging counter of the A/D subsystem.  (over-sampling factor)
    ''' (decimation factor * averaging counter = over-sampling factor)
    ''' </summary>
    Public Property AveragingCounter As Integer Implements IDevice.AveragingCounter
        Get
            Return _averagingCounter
        End Get
        Set(value As Integer)
            ' Clamps from above only, for example 40000 becomes 32767. Values below 1 pass through
            ' unchanged.
            If value <= _maxAveragingCounter Then
                _averagingCounter = value
            Else
                _averagingCounter = _maxAveragingCounter
            End If
        End Set
    End Property

    ''' <summary>
    ''' divides the sample rate internally on the device before sending packets of data over the USB
    ''' </summary>
    Public Property BurstRateDivider As Integer
        Get
            Return _burstrateDivider
        End Get
        Set(value As Integer)
            ' Values outside _burstRateDividerRange leave the divider unchanged without any error,
            ' so with the constructor ranges a value of 100 or 70000 is silently dropped.
            If Not _burstRateDividerRange.ContainsValue(value) Then Exit Property
            _burstrateDivider = value
        End Set
    End Property


    Public ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
        Get
            Return _Running
        End Get
    End Property

    Public ReadOnly Property StandaloneSupported As Boolean Implements IDevice.StandaloneSupported
        Get
            ' Reading HardwareRev may trigger a device query on first use. A revision of "4E"
            ' gives 78 ≥ 78 and returns True, while "4D" gives 77 and returns False.
            If Val("&H" & HardwareRev) >= HARDWARE_REV_STAND_ALONE_SUPPORTED Then
                _StandaloneFlag = True
            Else
                _StandaloneFlag = False
            End If
            Return _StandaloneFlag
        End Get
    End Property

    Public ReadOnly Property EthernetSupported As Boolean Implements IDevice.EthernetSupported
        Get
            ' Records whether the USB link was open before this check, so the link can be restored
            ' to its prior state afterwards.
            Dim alreadyConnectedFlag As Boolean = False
            'check if hardware supports it
            If Val("&H" & HardwareRev) >= HARDWARE_REV_ETHERNET_SUPPORTED Then
                'check if currently using it
                If _Connection.GetType() Is GetType(UDPConnection) Then
                    ' When already talking over UDP, Ethernet support is taken as proven without
                    ' asking the device.
                    _ethernetSupportedFlag = True
                Else
                    'check if available
                    'if not connected connect
                    If Not DirectCast(_Connection, LibUSBConnection).IsConnected Then
                        ' Any non-UDP connection is cast to LibUSBConnection here. This getter has
                        ' no Try block, so a failed cast or connect reaches the caller.
                        DirectCast(_Connection, LibUSBConnection).Connect()
                    Else
                        alreadyConnectedFlag = True
                    End If

                    'send command
                    Dim command As String = "info E"
                    'get response
                    Dim myResponse As String = SendCommandWithEcho(command, 1, 200)
                    ' The reply is the text after the echoed "info E". Any reply containing the
                    ' character "1" counts as supported; an empty reply or "0" does not.
                    If myResponse.Contains("1") Then
                        _ethernetSupportedFlag = True
                    Else
                        _ethernetSupportedFlag = False
                    End If

                    ' Disconnects only if this getter opened the link, so a caller that already
                    ' held an open USB connection keeps it.
                    If Not alreadyConnectedFlag Then DirectCast(_Connection, LibUSBConnection).Disconnect()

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


    Public ReadOnly Property RecordOnPUSupported As Boolean Implements IDevice.RecordOnPUSupported
        Get
            ' Uses the higher threshold of 80: a revision of "4E" (78) supports standalone and
            ' Ethernet but not record on power-up, while "50" supports all three.
            If Val("&H" & HardwareRev) >= HARDWARE_REV_RECORD_ON_PU_SUPPORTED Then
                _recordOnPUSupportedFlag = True
            Else
                _recordOnPUSupportedFlag = False
            End If
            Return _recordOnPUSupportedFlag
        End Get
    End Property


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


    Public ReadOnly Property Key As String Implements IDevice.Key
        Get
            ' GetKey returns "" on any failure, which keeps the cache empty, so the next read of
            ' Key tries again.
            If _key = "" Then _key = GetKey()
            Return _key
        End Get
    End Property


    Public ReadOnly Property BaseClockFrequency As Double Implements IDevice.BaseClockFrequency
        Get
            Return BASE_CLOCK_FREQUENCY
        End Get
    End Property

    Public ReadOnly Property ModelNumber As String Implements IDevice.ModelNumber
        Get
            Return _ModelNumber
        End Get
    End Property

    Public Property FirmwareRev As String Implements IDevice.FirmwareRev
        Get
            Dim delay As Integer = 3
            ' The delay local above is not used. Only the first successful read queries the
            ' device, and later reads return the cached text.
            If _firwareRev = "" Then
                If TypeOf _Connection Is LibUSBConnection Then
                    _firwareRev = GetFirmwareRev(DirectCast(_Connection, LibUSBConnection))
                    ' A "timeout" reply is not cached, so the next read retries. The UDP branch
                    ' has no such check.
                    If _firwareRev = "timeout" Then
                        _firwareRev = ""
                    End If
                ElseIf TypeOf _Connection Is UDPConnection Then
                    _firwareRev = GetFirmwareRev(DirectCast(_Connection, UDPConnection))
                End If
            End If
            Return _firwareRev
        End Get
        Set(value As String)

        End Set
    End Property

    Public ReadOnly Property HardwareRev As String Implements IDevice.HardwareRev
        Get
            Dim delay As Integer = 3
            ' Same lazy pattern as FirmwareRev. The USB reply is the two hex characters that
            ' StandaloneSupported, EthernetSupported and RecordOnPUSupported parse with Val("&H" &
            ' ...).
            If _HardwareRev = "" Then
                If TypeOf _Connection Is LibUSBConnection Then
                    _HardwareRev = GetHardwareRev(DirectCast(_Connection, LibUSBConnection))
                    If _HardwareRev = "timeout" Then
                        _HardwareRev = ""
                    End If
                ElseIf TypeOf _Connection Is UDPConnection Then
                    _HardwareRev = GetHardwareRev(DirectCast(_Connection, UDPConnection))
                End If
            End If
            Return _HardwareRev
        End Get

    End Property

    Public ReadOnly Property Channels As List(Of IChannel) Implements IDevice.Channels
        Get
            ' Returns a new list holding the same channel objects. Adding or removing items does
            ' not affect the device, but setting Enabled or ranges on an item does.
            Return New List(Of IChannel)(_Channels)
        End Get
    End Property


    Public Property FileFormat As Storage.FileFormat Implements Storage.IStorage.FileFormat
        Get
            Return _fileFormat
        End Get
        Set(value As Storage.FileFormat)
            _fileFormat = value
        End Set
    End Property

    Public Property FileSize As Long Implements Storage.IStorage.FileSize
        Get
            Return _fileSize
        End Get
        Set(value As Long)
            _fileSize = value
        End Set
    End Property

    Public Property HeaderSize As Long Implements Storage.IStorage.HeaderSize
        Get
            Return _headerSize
        End Get
        Set(value As Long)
            _headerSize = value
        End Set
    End Property

    Public Property RecordingLength As Long Implements Storage.IStorage.RecordingLength
        Get
            Return _recordingLength
        End Get
        Set(value As Long)
            _recordingLength = value
        End Set
    End Property

    Public Property RecordingMode As Storage.RecordingMode Implements Storage.IStorage.RecordingMode
        Get
            Return _recordingMode
        End Get
        Set(value As Storage.RecordingMode)
            _recordingMode = value
        End Set
    End Property

    Public Property Enabled As Integer Implements Trigger.ITrigger.Enabled
        Get
            Return _triggerEnabled
        End Get
        Set(value As Integer)
            _triggerEnabled = value
        End Set
    End Property

    Public Property ChannelNumber As Integer Implements Trigger.ITrigger.ChannelNumber
        Get
            Return _triggerChannel
        End Get
        Set(value As Integer)
            _triggerChannel = value
        End Set
    End Property

    Public Property ChannelIndex As Integer Implements Trigger.ITrigger.ChannelIndex
        Get
            Return _triggerIndex
        End Get
        Set(value As Integer)
            _triggerIndex = value
        End Set
    End Property

    Public Property HysteresisValue As Double Implements Trigger.ITrigger.HysteresisValue
        Get
            Return _triggerHysteresis
        End Get
        Set(value As Double)
            _triggerHysteresis = value
        End Set
    End Property

    Public Property Level As Double Implements Trigger.ITrigger.Level
        Get
            Return _triggerLevel
        End Get
        Set(value As Double)
            _triggerLevel = value
        End Set
    End Property

    Public Property PostTriggerLength As UInt32 Implements Trigger.ITrigger.PostTriggerLength
        Get
            Return _postTriggerLength
        End Get
        Set(value As UInt32)
            _postTriggerLength = value
        End Set
    End Property

    Public Property PreTriggerLength As UInt32 Implements Trigger.ITrigger.PreTriggerLength
        Get
            Return _preTriggerLength
        End Get
        Set(value As UInt32)
            _preTriggerLength = value
        End Set
    End Property

    Public Property ReArm As Boolean Implements Trigger.ITrigger.ReArm
        Get
            Return _triggerReArm
        End Get
        Set(value As Boolean)
            _triggerReArm = value
        End Set
    End Property

    Public Property Slope As Integer Implements Trigger.ITrigger.Slope
        Get
            Return _TriggerSlope
        End Get
        Set(value As Integer)
            _TriggerSlope = value
        End Set
    End Property

    Public Property Units As String Implements Trigger.ITrigger.Units
        Get
            Return _triggerUnits
        End Get
        Set(value As String)
            _triggerUnits = value
        End Set
    End Property

    Public ReadOnly Property PossibleHysteresisValues As List(Of Double) Implements Trigger.ITrigger.PossibleHysteresisValues
        Get
            Return _possibleHysteresisValues
        End Get
    End Property

    Public Property RemoteStorageEnabled As Integer Implements Storage.IStorage.RemoteStorageEnabled
        Get
            Return _remoteStorageEnabled
        End Get
        Set(value As Integer)
            _remoteStorageEnabled = value
        End Set
    End Property

    Public Property RemoteStorageLevel As Integer Implements Storage.IStorage.RemoteStorageLevel
        Get
            Return _remoteStorageLevel
        End Get
        Set(value As Integer)
            _remoteStorageLevel = value
        End Set
    End Property

    Public Property VeiwerAvailable As Boolean Implements Storage.IStorage.VeiwerAvailable
        Get
            Return _viewerAvailable
        End Get
        Set(value As Boolean)
            _viewerAvailable = value
        End Set
    End Property

    Public ReadOnly Property MaxThroughput As Double Implements Storage.IStorage.MaxThroughput
        Get
            ' Channels(9) is the frequency channel by constructor order. When it is enabled the
            ' limit drops from 160000 to 40000 samples per second. Each call copies the channel
            ' list.
            If Channels(9).Enabled Then
                Return MAX_THROUGHPUT_WITH_RATE
            Else
                Return MAX_THROUGHPUT
            End If
        End Get

    End Property

    Public Property StartDateTime As DateTime Implements Storage.ITimedStorage.StartDateTime
        Get
            Return _startDateTime
        End Get
        Set(value As DateTime)
            _startDateTime = value
        End Set
    End Property

    Public Property endDateTime As DateTime Implements Storage.ITimedStorage.endDateTime
        Get
            Return _endDateTime
        End Get
        Set(value As DateTime)
            _endDateTime = value
        End Set
    End Property

    Public Property DailyRecordFlag As Boolean Implements Storage.ITimedStorage.DailyRecordFlag
        Get
            Return _dailyRecordFlag
        End Get
        Set(value As Boolean)
            _dailyRecordFlag = value
        End Set
    End Property

    Public Property TimedStorageFlag As Boolean Implements Storage.ITimedStorage.TimedStorageFlag
        Get
            Return _timedStorageFlag
        End Get
        Set(value As Boolean)
            _timedStorageFlag = value
        End Set
    End Property

    Public ReadOnly Property UTCSupportFlag As Boolean Implements Storage.ITimedStorage.UTCSupportFlag
        Get
            Return _UTCSupportFlag
        End Get
    End Property


    Public Property UTCFlag As Boolean Implements Storage.ITimedStorage.UTCFlag
        Get
            Return _UTCFlag
        End Get
        Set(value As Boolean)
            _UTCFlag = value
        End Set
    End Property

    Public Property RecordOnPowerUp As Boolean Implements Storage.IStorage.RecordOnPowerUp
        Get
            Return _recordOnPowerUpFlag
        End Get
        Set(value As Boolean)
            _recordOnPowerUpFlag = value
        End Set
    End Property

    Public ReadOnly Property LocaltimeSupported As Boolean Implements Storage.IStorage.LocaltimeSupported
        Get
            ' An empty revision gives False without a numeric comparison. Otherwise the text is
            ' compared as a number, so "1.40" ≥ 1.39 gives True and "1.38" gives False. The result
            ' is also stored for UTCSupportFlag.
            If FirmwareRev <> "" AndAlso FirmwareRev >= FIRMWARE_REV_UTC_SUPPORTED Then
                _UTCSupportFlag = True
            Else
                _UTCSupportFlag = False
            End If
            Return _UTCSupportFlag
        End Get
    End Property


#End Region

#Region "Model Specific Methods"

    ''' <summary>
    ''' Reads the serial over UDP only, since the connection is cast to UDPConnection without a type
    ''' check. It connects, sends "info 6", waits, reads once and always disconnects afterwards,
    ''' even when the link was already open.
    ''' </summary>
    Private Function GetSerialNumber() As String

        Dim command As String = ""
        Dim temp As String = ""

        Try

            command = "info 6"
            Dim reportRate As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(command)

            Try

                DirectCast(_Connection, UDPConnection).Connect()

                'send command
                DirectCast(_Connection, UDPConnection).Write(reportRate, 0, Len(command))
                ' Only one Read follows, so the reply must have fully arrived within this second
                ' or it is lost.
                Thread.Sleep(1000)
                ' The reply is expected as the echo "info 6", one separator character and eight
                ' serial characters. For example, "info 6 ABCDEFGH" yields "ABCDEFGH".
                Dim recBuffer(15) As Byte
                Dim byteCount As Integer = DirectCast(_Connection, UDPConnection).Read(recBuffer, 0, 16)
                command = System.Text.Encoding.ASCII.GetString(recBuffer, 0, byteCount)

                If Len(command) >= 12 Then
                    Try
                        Dim index As Integer = command.IndexOf("info 6")
                        ' The +7 skips the six echo characters and the separator. A reply too
                        ' short for eight characters after that point throws, and the inner Catch
                        ' turns it into "".
                        command = command.Substring(index + 7, 8)

                    Catch ex As Exception
                        command = ""
                    End Try
                Else
                    command = ""
                End If
                temp = command
            Catch ex As Exception
                ' Errors are logged with the failing method name, the message and the stack trace
                ' through SaveToLogFile, then swallowed; the function goes on to return temp.
                logText = "Error in " & _
                    ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)

            End Try

            DirectCast(_Connection, UDPConnection).Disconnect()
            Return temp
        Catch ex As Exception
            ' Any failure outside the inner block, such as a failed cast or disconnect, marks the
            ' device status as 2 and returns whatever serial text had been gathered.
            _status = 2
            Return temp
        End Try


    End Function


    ''' <summary>
    ''' Central command path used by the revision, key and Ethernet queries. It dispatches to the
    ''' SendCommandEcho overload that matches the connection type. It returns "" when the connection
    ''' is neither type or when the call throws. Callers in this class open the connection before
    ''' calling it.
    ''' </summary>
    Public Function SendCommandWithEcho(ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String Implements IDevice.SendCommandWithEcho
        'Send command
        'looks for a response equal to the number of characters sent plus one plus requiredResponseLength
        Dim returnString As String = ""

        Try


            If TypeOf (_Connection) Is UDPConnection Then
                returnString = SendCommandEcho(DirectCast(_Connection, UDPConnection), command, returnLength, timeout)

            ElseIf TypeOf _Connection Is LibUSBConnection Then
                returnString = SendCommandEcho(DirectCast(_Connection, LibUSBConnection), command, returnLength, timeout)
            End If


        Catch ex As Exception
            logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)

        End Try
        Return returnString

    End Function

    ''' <summary>
    ''' Sends the command over USB and reads once, asking for at most the command length plus
    ''' returnLength bytes. Nothing is sent when the link is closed, and the result is then "".
    ''' </summary>
    Private Function SendCommandWithEcho1(ByVal myConnection As LibUSBConnection, ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String
        'Send command
        'looks for a response equal to the number of characters sent plus one plus requiredResponseLength
        Dim returnString As String = ""
        Dim tempBuffer(512) As Byte
        Dim size As Integer
        Dim asciReadData As String = ""
        Dim command_String As String = command
        Dim requiredResponseLength As Integer = command.Length + returnLength
        Dim reportRate As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(command_String)


        'send command
        Try
            If DirectCast(_Connection, LibUSBConnection).IsConnected Then
                DirectCast(_Connection, LibUSBConnection).Write(reportRate, 0, Len(command_String))
                size = DirectCast(_Connection, LibUSBConnection).Read(tempBuffer, 0, requiredResponseLength)

                'see if we got it
                asciReadData = System.Text.ASCIIEncoding.ASCII.GetString(tempBuffer, 0, size)

                If Len(asciReadData) >= requiredResponseLength Then
                    ' Points just past the echoed command and one separator character. For a reply
                    ' that starts with "info 3", index is 7 and the result is everything from the
                    ' eighth character on.
                    Dim index As Integer = asciReadData.IndexOf(command_String) + command_String.Length + 1
                    ' When the echo is missing, IndexOf gives -1, so index equals the command
                    ' length. The check on the next line then returns "" instead of cutting from
                    ' that position.
                    If index > 0 Then
                        requiredResponseLength = asciReadData.Length - index
                    End If
                    ' The start index and the length computed above always end at the end of the
                    ' read text, so any trailing bytes the device sent are part of the result.
                    If asciReadData.IndexOf(command_String) >= 0 Then returnString = asciReadData.Substring(index, requiredResponseLength) Else returnString = ""
                Else
                    returnString = ""
                End If
            End If
        Catch ex As Exception
            logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim temp As String = ex.Message


        End Try
        Return returnString

    End Function


    ''' <summary>
    ''' USB path for the hardware revision. It connects if needed, asks for two characters after the
    ''' "info 3" echo with a 100 ms timeout, strips whitespace, NUL and carriage-return characters,
    ''' logs the result and disconnects only if it opened the link.
    ''' </summary>
    Private Function GetHardwareRev(ByVal myConnection As LibUSBConnection) As String

        Dim tempBuffer(512) As Byte
        Dim returnString As String = "info 3"
        Dim size As Integer

        Dim reportRate As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(returnString)
        Dim alreadyConnectedFlag As Boolean = False

        Try

            'Connect to USB device
            If Not DirectCast(_Connection, LibUSBConnection).IsConnected Then
                DirectCast(_Connection, LibUSBConnection).Connect()
            Else
                alreadyConnectedFlag = True
            End If
            'send command
            returnString = SendCommandWithEcho(returnString, 2, 100)
            ' Trim removes surrounding whitespace, then the Replace calls drop NUL and CR
            ' characters anywhere in the reply, so a padded reply such as "4E" followed by a NUL
            ' and a CR becomes "4E".
            returnString = returnString.Trim()
            returnString = returnString.Replace(vbNullChar, "")
            returnString = returnString.Replace(vbCr, "")
            logText = "hardware revision: " & returnString
            SaveToLogFile(logFileName, logText)

            'Disconnect from USB Device
            If Not alreadyConnectedFlag Then DirectCast(_Connection, LibUSBConnection).Disconnect()

        Catch ex As Exception
            logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)

            ' Any failure yields "", which HardwareRev leaves uncached so that the next read
            ' retries.
            returnString = ""
        End Try
        Return returnString

    End Function


    ''' <summary>
    ''' Direct-read variant of the USB revision query. It writes "info 3", reads up to 12 bytes in
    ''' one call and cuts two characters after the echo and its separator.
    ''' </summary>
    Private Function GetHardwareRev3(ByVal myConnection As LibUSBConnection) As String

        Dim tempBuffer(512) As Byte
        Dim asciReadData As String
        Dim size As Integer

        Dim command As String = "info 3"
        Dim reportRate As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(command)
        Dim alreadyConnectedFlag As Boolean = False

        Try

            'Connect to USB device
            If Not DirectCast(_Connection, LibUSBConnection).IsConnected Then
                DirectCast(_Connection, LibUSBConnection).Connect()
            Else
                alreadyConnectedFlag = True
            End If
            'send command
            DirectCast(_Connection, LibUSBConnection).Write(reportRate, 0, Len(command))
            size = DirectCast(_Connection, LibUSBConnection).Read(tempBuffer, 0, 12)

            'see if we got it
            asciReadData = System.Text.ASCIIEncoding.ASCII.GetString(tempBuffer, 0, size)

            ' Nine characters is the shortest reply holding the echo, a separator and two revision
            ' characters. For example, "info 3 4E" is nine characters and yields "4E".
            If Len(asciReadData) >= 9 Then
                Try
                    Dim index As Integer = asciReadData.IndexOf("info 3")
                    asciReadData = asciReadData.Substring(index + 7, 2)

                Catch ex As Exception
                    logText = "Error in " & _
                        ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)

                    asciReadData = ""
                End Try
            Else
                asciReadData = ""
            End If

            'Disconnect from USB Device
            If Not alreadyConnectedFlag Then DirectCast(_Connection, LibUSBConnection).Disconnect()

        Catch ex As Exception
            logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)

            asciReadData = ""
        End Try
        Return asciReadData

    End Function


    ''' <summary>
    ''' UDP path for the hardware revision. On a fresh connection it first reports its own local
    ''' port to the device, then sends "info 3" and polls for up to 200 ms for a reply of at least
    ''' nine bytes.
    ''' </summary>
    Private Function GetHardwareRev(ByVal myConnection As UDPConnection) As String

        Dim tempBuffer(512) As Byte
        Dim asciReadData As String
        Dim size As Integer

        Dim command As String = "info 3"
        Dim reportRate As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(command)
        Dim alreadyConnectedFlag As Boolean = False

        Dim UDP_Port As Integer
        Dim UDPSourceif As Net.IPEndPoint = New IPEndPoint(IPAddress.Any, 0)
        Dim data(512) As Byte
        Dim stopWatch As New Stopwatch
        Dim delay As Integer

        Try

            If Not myConnection.IsConnected Then
                alreadyConnectedFlag = False
                ' The remote port is set before Connect, so it applies only when this method opens
                ' the link itself.
                myConnection.Port = 51235
                myConnection.Connect()

                'determine assigned port
                UDPSourceif = DirectCast(myConnection._UDPSocket.Client.LocalEndPoint, System.Net.IPEndPoint)
                ' The socket's local port, assigned at Connect, is read back and sent as the text
                ' "port " followed by that number.
                command = "port " & UDPSourceif.Port.ToString
                reportRate = System.Text.Encoding.ASCII.GetBytes(command)
                myConnection.Write(reportRate, 0, Len(command))

            Else
                alreadyConnectedFlag = True
            End If

            'wait for response
            delay = 200
            stopWatch.Restart()

            ' Sends whatever reportRate now holds: the port command on a fresh connection, or
            ' "info 3" when the link was already open.
            DirectCast(_Connection, UDPConnection).Write(reportRate, 0, Len(command))
            While stopWatch.ElapsedMilliseconds < delay
                size = DirectCast(_Connection, UDPConnection).Available
                ' Replies shorter than nine bytes are left unread, and the loop keeps polling
                ' until the 200 ms run out.
                If size >= 9 Then
                    size = DirectCast(_Connection, UDPConnection).Read(data, 0, size)
                    asciReadData = System.Text.ASCIIEncoding.ASCII.GetString(data)
                    ' Setting delay to 0 ends the loop right after the first read of at least nine
                    ' bytes.
                    delay = 0

                End If
            End While


            command = "info 3"
            ' Presetting the text to the bare command means that if no reply arrives within 200
            ' ms, its six characters fail the nine-character test below and "" is returned.
            asciReadData = command
            reportRate = System.Text.ASCIIEncoding.ASCII.GetBytes(command)
            myConnection.Write(reportRate, 0, Len(command))

            'wait for response
            delay = 200
            stopWatch.Restart()

            While stopWatch.ElapsedMilliseconds < delay
                size = DirectCast(_Connection, UDPConnection).Available
                If size >= 9 Then
                    size = DirectCast(_Connection, UDPConnection).Read(data, 0, size)
                    ' Decodes the whole 513-byte buffer rather than just the bytes read, so the
                    ' text is long enough for the length test, and the revision is found by
                    ' locating the echo.
                    asciReadData = System.Text.ASCIIEncoding.ASCII.GetString(data)
                    delay = 0

                End If
            End While


            If Len(asciReadData) >= 9 Then
                Try
                    Dim index As Integer = asciReadData.IndexOf("info 3")
                    ' Takes the two characters after "info 3" and its separator. If the echo is
                    ' absent, IndexOf gives -1 and the cut starts at position 6.
                    asciReadData = asciReadData.Substring(index + 7, 2)

                Catch ex As Exception
                    logText = "Error in " & _
                        ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)

                    asciReadData = ""
                End Try
            Else
                asciReadData = ""
            End If

        Catch ex As Exception
            logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            asciReadData = ""
        End Try

        Return asciReadData

    End Function

    ''' <summary>
    ''' UDP variant that polls _UDPListener.Available in its first wait, then reads through the
    ''' connection. On an outer failure it returns the exception message rather than "".
    ''' </summary>
    Private Function GetHardwareRev2(ByVal myConnection As UDPConnection) As String

        Dim tempBuffer(512) As Byte
        Dim asciReadData As String
        Dim size As Integer

        Dim command As String = "info 3"
        Dim reportRate As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(command)
        Dim alreadyConnectedFlag As Boolean = False

        Dim UDP_Port As Integer
        Dim UDPSourceif As Net.IPEndPoint = New IPEndPoint(IPAddress.Any, 0)
        Dim data(512) As Byte
        Dim stopWatch As New Stopwatch
        Dim delay As Integer


        Try

            If Not myConnection.IsConnected Then
                alreadyConnectedFlag = False
                myConnection.Port = 51235
                myConnection.Connect()

                'determine assigned port
                UDPSourceif = DirectCast(myConnection._UDPSocket.Client.LocalEndPoint, System.Net.IPEndPoint)
                command = "port " & UDPSourceif.Port.ToString
                reportRate = System.Text.Encoding.ASCII.GetBytes(command)
                myConnection.Write(reportRate, 0, Len(command))

            Else
                alreadyConnectedFlag = True
            End If

            'wait for response
            delay = 200
            stopWatch.Restart()

            DirectCast(_Connection, UDPConnection).Write(reportRate, 0, Len(command))
            While stopWatch.ElapsedMilliseconds < delay
                size = _UDPListener.Available
                If size >= 9 Then
                    size = DirectCast(_Connection, UDPConnection).Read(data, 0, size)
                    asciReadData = System.Text.ASCIIEncoding.ASCII.GetString(data)
                    delay = 0

                End If
            End While


            command = "info 3"
            asciReadData = command
            reportRate = System.Text.ASCIIEncoding.ASCII.GetBytes(command)
            myConnection.Write(reportRate, 0, Len(command))

            'wait for response
            stopWatch.Restart()

            While stopWatch.ElapsedMilliseconds < delay
                size = DirectCast(_Connection, UDPConnection).Available
                If size >= 9 Then
                    size = DirectCast(_Connection, UDPConnection).Read(data, 0, size)
                    asciReadData = System.Text.ASCIIEncoding.ASCII.GetString(data)
                    delay = 0

                End If
            End While


            If Len(asciReadData) >= 9 Then
                Try
                    Dim index As Integer = asciReadData.IndexOf("info 3")
                    asciReadData = asciReadData.Substring(index + 7, 2)

                Catch ex As Exception
                    logText = "Error in " & _
                        ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)

                    asciReadData = ""
                End Try
            Else
                asciReadData = ""
            End If

        Catch ex As Exception
            logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            asciReadData = ex.Message
        End Try

        Return asciReadData

    End Function

    ''' <summary>
    ''' UDP firmware query. It connects if needed, asks for two characters after the "info 2" echo
    ''' with a 200 ms timeout, cleans the text and disconnects only if it opened the link.
    ''' </summary>
    Private Function GetFirmwareRev(ByVal myConnection As UDPConnection) As String

        Dim tempBuffer(512) As Byte
        Dim returnString As String = "info 2"
        Dim size As Integer

        Dim reportRate As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(returnString)
        Dim alreadyConnectedFlag As Boolean = False

        Try

            If Not DirectCast(_Connection, UDPConnection).IsConnected Then
                DirectCast(_Connection, UDPConnection).Connect()
            Else
                alreadyConnectedFlag = True
            End If
            'send command
            returnString = SendCommandWithEcho(returnString, 2, 200)
            returnString = returnString.Trim()
            returnString = returnString.Replace(vbNullChar, "")
            returnString = returnString.Replace(vbCr, "")
            ' The reply is hexadecimal hundredths formatted with two decimals. For example, "8C"
            ' is 140, so the result is "1.40", which LocaltimeSupported then compares numerically.
            returnString = (Val("&H" & returnString) / 100).ToString("F2")

            If Not alreadyConnectedFlag Then DirectCast(_Connection, UDPConnection).Disconnect()

        Catch ex As Exception
            logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            returnString = ""
        End Try
        Return returnString

    End Function


    ''' <summary>
    ''' USB firmware query with the same command, cleaning and hundredths conversion as the UDP
    ''' overload.
    ''' </summary>
    Private Function GetFirmwareRev(ByVal myConnection As LibUSBConnection) As String

        Dim tempBuffer(512) As Byte
        Dim returnString As String = "info 2"
        Dim size As Integer

        Dim reportRate As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(returnString)
        Dim alreadyConnectedFlag As Boolean = False

        Try

            'Connect to USB device
            If Not DirectCast(_Connection, LibUSBConnection).IsConnected Then
                DirectCast(_Connection, LibUSBConnection).Connect()
            Else
                alreadyConnectedFlag = True
            End If
            'send command
            returnString = SendCommandWithEcho(returnString, 2, 200)
            returnString = returnString.Trim()
            returnString = returnString.Replace(vbNullChar, "")
            returnString = returnString.Replace(vbCr, "")
            ' Empty and "timeout" replies skip the conversion and are returned as they are, so
            ' FirmwareRev can recognise them and avoid caching a bogus number.
            If returnString <> "" AndAlso returnString <> "timeout" Then returnString = (Val("&H" & returnString) / 100).ToString("F2")

            'Disconnect from USB Device
            If Not alreadyConnectedFlag Then DirectCast(_Connection, LibUSBConnection).Disconnect()

        Catch ex As Exception
            logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            returnString = ""
        End Try
        Return returnString

    End Function


    ''' <summary>
    ''' Asks for sixteen characters after the "info 4" echo. It opens and closes the link itself
    ''' only for USB; over UDP it relies on the connection's current state.
    ''' </summary>
    Private Function GetKey() As String
        'read from hardware the unique 16 character string used to store factory configuration settings

        Dim tempBuffer(512) As Byte
        Dim returnString As String = "info 4"
        Dim size As Integer

        Dim reportRate As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(returnString)
        Dim alreadyConnectedFlag As Boolean = False

        Try

            If TypeOf _Connection Is LibUSBConnection Then
                If Not DirectCast(_Connection, LibUSBConnection).IsConnected Then
                    DirectCast(_Connection, LibUSBConnection).Connect()
                Else
                    alreadyConnectedFlag = True
                End If
            End If

            ' Unlike the revision queries, the key reply is returned without trimming or removing
            ' NUL and CR characters.
            returnString = SendCommandWithEcho(returnString, 16, 200)

            If TypeOf _Connection Is LibUSBConnection Then
                If alreadyConnectedFlag Then

                Else
                    DirectCast(_Connection, LibUSBConnection).Disconnect()

                End If
            End If

        Catch ex As Exception
            logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            returnString = ""
        End Try

        ' Returns "" after any failure, which Key treats as not yet read.
        Return returnString

    End Function

    ''' <summary>
    ''' Direct-read USB variant of the key query. It expects the echo, a separator and sixteen key
    ''' characters, cut out at the echo position plus 7.
    ''' </summary>
    Private Function GetKey1() As String
        'read from hardware the unique 16 character string used to store factory configuration settings

        Dim tempBuffer(512) As Byte
        Dim returnString As String = "info 4"
        Dim size As Integer

        Dim reportRate As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(returnString)
        Dim alreadyConnectedFlag As Boolean = False

        Try

            If Not DirectCast(_Connection, LibUSBConnection).IsConnected Then
                alreadyConnectedFlag = False
                DirectCast(_Connection, LibUSBConnection).Connect()
            Else
                alreadyConnectedFlag = True
            End If
            DirectCast(_Connection, LibUSBConnection).Write(reportRate, 0, Len(returnString))
            size = DirectCast(_Connection, LibUSBConnection).Read(tempBuffer, 0, 5)

            'see if we got it
            returnString = System.Text.ASCIIEncoding.ASCII.GetString(tempBuffer, 0, size)

            If Len(returnString) >= 24 Then
                Try
                    Dim index As Integer = returnString.IndexOf("info 4")
                    returnString = returnString.Substring(index + 7, 16)

                Catch ex As Exception
                    logText = "Error in " & _
                        ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    returnString = ""
                End Try
            Else
                returnString = ""
            End If

            'Disconnect from USB Device
            If Not alreadyConnectedFlag Then DirectCast(_Connection, LibUSBConnection).Disconnect()

        Catch ex As Exception
            logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            returnString = ""
        End Try

        Return returnString

    End Function
#End Region

#Region "Interface Implementations"

    ''' <summary>
    ''' The counters are multiplied in Double, so 3000 × 512 × 40000 does not overflow Integer. That
    ''' largest product over 60 MHz gives 1024 s, and 375 × 1 × 1 gives 6.25 µs, the two bounds in
    ''' GetSampleIntervalRange.
    ''' </summary>
    Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval

        Dim temp As Double = 0
        Dim interval As Double = 0

        Try

            interval = _burstrateDivider
            interval = interval * _decimationFactor
            interval = interval * _averagingCounter
            interval = interval / BASE_CLOCK_FREQUENCY
            temp = interval

        Catch ex As Exception
            logText = "Error in " & _
                    ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim temp1 As String = ex.Message

        End Try
        Return temp

    End Function


    ''' <summary>
    ''' Search used by SetSampleInterval. It finds the burst count, decimation factor and averaging
    ''' counter whose product of ticks is nearest the requested interval times 60 MHz, returns them
    ''' through the ByRef arguments, and returns the resulting interval in seconds, -5 when the
    ''' request is too long or -1 on error.
    ''' </summary>
    Private Function FindClosestInterval(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        'desiredInterval is decimal number representing desired sample interval
        'dec = X
        'srcounter = Y
        Dim myInterval As Double = 0
        Dim i, j, k As Long
        Dim sample_rate As Double
        Dim sri, dec1, deca1 As Long
        Dim closestInterval, intervalDifference, smallestIntervalDifference As Double
        Dim analogChannels As Integer = 0
        Dim throughput, rateThroughput As Double
        Dim minThroughput As Double
        Dim desiredThroughput As Double = 0
        Dim desiredInterval_new As Double = desiredInterval
        Dim burstRate As Double = 0
        Dim requestedThroughput As Double = 0
        Dim sampleRate_new As Double = 1 / desiredInterval
        Dim myConstants As New Header.Constants
        Dim minDeca, maxDeca As Integer
        Dim advanceFrameRateFlag As Boolean = False
        Dim MaxBurstCounter As Integer = MIN_BURST_COUNTER
        Dim maxThroughputWithRate As Integer = MAX_THROUGHPUT
        Dim maxThroughputWithExternalScanClock As Integer = MAX_THROUGHPUT
        Dim enabledChannelCount As Double = 0

        Try  'get desired throughput

            ' Counts enabled analog channels for the per-channel throughput check and all enabled
            ' channels for the frequency-channel check. Any enabled IFrequency channel narrows the
            ' burst range to 3000 and lowers the throughput cap to 40000.
            For Each myChannel As IChannel In _Channels
                If myChannel.Enabled Then
                    If TypeOf myChannel Is IAnalogVoltage Then
                        analogChannels = analogChannels + 1
                    End If
                    If TypeOf myChannel Is IFrequency Then
                        advanceFrameRateFlag = True
                        MaxBurstCounter = MIN_BURST_COUNTER_WITH_RATE
                        maxThroughputWithRate = MAX_THROUGHPUT_WITH_RATE
                    End If
                    enabledChannelCount = enabledChannelCount + 1
                End If
            Next

            ' When the global myHeader.FileStorageMode is 0, requests below 1 ms are raised to 1
            ' ms before the search, so 0.0002 s is treated as 0.001 s.
            If myHeader.FileStorageMode = 0 Then
                If desiredInterval < 0.001 Then
                    desiredInterval = 0.001
                End If
            End If

            If advanceFrameRateFlag Then
                ' With a frequency channel on, the interval is stretched to keep enabled channels
                ' per second within 40000. For example, 10 channels at 0.0001 s would need 100000
                ' per second, so the interval becomes 10 / 40000 = 0.00025 s.
                If maxThroughputWithRate < 1 / desiredInterval * enabledChannelCount Then
                    desiredInterval = enabledChannelCount / maxThroughputWithRate
                End If
            End If

            requestedThroughput = 1.0#
            ' requestedThroughput is fixed at 1, so the target is simply interval × 60 MHz ticks.
            ' For example, 0.001 s gives 60000.
            desiredThroughput = (requestedThroughput * desiredInterval) * BASE_CLOCK_FREQUENCY
            ' 61440000000 equals 3000 × 512 × 40000, the largest reachable product; it seeds the
            ' best-difference value and bounds the request. Beyond it, which is 1024 s, the
            ' function returns -5 and leaves the ByRef arguments untouched.
            closestInterval = 61440000000.0

            If desiredThroughput > closestInterval Then
                Return -5.0#
            End If


            ' For each burst count, the averaging counter k starts at the least value that keeps
            ' decimation within 512. It can never fall below 1, and up to eleven consecutive
            ' values are tried.
            For i = MaxBurstCounter To MAX_BURST_COUNTER
                minDeca = Math.Floor(desiredThroughput / (_maxDecimationFactor * i))
                If minDeca < 1 Then minDeca = 1
                ' maxDeca is the largest averaging counter that still allows a decimation factor
                ' of at least 1 for this burst count.
                maxDeca = Math.Ceiling(desiredThroughput / i)
                If minDeca > MAX_DECA_VALUE Then Continue For
                For k = minDeca To minDeca + 10
                    If k > MAX_DECA_VALUE Or k > maxDeca Then Continue For

                    ' Assigning the Double quotient to a Long rounds it to the nearest whole
                    ' number, so j is the decimation factor closest to the target for this i and
                    ' k.
                    j = (desiredThroughput / (i * k))

                    If j > _maxDecimationFactor Then Continue For
                    If j < 1 Then Continue For

                    throughput = BASE_CLOCK_FREQUENCY / (k * j * i) * analogChannels

                    ' This is the candidate interval in seconds. In storage mode 0, candidates
                    ' shorter than 1 ms are skipped.
                    minThroughput = (i * j * k) / BASE_CLOCK_FREQUENCY
                    If myHeader.FileStorageMode = 0 Then
                        If minThroughput < 0.001 Then Continue For
                    End If

                    ' Per-channel check: 60 MHz / i × analog channels must not exceed 160000. For
                    ' example, with 4 analog channels i must be at least 1500, and with 8 it must
                    ' be 3000.
                    throughput = BASE_CLOCK_FREQUENCY / i * analogChannels

                    rateThroughput = (i * j * k) / BASE_CLOCK_FREQUENCY

                    If throughput > maxThroughputWithExternalScanClock Then
                        Continue For
                    End If


                    sample_rate = (i * j * k)

                    'if we are using frequency channel, throughput is determined by the frequency input..
                    If advanceFrameRateFlag Then rateThroughput = (enabledChannelCount * BASE_CLOCK_FREQUENCY) / sample_rate
                    'if we are using frequency channel, throughput is determined by the frequency input..
                    If advanceFrameRateFlag Then
                        ' With a frequency channel on, all enabled channels × 60 MHz / product
                        ' must stay within 40000 per second.
                        If rateThroughput > maxThroughputWithRate Then Continue For
                    End If

                    intervalDifference = Math.Abs(sample_rate - desiredThroughput)

                    ' Only a strictly smaller difference replaces the best, so among equally close
                    ' candidates the first one found wins. For a 0.001 s target with one analog
                    ' channel, i = 375, k = 1 and j = 160 hit 60000 exactly.
                    If intervalDifference < closestInterval Then
                        sri = i
                        dec1 = j
                        deca1 = k
                        closestInterval = intervalDifference
                        sample_rate = throughput

                        ' An exact match leaves only the averaging loop; the remaining burst
                        ' counts are still scanned, but none can replace a zero difference.
                        If intervalDifference = 0 Then Exit For
                    End If
                Next
            Next

            ' If no candidate passed the checks, all three outputs are 0 and the returned interval
            ' is 0.
            srCounter = sri
            dec = dec1
            deca = deca1
            myInterval = (sri * dec1 * CDbl(deca1)) / BASE_CLOCK_FREQUENCY
            Return myInterval
        Catch ex As Exception
            ' Any exception returns -1 and leaves the ByRef outputs as the caller passed them.
            Return -1
        End Try


    End Function

    ''' <summary>
    ''' Searches by decimation factor from 512 down to 1. For each one it picks the least averaging
    ''' counter that keeps the burst count within 3000, then derives the burst count, skipping short
    ''' intervals in storage mode 0 and candidates over 160000 per second.
    ''' </summary>
    Private Function FindClosestInterval4(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        'desiredInterval is decimal number representing desired sample interval
        'dec = X
        'srcounter = Y
        Dim myInterval As Double = 0
        Dim i, j, k As Long
        Dim sample_rate As Double
        Dim sri, dec1, deca1 As Long
        Dim closestInterval, intervalDifference, smallestIntervalDifference As Double
        Dim analogChannels As Integer = 0
        Dim throughput, rateThroughput As Double
        Dim minThroughput As Double
        Dim desiredThroughput As Double = 0
        Dim desiredInterval_new As Double = desiredInterval
        Dim burstRate As Double = 0
        Dim requestedThroughput As Double = 0
        Dim sampleRate_new As Double = 1 / desiredInterval
        Dim advanceFrameRateFlag As Boolean = False
        Dim clockFrequency As Integer = CInt(BASE_CLOCK_FREQUENCY)
        Dim maxBurstCounter As Integer = MAX_BURST_COUNTER
        Dim minBurstCounter As Integer = MIN_BURST_COUNTER
        Dim maxDec As Integer = MAX_DEC_VALUE
        Dim maxDeca As Integer = MAX_DECA_VALUE
        Dim maxThroughputWithRate As Double = MAX_THROUGHPUT

        Try
            If myHeader.FileStorageMode = 0 Then
                If desiredInterval < 0.001 Then
                    ' Only warns with a message box when the interval is under 1 ms in storage
                    ' mode 0; the search still runs.
                    MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
                End If
            End If

            For Each myChannel As IChannel In _Channels
                If myChannel.Enabled Then
                    If TypeOf myChannel Is IAnalogVoltage Then
                        analogChannels = analogChannels + 1
                    End If
                End If
            Next

            desiredThroughput = desiredInterval * clockFrequency
            closestInterval = CDbl(maxBurstCounter) * CDbl(maxDec) * maxDeca

            If desiredThroughput > closestInterval Then
                Return -5
            End If


            For j = maxDec To 1 Step -1
                ' k is the ceiling of target / (3000 × j), the smallest averaging counter that can
                ' keep the burst count within 3000 for this decimation factor.
                k = Math.Ceiling(desiredThroughput / (maxBurstCounter * j))
                i = desiredThroughput / (j * k)

                throughput = clockFrequency / (k * j * i) * analogChannels
                requestedThroughput = (k * j * i) / clockFrequency
                If myHeader.FileStorageMode = 0 Then
                    If requestedThroughput < 0.001 Then
                        Continue For
                    End If
                End If

                sampleRate_new = clockFrequency / i * analogChannels
                throughput = (i * j * k) / clockFrequency
                If sampleRate_new > MAX_THROUGHPUT Then Continue For
                ' As j falls the derived burst count rises, so the first i above 3000 ends the
                ' search. Values below 375 are skipped instead. For a 60000 target, j = 161 gives
                ' 373 and is skipped, while j = 160 gives an exact 375.
                If i > maxBurstCounter Then Exit For
                If i < minBurstCounter Then Continue For
                sample_rate = (i * j * k)

                intervalDifference = Math.Abs(sample_rate - desiredThroughput)

                If intervalDifference < closestInterval Then
                    sri = i
                    dec1 = j
                    deca1 = k
                    closestInterval = intervalDifference
                    sample_rate = throughput

                    If intervalDifference = 0 Then Exit For
                End If


            Next

            srCounter = sri
            dec = dec1
            deca = deca1
            myInterval = (sri * dec1 * CDbl(deca1)) / clockFrequency
            Return myInterval
        Catch ex As Exception
            Return -1
        End Try


    End Function

    ''' <summary>
    ''' Same decimation-first search as FindClosestInterval4, without the channel-count, throughput
    ''' and storage-mode checks.
    ''' </summary>
    Private Function FindClosestInterval2(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        'desiredInterval is decimal number representing desired sample interval
        'dec = X
        'srcounter = Y
        Dim myInterval As Double = 0
        Dim i, j, k As Long
        Dim sample_rate As Double
        Dim sri, dec1, deca1 As Long
        Dim closestInterval, intervalDifference, smallestIntervalDifference As Double
        Dim analogChannels As Integer = 0
        Dim throughput, rateThroughput As Double
        Dim minThroughput As Double
        Dim desiredThroughput As Double = 0
        Dim desiredInterval_new As Double = desiredInterval
        Dim burstRate As Double = 0
        Dim requestedThroughput As Double = 0
        Dim sampleRate_new As Double = 1 / desiredInterval
        Dim advanceFrameRateFlag As Boolean = False
        Dim clockFrequency As Integer = CInt(BASE_CLOCK_FREQUENCY)
        Dim maxBurstCounter As Integer = MAX_BURST_COUNTER
        Dim minBurstCounter As Integer = MIN_BURST_COUNTER
        Dim maxDec As Integer = MAX_DEC_VALUE
        Dim maxDeca As Integer = MAX_DECA_VALUE

        Try
            desiredThroughput = desiredInterval * clockFrequency
            closestInterval = CDbl(maxBurstCounter) * CDbl(maxDec) * maxDeca


            If desiredThroughput > closestInterval Then
                Return -5
            End If


            For j = maxDec To 1 Step -1
                k = Math.Ceiling(desiredThroughput / (maxBurstCounter * j))
                i = desiredThroughput / (j * k)

                If i > maxBurstCounter Then Exit For
                If i < minBurstCounter Then Continue For
                sample_rate = (i * j * k)
                intervalDifference = Math.Abs(sample_rate - desiredThroughput)

                If intervalDifference < closestInterval Then
                    sri = i
                    dec1 = j
                    deca1 = k
                    closestInterval = intervalDifference
                    sample_rate = throughput

                    If intervalDifference = 0 Then Exit For
                End If


            Next

            srCounter = sri
            dec = dec1
            deca = deca1
            myInterval = (sri * dec1 * CDbl(deca1)) / clockFrequency
            Return myInterval
        Catch ex As Exception
            Return -1
        End Try


    End Function

    ''' <summary>
    ''' Fixes the averaging counter first, then scans burst counts 375 to 3000. For each, it tries
    ''' the decimation factor found by integer division and the next one up, keeping whichever
    ''' product is nearest.
    ''' </summary>
    Private Function FindClosestInterval1(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        'desiredInterval is decimal number representing desired sample interval
        'dec = X
        'srcounter = Y
        Dim myInterval As Double = 0
        Dim i, j, k As Long
        Dim sample_rate As Double
        Dim sri, dec1, deca1 As Long
        Dim closestInterval, intervalDifference, smallestIntervalDifference As Double
        Dim analogChannels As Integer = 0
        Try
            Dim myTemp As Long
            Dim desiredThroughput As Double = 0
            desiredThroughput = desiredInterval * BASE_CLOCK_FREQUENCY

            ' The averaging counter is the ceiling of target / (512 × 3000): integer division,
            ' plus one when the division is not exact. A 60000 target gives 0 plus 1, so 1.
            myTemp = desiredThroughput \ (MAX_DEC_VALUE * MAX_BURST_COUNTER)
            If myTemp = desiredThroughput / (MAX_DEC_VALUE * MAX_BURST_COUNTER) Then

            Else
                myTemp = myTemp + 1
            End If


            ' An averaging counter over 40000 means the interval cannot be reached, and -2 is
            ' stored as the result.
            If myTemp > MAX_DECA_VALUE Then
                myInterval = -2
            Else

                deca1 = myTemp
                desiredThroughput = desiredThroughput / myTemp

                ' Makes the first candidate become the best regardless of its difference, since
                ' closestInterval starts at 0.
                Dim borderPass As Boolean = True

                For i = MIN_BURST_COUNTER To MAX_BURST_COUNTER

                    j = desiredThroughput \ i

                    If j > MAX_DEC_VALUE Then

                    Else
                        sample_rate = (i * j)
                        intervalDifference = Math.Abs(sample_rate - desiredThroughput)

                        If intervalDifference < closestInterval Or borderPass = True Then
                            sri = i
                            dec1 = j
                            closestInterval = intervalDifference
                            borderPass = False
                        Else


                        End If

                        ' Also tries one decimation step higher, because integer division always
                        ' rounds down and the next factor may land closer.
                        j = j + 1

                        If j > MAX_DEC_VALUE Then

                        Else
                            sample_rate = (i * j)
                            intervalDifference = Math.Abs(sample_rate - desiredThroughput)

                            If intervalDifference < closestInterval Or intervalDifference = -1 Then
                                sri = i
                                dec1 = j
                                closestInterval = intervalDifference
                            Else

                            End If
                        End If

                    End If

                Next
            End If


            srCounter = sri
            dec = dec1
            deca = deca1
            myInterval = (sri * dec1 * deca) / BASE_CLOCK_FREQUENCY
            Return myInterval
        Catch ex As Exception
            FindClosestInterval1 = -1
            logText = "Error in " & _
                            ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim temp As String = ex.Message
        End Try


    End Function


    ''' <summary>
    ''' Scans burst counts upward from 375 with decimation and averaging fixed at 1, stopping at the
    ''' first count whose difference does not improve. Its parameters are ByVal.
    ''' </summary>
    Private Function FindClosestInterval3(ByVal desiredInterval As Double, ByVal srCounter As Integer, ByVal dec As Integer, ByVal deca As Integer) As Double
        'desiredInterval is decimal number representing desired sample interval
        'dec = X
        'srcounter = Y
        Dim myInterval As Double = 0
        Dim i, j, k As Long
        Dim sample_rate As Double
        Dim sri, dec1, deca1 As Long
        Dim closestInterval, intervalDifference, smallestIntervalDifference As Double
        Dim analogChannels As Integer = 0
        Dim throughput, rateThroughput As Double
        Dim minThroughput As Double
        Try
            Dim myTemp As Long
            Dim desiredThroughput As Double = 0
            desiredThroughput = desiredInterval * BASE_CLOCK_FREQUENCY


            i = MIN_BURST_COUNTER
            j = MIN_DEC_VALUE
            k = MIN_DECA_VALUE

            sample_rate = (i * j * k)
            closestInterval = Math.Abs(sample_rate - desiredThroughput) + 100

            For i = MIN_BURST_COUNTER To MAX_BURST_COUNTER

                sample_rate = (i * j * k)
                intervalDifference = Math.Abs(sample_rate - desiredThroughput)

                If intervalDifference < closestInterval Then
                    sri = i
                    dec1 = j
                    deca1 = k
                    closestInterval = intervalDifference
                    sample_rate = throughput

                Else
                    srCounter = sri
                    dec = j
                    deca = k
                    Return sample_rate

                End If

            Next
        Catch ex As Exception
            logText = "Error in " & _
                            ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1
        End Try


    End Function

    ''' <summary>
    ''' set the sample rate. if the value is invalid, set to the closest possible value.
    ''' </summary>
    Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval
        ' Rejects a request whose enabled-channel rate exceeds 160000, searches with
        ' FindClosestInterval, checks the achieved rate, and only then writes the three counters.
        ' It returns the interval actually achieved.
        Dim i, j, k As Long
        Dim data As Double
        Dim sample_rate As Double
        Dim myInterval As Double = 0
        Dim throughput As Double = 0
        Dim scanInterval As Double = Interval
        Dim totalAveraging As Integer

        Try

            ' Counts every enabled channel, not only the analog ones, through a copy of the
            ' channel list.
            For Each myChannel As IChannel In Me.Channels
                If myChannel.Enabled Then
                    throughput = throughput + 1
                End If
            Next

            ' For example, 2 enabled channels at 0.001 s give 2000 per second and pass, while 11
            ' channels at 50 µs give 220000 and return -1 with the counters unchanged.
            If (throughput) / (Interval) > MAX_THROUGHPUT Then
                Return -1

            End If

            ' i, j and k start at 0. If the search returns -5 they stay 0, so with channels
            ' enabled the rate below divides by zero in Double, becomes infinite and takes the
            ' rejection path.
            myInterval = FindClosestInterval(Interval, i, j, k)

            If throughput > 0 Then
                ' Achieved rate is 60 MHz × enabled channels / product of ticks. For example, 2
                ' channels with a product of 60000 give 2000 per second.
                sample_rate = BASE_CLOCK_FREQUENCY * throughput / (i * j * k)
            Else
                MsgBox("no channels enabled")
            End If

            'check if the throughput based on the decimation factors validates to the max value..
            If sample_rate <= MAX_THROUGHPUT Then

                _burstrateDivider = i
                _decimationFactor = j
                _averagingCounter = k
                ' On the rejection path this assignment never runs, so the function returns 0
                ' after the message box.
                SetSampleInterval = myInterval
                _sampleInterval = myInterval
                totalAveraging = _decimationFactor * _averagingCounter
            Else
                MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
            End If
        Catch ex As Exception
            logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1

        End Try

    End Function


    ''' <summary>
    ''' Constant bounds: 0.00000625 s is 375 / 60 MHz, the shortest product, and 1024 s is 3000 ×
    ''' 512 × 40000 / 60 MHz, the longest product.
    ''' </summary>
    Private Function GetSampleIntervalRange() As Range(Of Double)
        Dim myRange As New Range(Of Double)

        Try
            Dim temp As Double = 1024
            myRange.Maximum = temp
            temp = 0.00000625
            myRange.Minimum = temp
            Return myRange
        Catch ex As Exception
            logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)

            Dim temp As String = ex.Message
            Return myRange
        End Try

    End Function

#End Region

#Region "Inner Classes"

    ''' <summary>
    ''' Holds per-channel settings for one analog input. Six input ranges from ±10 V down to ±0.2 V
    ''' are paired by position with the gain codes in _possibleGainIndexes. InputRangeIndex and
    ''' gGainIndex both select among them and keep _inputRange in step.
    ''' </summary>
    Private Class DI1210AnalogIn
        Implements IChannel
        Implements IAnalogVoltage
        Implements IIn
        Implements ISensor
        Implements IWelrovanChannel

        Dim _number As Integer
        ''' <summary>
        ''' Raw sample limits of a signed 16-bit value, -32768 to 32767.
        ''' </summary>
        Dim _dataRange As New Range(Of Double)(Short.MinValue, Short.MaxValue)
        Dim _enabled As Boolean = False
        Dim _oversamplingFactor As Double = 0.0
        Dim _oversamplingMethod As KeyValuePair(Of Integer, String)
        Dim _sampleRate As Double = 1
        Dim _supportedTypes As New List(Of Type)
        Dim _available As Boolean = True
        Dim _inputRange As New Range(Of Double)(-10.0, 10.0)  'used only with certain device channel types (e.g. frequency, digital..anything added as a sensor to a channel)
        Dim _possibleInputRanges As New List(Of Range(Of Double))
        Dim _sensorInputRange As New Range(Of Double)(-10.0, 10.0)
        Dim _sensorOutputRange As New Range(Of Double)(-10.0, 10.0)
        Dim _sensorOutputUnits As String = "Volts"
        Dim _sensorInputUnits As String = "Volts"
        Dim _annotation As String = " "
        ''' <summary>
        ''' ElementAt(1) in the constructors and Initialize picks the second pair in enumeration
        ''' order, which for this freshly built dictionary is {0, "Average/CIC"}.
        ''' </summary>
        Dim _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
        Dim _units As String = "Volts"

        Dim _m As Double = 1.0  'sensor gain
        Dim _b As Double = 0.0  'sensor offset
        Dim _changedFlag As Boolean = False

        Dim _windowSlope As Single = 1.0
        Dim _windowOffset As Single = 0.0
        ''' <summary>
        ''' Matches what the constructor computes for the default ±10 V range: 20 / 16384 =
        ''' 0.001220703125.
        ''' </summary>
        Dim _euSlope As Double = 0.001220703125
        Dim _euOffset As Double = 0
        Dim _engineeringUnits As String = "Volts"

        Dim _physicalChannel As Integer = 1
        Dim _mvFullScaleIndex As Integer = 1
        Dim _gainIndex As Integer = 0
        Dim _acquisitionMode As Integer = 1
        Dim _thermocoupleIndex As Integer = 0

        Private _inputRangeIndex As Integer = 0
        ''' <summary>
        ''' Paired by position with _possibleInputRanges. For example, index 4 (±0.5 V) maps to code
        ''' &amp;HA, and index 5 (±0.2 V) maps to code &amp;H4.
        ''' </summary>
        Private _possibleGainIndexes As New List(Of Integer) From {0, 1, 2, 3, &HA, &H4}

        ''' <summary>
        ''' The channel number doubles as the physical channel. euSlope comes out as 0.001220703125
        ''' and euOffset as (10 + -10) / 32768 = 0.
        ''' </summary>
        Sub New(ByVal number As Integer)
            _number = number
            _possibleInputRanges.Add(New Range(Of Double)(-10, 10))
            _possibleInputRanges.Add(New Range(Of Double)(-5, 5))
            _possibleInputRanges.Add(New Range(Of Double)(-2, 2))
            _possibleInputRanges.Add(New Range(Of Double)(-1, 1))
            _possibleInputRanges.Add(New Range(Of Double)(-0.5, 0.5))
            _possibleInputRanges.Add(New Range(Of Double)(-0.2, 0.2))
            _supportedTypes.Add(GetType(DI1210AnalogIn))

            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)

            _changedFlag = True

            _inputRange = New Range(Of Double)(-10, 10)

            _windowSlope = 1.0
            _windowOffset = 0.0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768

            _engineeringUnits = "Volts"
            _physicalChannel = number
            _mvFullScaleIndex = 1
            _gainIndex = 0
            _acquisitionMode = 0
            _thermocoupleIndex = 0
        End Sub

        Public Sub New()
            ' Number returns _number, which is still 0 at this point, so a channel built this way
            ' is number 0 with physical channel 0.
            _number = Number
            _possibleInputRanges.Add(New Range(Of Double)(-10, 10))
            _possibleInputRanges.Add(New Range(Of Double)(-5, 5))
            _possibleInputRanges.Add(New Range(Of Double)(-2, 2))
            _possibleInputRanges.Add(New Range(Of Double)(-1, 1))
            _possibleInputRanges.Add(New Range(Of Double)(-0.5, 0.5))
            _possibleInputRanges.Add(New Range(Of Double)(-0.2, 0.2))
            _supportedTypes.Add(GetType(DI1210AnalogIn))

            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)

            _changedFlag = True

            _inputRange = New Range(Of Double)(-10, 10)

            _windowSlope = 1.0
            _windowOffset = 0.0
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
        ''' Restores range index 0 (±10 V), the default scaling and modes, and copies that range
        ''' into both sensor ranges. Enabled, annotation, units, m and b keep their values. It
        ''' returns 0 on success and -1 after a logged error.
        ''' </summary>
        Public Function Initialize() As Integer Implements IChannel.Initialize
            Try

                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                ' Replaces the range object, so a Range obtained earlier from InputRange no longer
                ' follows this channel.
                _inputRange = New Range(Of Double)(-10, 10)
                _inputRangeIndex = 0
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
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

            Catch ex As Exception
                logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)

                Return -1
            End Try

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
                ' Keeps at most five characters, for example "Millivolts" becomes "Milli". Shorter
                ' text is stored unpadded, unlike engineeringUnits.
                If value.ToArray.Count > 5 Then
                    Dim temp As String = value.Substring(0, 5)
                    _units = temp
                Else
                    _units = value
                End If

            End Set
        End Property


        Public ReadOnly Property SupportedTypes As List(Of Type) Implements IChannel.SupportedTypes
            Get
                Dim myList As New List(Of Type)(_supportedTypes)
                Return myList
            End Get
        End Property

        Public ReadOnly Property Available As Integer Implements IIn.Available
            Get
                ' The Boolean is returned as an Integer, so an available channel reports -1, which
                ' is how VB converts True.
                Return _available
            End Get
        End Property

        Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
            Get
                Return _inputRangeIndex
            End Get
            Set(value As Integer)
                ' Indexes outside 0..5 are ignored without error, so setting 6 or -1 leaves the
                ' current range in place.
                If value >= 0 And value < PossibleInputRanges.Count Then _
                    _inputRangeIndex = value

            End Set
        End Property

        Public Property InputRange As Range(Of Double) Implements IIn.InputRange
            Get
                ' Refreshes the single stored Range from the selected index and returns that same
                ' object on every call. The setter ignores its value, so ranges change only
                ' through InputRangeIndex or gGainIndex.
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
                ' Copies the bounds into the existing object instead of keeping the caller's
                ' instance, so a caller that later edits its own Range does not affect this
                ' channel.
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

        Public Property acquisitionMode As Byte Implements IWelrovanChannel.acquisitionMode
            Get
                Return _acquisitionMode
            End Get
            Set(value As Byte)
                _acquisitionMode = value And 255
            End Set
        End Property

        Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
            Get
                ' Reports the code paired with the current range index, not the raw value last
                ' written. With index 4 it returns &HA.
                Return _possibleGainIndexes(_inputRangeIndex)
            End Get
            Set(value As Byte)
                Dim temp As Integer = 0

                ' The raw code is kept in _gainIndex, but only its position in the code list
                ' decides the range.
                _gainIndex = value And 65535

                'find inputRangeIndex associated with gain code index.
                For temp = 0 To _possibleGainIndexes.Count - 1
                    If _gainIndex = _possibleGainIndexes(temp) Then
                        Exit For
                    End If
                Next

                'set sensorInputRange to that value
                If temp >= _possibleGainIndexes.Count Then temp = 0
                _inputRangeIndex = temp
                _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
            End Set
        End Property


        Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
            Get
                Return _engineeringUnits
            End Get
            Set(value As String)
                ' Always produces exactly five characters. For example, "V" becomes "V" plus four
                ' spaces, an empty value becomes five spaces, and "Degrees" becomes "Degre".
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
                _mvFullScaleIndex = value And 255
            End Set
        End Property

        Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
            Get
                Return _physicalChannel
            End Get
            Set(value As Byte)
                _physicalChannel = value And 255
            End Set
        End Property

        Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
            Get
                Return _thermocoupleIndex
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

        ''' <summary>
        ''' These flags are fixed for analog channels, and their setters discard the value.
        ''' </summary>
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

        Public Property unipolarFlag As Boolean Implements IAnalogVoltage.unipolarFlag
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds settings for the digital input. It has a single fixed range of -128 to 128, a fixed
    ''' acquisition mode, and units and gain code that cannot be changed through Units or
    ''' acquisitionMode.
    ''' </summary>
    Private Class DI1210DigitalIn
        Implements IChannel
        Implements IDigital
        Implements IIn
        Implements IWelrovanChannel

        Dim _number As Integer
        Dim _priberoRange As New Range(Of Double)(Short.MinValue, Short.MaxValue)
        Dim _enabled As Boolean = False
        Dim _oversamplingFactor As Double = 0.0
        Dim _oversamplingMethod As KeyValuePair(Of Integer, String)
        Dim _sampleRate As Double = 1
        Dim _supportedTypes As New List(Of Type)
        Dim _available As Boolean = True
        Dim _inputRange As New Range(Of Double)(-128, 128)  'used only with certain device channel types (e.g. frequency, digital..anything added as a sensor to a channel)
        Dim _possibleInputRanges As New List(Of Range(Of Double))
        Dim _iODirection As Integer = 0
        Dim _annotation As String = " "
        Dim _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
        ''' <summary>
        ''' Padded to five characters, the same width the engineeringUnits setter produces.
        ''' </summary>
        Dim _units As String = "LSB  "
        Dim _ports As New Range(Of Integer)(0, 6)

        Dim _changedFlag As Boolean = False

        Dim _windowSlope As Single = 1.0
        Dim _windowOffset As Single = 0.0
        Dim _euSlope As Double = 0.001220703125
        Dim _euOffset As Double = 0
        Dim _engineeringUnits As String = "LSB  "

        ''' <summary>
        ''' The constructor replaces this initial value with the channel number, which is 8 for the
        ''' channel the device builds.
        ''' </summary>
        Dim _physicalChannel As Integer = &H9
        Dim _mvFullScaleIndex As Integer = 0
        Dim _gainIndex As Integer = 0
        Dim _acquisitionMode As Integer = &H28
        Dim _thermocoupleIndex As Integer = 0


        Sub New(ByVal number As Integer)
            _number = number
            _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
            _supportedTypes.Add(GetType(DI1210DigitalIn))

            _iODirection = 0

            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges.Item(0).Maximum
            _inputRange.Minimum = _possibleInputRanges.Item(0).Minimum
            _windowSlope = 1.0
            _windowOffset = 0.0
            ' With the -128..128 range, the slope is 256 / 16384 = 0.015625 and the offset is 0 /
            ' 32768 = 0.
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768

            _engineeringUnits = "LSB  "
            _physicalChannel = number

            _mvFullScaleIndex = 0
            _gainIndex = 0
            _acquisitionMode = &H28
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' _number is never set here, so Number reads 0 and the physical channel becomes 0.
        ''' </summary>
        Public Sub New()

            _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
            _supportedTypes.Add(GetType(DI1210DigitalIn))
            _iODirection = 0

            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges.Item(0).Maximum
            _inputRange.Minimum = _possibleInputRanges.Item(0).Minimum
            _windowSlope = 1.0
            _windowOffset = 0.0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768

            _engineeringUnits = "LSB  "
            _physicalChannel = Number

            _mvFullScaleIndex = 0
            _gainIndex = 0
            _acquisitionMode = &H28
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' Resets the direction, mode, range and scaling to the constructor defaults, and returns 0
        ''' on success or -1 after a logged error.
        ''' </summary>
        Public Function Initialize() As Integer Implements IChannel.Initialize
            Try
                _iODirection = 0

                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges.Item(0).Maximum
                _inputRange.Minimum = _possibleInputRanges.Item(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768

                _engineeringUnits = "LSB  "
                _physicalChannel = Number

                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = &H28
                _thermocoupleIndex = 0
            Catch ex As Exception
                logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Return -1
            End Try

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
                'just keep the default units for now..

            End Set
        End Property

        Public ReadOnly Property SupportedTypes As List(Of Type) Implements IChannel.SupportedTypes
            Get
                Dim myList As New List(Of Type)(_supportedTypes)
                Return myList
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
                Return _available
            End Get
        End Property

        Public Property InputRange As Range(Of Double) Implements IIn.InputRange
            Get
                Return _inputRange
            End Get
            Set(value As Range(Of Double))
                ' Copies the given bounds into the existing object without checking them against
                ' the single possible range.
                _inputRange.Maximum = value.Maximum
                _inputRange.Minimum = value.Minimum
            End Set
        End Property

        Public Property Ports As Range(Of Integer) Implements IDigital.Ports
            Get
                Return _ports
            End Get
            Set(value As Range(Of Integer))
                ' Unlike InputRange, this replaces the reference, so the channel shares the
                ' caller's Range object.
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
                Return _acquisitionMode
            End Get
            Set(value As Byte)
                'don't allow user access..
            End Set
        End Property

        Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
            Get
                Return _gainIndex
            End Get
            Set(value As Byte)
                ' Stores the raw code, which the getter returns as it is; no range lookup happens
                ' for digital channels.
                _gainIndex = value And 65535
            End Set
        End Property

        Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
            Get
                ' Always reports index 0, and the setter ignores its value, since there is only
                ' one range.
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
                Return _mvFullScaleIndex
            End Get
            Set(value As Byte)
                _mvFullScaleIndex = value And 255
            End Set
        End Property

        Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
            Get
                Return _physicalChannel
            End Get
            Set(value As Byte)
                _physicalChannel = value And 255
            End Set
        End Property

        Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
            Get
                Return _thermocoupleIndex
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
    ''' Holds settings for the counter input: a range of 0 to 65536 on port 3 with a fixed gain code
    ''' and acquisition mode. Direction, InputRange, Units, acquisitionMode and gGainIndex setters
    ''' all ignore their values, and Reset does nothing.
    ''' </summary>
    Private Class DI1210CounterIn
        Implements IChannel
        Implements IDigital
        Implements IIn
        Implements ICounter
        Implements IWelrovanChannel
        Dim _number As Integer
        Dim _dataRange As New Range(Of Double)(Short.MinValue, Short.MaxValue)
        Dim _enabled As Boolean = False
        Dim _oversamplingFactor As Double = 0.0
        Dim _oversamplingMethod As KeyValuePair(Of Integer, String)
        Dim _sampleRate As Double = 1
        Dim _supportedTypes As New List(Of Type)
        Dim _available As Boolean = True
        Dim _inputRange As New Range(Of Double)(0.0, 65536.0)  'used only with certain device channel types (e.g. frequency, digital..anything added as a sensor to a channel)
        Dim _possibleInputRanges As New List(Of Range(Of Double))
        Dim _iODirection As Integer
        Dim _annotation As String = "Cnts"
        Dim _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
        Dim _units As String = ""
        Dim _ports As New Range(Of Integer)(3, 3)

        Dim _changedFlag As Boolean = False

        Dim _windowSlope As Single = 1.0
        Dim _windowOffset As Single = 0.0
        Dim _euSlope As Double = 0.001220703125
        Dim _euOffset As Double = 0
        Dim _engineeringUnits As String = "Cnts"

        Dim _physicalChannel As Integer = 1
        Dim _mvFullScaleIndex As Integer = 0
        Dim _gainIndex As Integer = &H10
        Dim _acquisitionMode As Integer = &H66
        Dim _thermocoupleIndex As Integer = 0

        Sub New(ByVal number As Integer)
            _number = number

            _possibleInputRanges.Add(New Range(Of Double)(0, 65536))
            _supportedTypes.Add(GetType(DI1210CounterIn))

            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _iODirection = 0

            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges.Item(0).Maximum
            _inputRange.Minimum = _possibleInputRanges.Item(0).Minimum
            _windowSlope = 1.0
            _windowOffset = 0.0
            ' For the 0..65536 range the slope is 65536 / 16384 = 4 and the offset is 65536 /
            ' 32768 = 2.
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768

            _engineeringUnits = "Cnts"
            _physicalChannel = number

            _mvFullScaleIndex = 0
            _gainIndex = &H10
            _acquisitionMode = &H66
            _thermocoupleIndex = 0
        End Sub

        Public Sub New()

            _possibleInputRanges.Add(New Range(Of Double)(0, 65536))
            _supportedTypes.Add(GetType(DI1210CounterIn))

            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _iODirection = 0

            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges.Item(0).Maximum
            _inputRange.Minimum = _possibleInputRanges.Item(0).Minimum
            _windowSlope = 1.0
            _windowOffset = 0.0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768

            _engineeringUnits = "Cnts"
            _physicalChannel = Number

            _mvFullScaleIndex = 0
            _gainIndex = &H10
            _acquisitionMode = &H66
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' Restores the constructor defaults, and returns 0 on success or -1 after a logged error.
        ''' </summary>
        Public Function Initialize() As Integer Implements IChannel.Initialize
            Try
                _iODirection = 0

                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges.Item(0).Maximum
                _inputRange.Minimum = _possibleInputRanges.Item(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768

                _engineeringUnits = "Cnts"
                _physicalChannel = Number

                _mvFullScaleIndex = 0
                _gainIndex = &H10
                _acquisitionMode = &H66
                _thermocoupleIndex = 0
            Catch ex As Exception
                logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Return -1
            End Try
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
                'just keep the default units for now..

            End Set
        End Property

        Public ReadOnly Property SupportedTypes As List(Of Type) Implements IChannel.SupportedTypes
            Get
                Dim myList As New List(Of Type)(_supportedTypes)
                Return myList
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
                Return _available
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
                Return _acquisitionMode
            End Get
            Set(value As Byte)
                'don't allow user access..
            End Set
        End Property

        Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
            Get
                Return _gainIndex
            End Get
            Set(value As Byte)
                'no way to change this.. fixed in firmware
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
                Return _mvFullScaleIndex
            End Get
            Set(value As Byte)
                _mvFullScaleIndex = value And 255
            End Set
        End Property

        Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
            Get
                Return _physicalChannel
            End Get
            Set(value As Byte)
                _physicalChannel = value And 255
            End Set
        End Property

        Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
            Get
                Return _thermocoupleIndex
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

        ''' <summary>
        ''' Reported as True for the counter, unlike the analog and digital channels, and it cannot
        ''' be changed.
        ''' </summary>
        Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
            Get
                Return True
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
    ''' Holds settings for the frequency input. Ten ranges with ceilings from 10000 Hz down to 10 Hz
    ''' are paired by position with gain codes &amp;H3 to &amp;HC, and Rate maps a frequency value
    ''' to a code through _frequencyIndex.
    ''' </summary>
    Private Class DI1210FrequencyIn
        Implements IChannel
        Implements IIn
        Implements IFrequency
        Implements IDigital
        Implements IWelrovanChannel

        Dim _number As Integer
        Dim _dataRange As New Range(Of Double)(Short.MinValue, Short.MaxValue)
        Dim _enabled As Boolean = False
        Dim _oversamplingFactor As Double = 0.0
        Dim _oversamplingMethod As KeyValuePair(Of Integer, String)
        Dim _sampleRate As Double = 1
        Dim _supportedTypes As New List(Of Type)
        Dim _available As Boolean = True
        Dim _inputRange As New Range(Of Double)(0.0, 65536.0)  'used only with certain device channel types (e.g. frequency, digital..anything added as a sensor to a channel)
        Dim _iODirection As Integer
        Dim _rate As Double = 10000.0
        Dim _possibleFrequencyRanges As New List(Of Range(Of Double))
        Dim _annotation As String = " "
        Dim _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
        ''' <summary>
        ''' Twelve accepted rates and their codes. For 10000 Hz down to 10 Hz the code equals the
        ''' gain code paired with the range of the same ceiling; for example, 1000 maps to 6, which
        ''' pairs with 0..1000 Hz at index 3.
        ''' </summary>
        Dim _frequencyIndex As New Dictionary(Of Integer, Integer) From {{50000, 1}, {20000, 2}, {10000, 3}, {5000, 4}, {2000, 5}, {1000, 6},
                                                                         {500, 7}, {200, 8}, {100, 9}, {50, 10}, {20, 11}, {10, 12}}
        Dim _units As String = "Hz"

        Dim _ports As New Range(Of Integer)(2, 2)

        Dim _changedFlag As Boolean = False

        Dim _windowSlope As Single = 1.0
        Dim _windowOffset As Single = 0.0
        Dim _euSlope As Double = 0.001220703125
        Dim _euOffset As Double = 0
        Dim _engineeringUnits As String = "Hz"

        Dim _physicalChannel As Integer = 1
        Dim _mvFullScaleIndex As Integer = 0
        Dim _gainIndex As Integer = &H3
        Dim _acquisitionMode As Integer = &H65
        Dim _thermocoupleIndex As Integer = 0
        Dim _newGainFlag As Boolean = False
        Dim myConstants As New Header.Constants
        Dim _baseFrequency As Double = 100000


        Private _inputRangeIndex As Integer = 0
        Private _possibleGainIndexes As New List(Of Integer) From {&H3, &H4, &H5, &H6, &H7, &H8, &H9, &HA, &HB, &HC}

        Sub New(ByVal number As Integer)
            _number = number

            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 10000.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 5000.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 2000.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 1000.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 500.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 200.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 100.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 50.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 20.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 10.0))
            _supportedTypes.Add(GetType(DI1210FrequencyIn))

            _iODirection = 0

            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True

            ' A new Range object replaces the initializer's, with the default ceiling of 10000 Hz.
            ' The slope is then 10000 / 16384 = 0.6103515625, and the offset is 10000 / 32768 =
            ' 0.30517578125.
            _inputRange = New Range(Of Double)(0, 10000)

            _windowSlope = 1.0
            _windowOffset = 0.0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768

            _engineeringUnits = "Hz"
            _physicalChannel = number

            _mvFullScaleIndex = 0
            _gainIndex = &H3
            _acquisitionMode = &H65
            _thermocoupleIndex = 0
        End Sub

        Sub New()

            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 10000.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 5000.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 2000.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 1000.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 500.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 200.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 100.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 50.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 20.0))
            _possibleFrequencyRanges.Add(New Range(Of Double)(0.0, 10.0))
            _supportedTypes.Add(GetType(DI1210FrequencyIn))

            _iODirection = 0

            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True

            _inputRange = New Range(Of Double)(0, 10000)

            _windowSlope = 1.0
            _windowOffset = 0.0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768

            _engineeringUnits = "Hz"
            _physicalChannel = Number

            _mvFullScaleIndex = 0
            _gainIndex = &H3
            _acquisitionMode = &H65
            _thermocoupleIndex = 0
        End Sub

        Public Function Initialize() As Integer Implements IChannel.Initialize
            Try
                _iODirection = 0

                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                ' Replaces the range object, so a Range obtained earlier from InputRange no longer
                ' follows this channel.
                _inputRange = New Range(Of Double)(0, 10000)
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Hz"
                _physicalChannel = Number

                _mvFullScaleIndex = 0
                _gainIndex = &H3
                _acquisitionMode = &H65
                _thermocoupleIndex = 0
            Catch ex As Exception
                logText = "Error in " & _
                ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Return -1
            End Try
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
                'just keep the default units for now..

            End Set
        End Property

        Public ReadOnly Property SupportedTypes As List(Of Type) Implements IChannel.SupportedTypes
            Get
                Dim myList As New List(Of Type)(_supportedTypes)
                Return myList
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
                Return _available
            End Get
        End Property

        Public Property InputRange As Range(Of Double) Implements IIn.InputRange
            Get
                Return _inputRange
            End Get
            Set(value As Range(Of Double))
                ' Copies the bounds into the current object without checking them against the
                ' possible ranges or changing the range index.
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
                _rate = value
                ' The rate is rounded by CInt and then looked up, so 999.6 maps to 1000 and code
                ' 6. A rate not in the table, such as 300, throws KeyNotFoundException to the
                ' caller after _rate has already been changed.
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
                Return _acquisitionMode
            End Get
            Set(value As Byte)
                'don't allow user access..
            End Set
        End Property

        Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
            Get
                ' Reads the code paired with the current range index. Because Rate writes only
                ' _gainIndex, the reported code follows InputRangeIndex or the gGainIndex setter
                ' rather than Rate.
                Return _possibleGainIndexes(_inputRangeIndex)
            End Get
            Set(value As Byte)
                Dim found As Boolean = False
                Dim temp As Integer = 0

                _gainIndex = value And 65535

                'find inputRangeIndex associated with gain code index.
                For temp = 0 To _possibleGainIndexes.Count - 1
                    If _gainIndex = _possibleGainIndexes(temp) Then
                        found = True
                        Exit For
                    End If
                Next

                'set sensorInputRange to that value
                If found Then
                    _inputRangeIndex = temp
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
                ' Indexes outside 0..9 are ignored, leaving the current range in place.
                If value >= 0 And value < PossibleInputRanges.Count Then _
                    _inputRangeIndex = value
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
                _mvFullScaleIndex = value And 255
            End Set
        End Property

        Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
            Get
                Return _physicalChannel
            End Get
            Set(value As Byte)
                _physicalChannel = value And 255
            End Set
        End Property

        Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
            Get
                Return _thermocoupleIndex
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
                Return True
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
End Namespace
