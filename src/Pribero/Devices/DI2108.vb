Option Explicit On
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports LibUsbDotNet
Imports LibUsbDotNet.Info
Imports LibUsbDotNet.LudnMonoLibUsb
Imports LibUsbDotNet.Main
Imports WindowsApplication1.Pribero.Connections
Namespace Pribero.Devices
''' <summary>
''' One instance stands for one physical unit. Connection state lives in _Connection and timing in
''' _burstrateDivider, _decimationFactor and _averagingCounter. Facts read over the link are cached
''' in _HardwareRev, _firwareRev and _key, where an empty string means not read yet.
''' </summary>
Public Class DI2108
    Implements WindowsApplication1.Pribero.Devices.IDevice
    Implements WindowsApplication1.Pribero.Storage.IStorage
    Implements WindowsApplication1.Pribero.Trigger.ITrigger
    Implements WindowsApplication1.Pribero.Storage.ITimedStorage
#Region "constants"
    ''' <summary>
    ''' Default model string for the two USB constructors; the UDP constructor assigns a different
    ''' model string of its own.
    ''' </summary>
    Friend Const ModelName As String = "DI-2108"
    ''' <summary>
    ''' One tick is 1/60,000,000 s, about 16.7 ns. Every interval in this class is a tick count
    ''' divided by this value; for example 60000 ticks is 0.001 s.
    ''' </summary>
    Friend Const BASE_CLOCK_FREQUENCY As Double = 60000000
    ''' <summary>
    ''' Upper bound on the burst counter in the interval searches. At 3000 ticks one burst lasts
    ''' 3000 / 60e6 = 50 µs.
    ''' </summary>
    Friend Const MAX_BURST_COUNTER As Integer = 3000
    ''' <summary>
    ''' Lower bound on the burst counter and lower end of _burstRateDividerRange. 60e6 / 375 =
    ''' 160000, which equals MAX_THROUGHPUT, so one analog channel at the shortest burst sits
    ''' exactly at the throughput limit.
    ''' </summary>
    Friend Const MIN_BURST_COUNTER As Integer = 375
    ''' <summary>
    ''' Largest decimation factor the searches allow. Together with MAX_BURST_COUNTER it caps one
    ''' decimated sample at 3000 × 512 = 1,536,000 ticks, or 25.6 ms, before the averaging counter
    ''' multiplies it further.
    ''' </summary>
    Friend Const MAX_DEC_VALUE As Integer = 512
    Friend Const MIN_DEC_VALUE As Integer = 1
    ''' <summary>
    ''' Largest averaging count in the searches. 1,536,000 × 40000 = 6.144e10 ticks, which is 1024
    ''' s, the Maximum that GetSampleIntervalRange returns.
    ''' </summary>
    Friend Const MAX_DECA_VALUE As Integer = 40000
    Friend Const MIN_DECA_VALUE As Integer = 1
    ''' <summary>
    ''' Samples per second across enabled channels that SetSampleInterval and the searches allow.
    ''' SetSampleInterval rejects any request where the number of enabled channels divided by the
    ''' interval exceeds it.
    ''' </summary>
    Friend Const MAX_THROUGHPUT As Double = 160000
    ''' <summary>
    ''' Returned by MaxThroughput in place of MAX_THROUGHPUT while the channel at list position 9,
    ''' the frequency channel, is enabled.
    ''' </summary>
    Friend Const MAX_THROUGHPUT_WITH_RATE As Double = 40000
    ''' <summary>
    ''' Same value as the literal 3000 that FindClosestInterval uses as its starting burst counter
    ''' when a frequency channel is enabled.
    ''' </summary>
    Friend Const MIN_BURST_COUNTER_WITH_RATE As Integer = 3000
    ''' <summary>
    ''' Same value as MAX_DEC_VALUE and as the 512 written as a literal in the DecimationFactor
    ''' setter.
    ''' </summary>
    Friend Const _maxDecimationFactor As Integer = 512
    ''' <summary>
    ''' The hardware revision text is read as hexadecimal before these comparisons. &amp;H50 is 80
    ''' and &amp;H100 is 256, so a revision of "50" meets the stand-alone and record-on-power-up
    ''' limits, while Ethernet needs "100" or higher.
    ''' </summary>
    Friend Const HARDWARE_REV_STAND_ALONE_SUPPORTED As Integer = &H50
    Friend Const HARDWARE_REV_RECORD_ON_PU_SUPPORTED As Integer = &H50
    Friend Const HARDWARE_REV_ETHERNET_SUPPORTED As Integer = &H100
    ''' <summary>
    ''' Compared with CDbl(FirmwareRev) in LocaltimeSupported. The Single 1.39 widens to about
    ''' 1.3899999857 as a Double, so a firmware text of exactly "1.39" passes the &gt;= test.
    ''' </summary>
    Friend Const FIRMWARE_REV_UTC_SUPPORTED As Single = 1.39F
#End Region 'constants
#Region "variables"
    ''' <summary>
    ''' Replaced in every constructor by a range of 375 to 65535. The BurstRateDivider setter keeps
    ''' its old value for anything this range does not contain.
    ''' </summary>
    Friend _burstRateDividerRange As New Range(Of Integer)()
    Private _Description As String
    Private _Running As Boolean
    ''' <summary>
    ''' Holds either a LibUSBConnection or a UDPConnection. Many methods cast it to one of those
    ''' types; a cast to the other type throws InvalidCastException, which the surrounding Catch
    ''' blocks log or turn into an empty result.
    ''' </summary>
    Public WithEvents _Connection As IConnection

    'UDP Connection
    Public WithEvents _UDPListener As New UdpClient
    Friend _commandBuffer() As Byte
    Private _acquiring As Boolean = False
    Private _DataBuffer() As Short
    Private _asciData As String = ""
    ''' <summary>
    ''' Serial numbers of the unit. The USB list constructor copies every entry but opens the
    ''' connection with the first one.
    ''' </summary>
    Friend _serialNumber As List(Of String)
    Private _dllName As String
    ''' <summary>
    ''' Status code shared with callers through Status. The UDP constructor sets it to 0, and
    ''' GetSerialNumber sets it to 2 when its outer Catch runs.
    ''' </summary>
    Friend _status As Integer = 0
    Private _ModelNumber As String = ModelName
    ''' <summary>
    ''' Stays empty until Key first reads it through GetKey. If GetKey returns an empty string, the
    ''' next read of Key asks the device again.
    ''' </summary>
    Friend _key As String = ""
    Private _analogChannelsRange As New Range(Of Integer)
    Private _digitalChannelsRange As New Range(Of Integer)
    Private _rateChannelsRange As New Range(Of Integer)
    Private _counterChannelsRange As New Range(Of Integer)
    ''' <summary>
    ''' Written by the SampleInterval setter and by SetSampleInterval, but the SampleInterval getter
    ''' does not read it; that getter recomputes the interval from the three counters below.
    ''' </summary>
    Private _sampleInterval As Double = 0.001
    ''' <summary>
    ''' These three counters set the timing. GetSampleInterval multiplies them and divides by
    ''' BASE_CLOCK_FREQUENCY, so the defaults give 60000 × 1 × 1 / 60e6 = 0.001 s, the same as the
    ''' 0.001 default above.
    ''' </summary>
    Private _decimationFactor As Integer = 1
    Private _burstrateDivider As Integer = 60000
    Private _averagingCounter As Integer = 1
    ''' <summary>
    ''' Cap applied by the AveragingCounter setter; 32767 is Short.MaxValue.
    ''' </summary>
    Private _maxAveragingCounter As Integer = 32767
    ''' <summary>
    ''' Empty means not read yet; HardwareRev fills it on demand.
    ''' </summary>
    Private _HardwareRev As String = ""
    Private _StandaloneFlag As Boolean = False
    Private _connectionType As Type
    Private _ethernetSupportedFlag As Boolean = False
    Private _fileFormat As WindowsApplication1.Pribero.Storage.FileFormat = WindowsApplication1.Pribero.Storage.FileFormat.WHC
    Private _fileSize As Long = 0
    Private _recordingLength As Long = 0
    Private _recordingMode As WindowsApplication1.Pribero.Storage.RecordingMode
    Private _headerSize As Integer = 1536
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
    ''' Filled by each constructor with the values of HYSTERESIS_VALUES, converted to Double, and
    ''' handed out by reference through PossibleHysteresisValues.
    ''' </summary>
    Private _possibleHysteresisValues As New List(Of Double)
    Private _remoteStorageEnabled As Integer = 0
    Private _remoteStorageLevel As Integer = 0
    Private _viewerAvailable As Boolean = False
    ''' <summary>
    ''' Firmware revision as "d.dd" text, or empty until FirmwareRev reads it.
    ''' </summary>
    Private _firwareRev As String = ""
    Private _sampleIntervalMode As Integer = 0
    Private _recordOnPUSupportedFlag As Boolean = False
    ''' <summary>
    ''' Starts True and changes only through the SyncSupported setter; no device query affects it.
    ''' </summary>
    Private _syncSupportedFlag As Boolean = True
    Private _recordOnPowerUpFlag As Boolean = False
    ''' <summary>
    ''' Local time at construction; each constructor assigns Now again.
    ''' </summary>
    Private _startDateTime As DateTime = Now
    Private _endDateTime As DateTime = Now
    Private _dailyRecordFlag As Boolean = False
    Private _timedStorageFlag As Boolean = False
    ''' <summary>
    ''' Set to False by the constructors and recomputed only when LocaltimeSupported is read.
    ''' UTCSupportFlag returns this field as it stands, so it reads False until LocaltimeSupported
    ''' has been evaluated at least once.
    ''' </summary>
    Private _UTCSupportFlag As Boolean = False
    ''' <summary>
    ''' Defaults to True and changes only through the UTCFlag setter.
    ''' </summary>
    Private _UTCFlag As Boolean = True
#End Region 'variables
#Region "constructors"
    ''' <summary>
    ''' Builds a USB-backed instance from a list of serial numbers. An empty list makes
    ''' serialNumber(0) throw ArgumentOutOfRangeException before any field below is set.
    ''' </summary>
    Public Sub New(ByVal myUSBDevice As UsbRegistry, ByVal serialNumber As List(Of String))
        _Connection = New LibUSBConnection(myUSBDevice, serialNumber(0))
        _Description = ""
        _Running = False
        _acquiring = False
        _startDateTime = Now
        _endDateTime = Now
        _dailyRecordFlag = False
        _timedStorageFlag = False
        _UTCSupportFlag = False
        ' A new list is filled instead of keeping the caller's, so later edits to the argument do
        ' not reach this object.
        _serialNumber = New List(Of String)
        For Each serial As String In serialNumber
            _serialNumber.Add(serial)
        Next
        _ModelNumber = ModelName
        ' Eight analog inputs 0 to 7 and seven digital ports 0 to 6; the rate range and the
        ' counter range each hold the single value 1.
        _analogChannelsRange = New Range(Of Integer)(0, 7)
        _digitalChannelsRange = New Range(Of Integer)(0, 6)
        _rateChannelsRange = New Range(Of Integer)(1, 1)
        _counterChannelsRange = New Range(Of Integer)(1, 1)
        _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
        Dim channelNumber As Integer
        Dim channel As WindowsApplication1.Pribero.Channels.IChannel
        ' Adds the eight analog channels at list positions 0 to 7, each numbered the same as its
        ' position.
        For channelNumber = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
            channel = New DI2108AnalogIn(channelNumber)
            _Channels.Add(channel)
        Next
        ' A For loop leaves its variable one past the end, so channelNumber is 8 here. The
        ' digital, frequency and counter channels get numbers 8, 9 and 10 and land at list
        ' positions 8, 9 and 10, which MaxThroughput relies on when it tests Channels(9).
        channel = New DI2108DigitalIn(channelNumber)
        _Channels.Add(channel)
        channelNumber += 1
        channel = New DI2108FrequencyIn(channelNumber)
        _Channels.Add(channel)
        channelNumber += 1
        channel = New DI2108CounterIn(channelNumber)
        _Channels.Add(channel)
        ' Clearing first keeps the hysteresis list from holding entries twice if it already has
        ' values.
        _possibleHysteresisValues.Clear()
        For Each hysteresis As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
            _possibleHysteresisValues.Add(hysteresis.Value)
        Next
    End Sub
    ''' <summary>
    ''' Same setup as the list constructor, for a single serial number that both opens the
    ''' connection and becomes the only entry in _serialNumber.
    ''' </summary>
    Public Sub New(ByVal myUSBDevice As UsbRegistry, ByVal serialNumber As String)
        _Connection = New LibUSBConnection(myUSBDevice, serialNumber)
        _Description = ""
        _Running = False
        _acquiring = False
        _startDateTime = Now
        _endDateTime = Now
        _dailyRecordFlag = False
        _timedStorageFlag = False
        _UTCSupportFlag = False
        _serialNumber = New List(Of String)
        _serialNumber.Add(serialNumber)
        _ModelNumber = ModelName
        _analogChannelsRange = New Range(Of Integer)(0, 7)
        _digitalChannelsRange = New Range(Of Integer)(0, 6)
        _rateChannelsRange = New Range(Of Integer)(1, 1)
        _counterChannelsRange = New Range(Of Integer)(1, 1)
        _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
        Dim channelNumber As Integer
        Dim channel As WindowsApplication1.Pribero.Channels.IChannel
        For channelNumber = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
            channel = New DI2108AnalogIn(channelNumber)
            _Channels.Add(channel)
        Next
        ' channelNumber is 8 after the loop, so the digital, frequency and counter channels are
        ' numbered 8, 9 and 10 as in the list constructor.
        channel = New DI2108DigitalIn(channelNumber)
        _Channels.Add(channel)
        channelNumber += 1
        channel = New DI2108FrequencyIn(channelNumber)
        _Channels.Add(channel)
        channelNumber += 1
        channel = New DI2108CounterIn(channelNumber)
        _Channels.Add(channel)
        _possibleHysteresisValues.Clear()
        For Each hysteresis As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
            _possibleHysteresisValues.Add(hysteresis.Value)
        Next
    End Sub
    ''' <summary>
    ''' Builds a network-backed instance around an existing UDPConnection. The serial number comes
    ''' from the connection's _SerialNumber field, and the default interval here is 0.01 s instead
    ''' of 0.001 s.
    ''' </summary>
    Public Sub New(ByVal myConnection As UDPConnection)
        Dim channelNumber As Integer
        Dim channel As WindowsApplication1.Pribero.Channels.IChannel
        Try
            _Connection = myConnection
            _Description = ""
            _Running = False
            _acquiring = False
            ' Reports a model string of its own instead of ModelName, so callers can tell a
            ' network-connected unit from a USB one by ModelNumber.
            _ModelNumber = "DI-2108E"
            _serialNumber = New List(Of String)
            _serialNumber.Add(myConnection._SerialNumber)
            _sampleInterval = 0.01
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            _digitalChannelsRange = New Range(Of Integer)(0, 6)
            _rateChannelsRange = New Range(Of Integer)(1, 1)
            _counterChannelsRange = New Range(Of Integer)(1, 1)
            _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
            _status = 0
            _startDateTime = Now
            _endDateTime = Now
            _dailyRecordFlag = False
            _timedStorageFlag = False
            _UTCSupportFlag = False
            ' Same channel layout as the USB constructors: analog 0 to 7, then digital 8,
            ' frequency 9 and counter 10.
            For channelNumber = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                channel = New DI2108AnalogIn(channelNumber)
                _Channels.Add(channel)
            Next
            channel = New DI2108DigitalIn(channelNumber)
            _Channels.Add(channel)
            channelNumber += 1
            channel = New DI2108FrequencyIn(channelNumber)
            _Channels.Add(channel)
            channelNumber += 1
            channel = New DI2108CounterIn(channelNumber)
            _Channels.Add(channel)
            _possibleHysteresisValues.Clear()
            For Each hysteresis As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(hysteresis.Value)
            Next
        Catch ex As Exception
        End Try
    End Sub
#End Region 'constructors
#Region "properties"
    ''' <summary>
    ''' Swapping the connection does not clear _HardwareRev, _firwareRev or _key, so values cached
    ''' from the previous link stay in place.
    ''' </summary>
    Public Property Connection As IConnection Implements WindowsApplication1.Pribero.Devices.IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(value As IConnection)
            _Connection = value
        End Set
    End Property
    Private ReadOnly Property sampleIntervalMode As Integer Implements WindowsApplication1.Pribero.Devices.IDevice.sampleIntervalMode
        Get
            Return _sampleIntervalMode
        End Get
    End Property
    ''' <summary>
    ''' Reading returns the interval implied by the current counters. Writing stores only
    ''' _sampleInterval and leaves the counters alone, so a new timing must go through
    ''' SetSampleInterval.
    ''' </summary>
    Public Property SampleInterval As Double Implements WindowsApplication1.Pribero.Devices.IDevice.SampleInterval
        Get
            Return GetSampleInterval()
        End Get
        Set(value As Double)
            _sampleInterval = value
        End Set
    End Property
    Public ReadOnly Property SampleIntervalRange As Range(Of Double) Implements WindowsApplication1.Pribero.Devices.IDevice.SampleIntervalRange
        Get
            Return GetSampleIntervalRange()
        End Get
    End Property
    ''' <summary>
    ''' Values above 512 are clamped to 512. There is no lower bound, and a 0 stored here makes
    ''' GetSampleInterval return 0.
    ''' </summary>
    Public Property DecimationFactor As Integer Implements WindowsApplication1.Pribero.Devices.IDevice.DecimationFactor
        Get
            Return _decimationFactor
        End Get
        Set(value As Integer)
            If value > 512 Then
                _decimationFactor = 512
            Else
                _decimationFactor = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Values above _maxAveragingCounter are clamped to 32767; smaller values, zero and negatives
    ''' are stored unchanged.
    ''' </summary>
    Public Property AveragingCounter As Integer Implements WindowsApplication1.Pribero.Devices.IDevice.AveragingCounter
        Get
            Return _averagingCounter
        End Get
        Set(value As Integer)
            If value > _maxAveragingCounter Then
                _averagingCounter = _maxAveragingCounter
            Else
                _averagingCounter = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Not part of IDevice. Values that _burstRateDividerRange rejects are dropped without error,
    ''' and the previous divider stays in force.
    ''' </summary>
    Public Property BurstRateDivider As Integer
        Get
            Return _burstrateDivider
        End Get
        Set(value As Integer)
            If _burstRateDividerRange.ContainsValue(value) Then
                _burstrateDivider = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Always reports False; _Running and _acquiring are not consulted.
    ''' </summary>
    Public ReadOnly Property IsRunning As Boolean Implements WindowsApplication1.Pribero.Devices.IDevice.IsRunning
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Reading HardwareRev may send a query to the device the first time. Example: revision "50"
    ''' reads as &amp;H50 = 80, which meets HARDWARE_REV_STAND_ALONE_SUPPORTED, while "4F" reads as
    ''' 79 and does not.
    ''' </summary>
    Public ReadOnly Property StandaloneSupported As Boolean Implements WindowsApplication1.Pribero.Devices.IDevice.StandaloneSupported
        Get
            If Val("&H" & HardwareRev) >= HARDWARE_REV_STAND_ALONE_SUPPORTED Then
                _StandaloneFlag = True
            Else
                _StandaloneFlag = False
            End If
            Return _StandaloneFlag
        End Get
    End Property
    ''' <summary>
    ''' Needs a hardware revision of at least &amp;H100 and, over USB, a positive answer to an "info
    ''' E" query. Over UDP the revision check alone decides.
    ''' </summary>
    Public ReadOnly Property EthernetSupported As Boolean Implements WindowsApplication1.Pribero.Devices.IDevice.EthernetSupported
        Get
            Dim wasConnected As Boolean = False
            If Val("&H" & HardwareRev) >= HARDWARE_REV_ETHERNET_SUPPORTED Then
                If _Connection.GetType() Is GetType(UDPConnection) Then
                    _ethernetSupportedFlag = True
                Else
                    ' Opens the USB link only if it is closed and remembers that, so a link the
                    ' caller already had open is left open.
                    If Not CType(_Connection, LibUSBConnection).IsConnected Then
                        CType(_Connection, LibUSBConnection).Connect()
                    Else
                        wasConnected = True
                    End If
                    Dim command As String = "info E"
                    ' Asks for a one-character reply with a 200 ms timeout. A reply with the
                    ' character "1" anywhere in it counts as support; an empty reply or one
                    ' without it counts as none.
                    Dim response As String = SendCommandWithEcho(command, 1, 200)
                    If response.Contains("1") Then
                        _ethernetSupportedFlag = True
                    Else
                        _ethernetSupportedFlag = False
                    End If
                    ' Closes the link only when this property opened it.
                    If Not wasConnected Then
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
    ''' <summary>
    ''' Same hexadecimal comparison as StandaloneSupported, against a constant with the same value
    ''' &amp;H50, so the two properties agree for every revision.
    ''' </summary>
    Public ReadOnly Property RecordOnPUSupported As Boolean Implements WindowsApplication1.Pribero.Devices.IDevice.RecordOnPUSupported
        Get
            If Val("&H" & HardwareRev) >= HARDWARE_REV_RECORD_ON_PU_SUPPORTED Then
                _recordOnPUSupportedFlag = True
            Else
                _recordOnPUSupportedFlag = False
            End If
            Return _recordOnPUSupportedFlag
        End Get
    End Property
    ''' <summary>
    ''' The getter returns the live list, not a copy, so a caller's Add or Remove changes this
    ''' object's serial numbers.
    ''' </summary>
    Public Property SerialNumber As List(Of String) Implements WindowsApplication1.Pribero.Devices.IDevice.SerialNumber
        Get
            Return _serialNumber
        End Get
        Set(value As List(Of String))
            _serialNumber = value
        End Set
    End Property
    Public Property Status As Integer Implements WindowsApplication1.Pribero.Devices.IDevice.Status
        Get
            Return _status
        End Get
        Set(value As Integer)
            _status = value
        End Set
    End Property
    ''' <summary>
    ''' Cached after the first non-empty answer; GetKey asks the device for 16 characters.
    ''' </summary>
    Public ReadOnly Property Key As String Implements WindowsApplication1.Pribero.Devices.IDevice.Key
        Get
            If _key = "" Then
                _key = GetKey()
            End If
            Return _key
        End Get
    End Property
    Public ReadOnly Property BaseClockFrequency As Double Implements WindowsApplication1.Pribero.Devices.IDevice.BaseClockFrequency
        Get
            Return BASE_CLOCK_FREQUENCY
        End Get
    End Property
    Public ReadOnly Property ModelNumber As String Implements WindowsApplication1.Pribero.Devices.IDevice.ModelNumber
        Get
            Return _ModelNumber
        End Get
    End Property
    ''' <summary>
    ''' Read lazily once per instance and cached as "d.dd" text. The setter ignores its value.
    ''' </summary>
    Public Property FirmwareRev As String Implements WindowsApplication1.Pribero.Devices.IDevice.FirmwareRev
        Get
            If _firwareRev = "" Then
                If TypeOf _Connection Is LibUSBConnection Then
                    _firwareRev = GetFirmwareRev(CType(_Connection, LibUSBConnection))
                    ' A "timeout" answer is discarded so the next read asks the device again
                    ' instead of caching that word.
                    If _firwareRev = "timeout" Then _firwareRev = ""
                ElseIf TypeOf _Connection Is UDPConnection Then
                    _firwareRev = GetFirmwareRev(CType(_Connection, UDPConnection))
                End If
            End If
            Return _firwareRev
        End Get
        Set(value As String)
        End Set
    End Property
    ''' <summary>
    ''' Fetched lazily and cached like FirmwareRev; a "timeout" answer over USB is discarded for the
    ''' same reason. With neither connection type the field stays empty.
    ''' </summary>
    Public ReadOnly Property HardwareRev As String Implements WindowsApplication1.Pribero.Devices.IDevice.HardwareRev
        Get
            If _HardwareRev = "" Then
                If TypeOf _Connection Is LibUSBConnection Then
                    _HardwareRev = GetHardwareRev(CType(_Connection, LibUSBConnection))
                    If _HardwareRev = "timeout" Then _HardwareRev = ""
                ElseIf TypeOf _Connection Is UDPConnection Then
                    _HardwareRev = GetHardwareRev(CType(_Connection, UDPConnection))
                End If
            End If
            Return _HardwareRev
        End Get
    End Property
    ''' <summary>
    ''' The storage, trigger and timed-storage properties from here on only hold values for other
    ''' code; nothing in this class sends them to the device or reads them back from it.
    ''' </summary>
    Public Property FileFormat As WindowsApplication1.Pribero.Storage.FileFormat Implements WindowsApplication1.Pribero.Storage.IStorage.FileFormat
        Get
            Return _fileFormat
        End Get
        Set(value As WindowsApplication1.Pribero.Storage.FileFormat)
            _fileFormat = value
        End Set
    End Property
    Public Property FileSize As Long Implements WindowsApplication1.Pribero.Storage.IStorage.FileSize
        Get
            Return _fileSize
        End Get
        Set(value As Long)
            _fileSize = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as Integer although the interface uses Long; CInt throws OverflowException for a
    ''' value outside the Integer range.
    ''' </summary>
    Public Property HeaderSize As Long Implements WindowsApplication1.Pribero.Storage.IStorage.HeaderSize
        Get
            Return _headerSize
        End Get
        Set(value As Long)
            _headerSize = CInt(value)
        End Set
    End Property
    Public Property RecordingLength As Long Implements WindowsApplication1.Pribero.Storage.IStorage.RecordingLength
        Get
            Return _recordingLength
        End Get
        Set(value As Long)
            _recordingLength = value
        End Set
    End Property
    ''' <summary>
    ''' FindClosestInterval reads myHeader.FileStorageMode, not this property, when it decides
    ''' whether SAF handling applies.
    ''' </summary>
    Public Property RecordingMode As WindowsApplication1.Pribero.Storage.RecordingMode Implements WindowsApplication1.Pribero.Storage.IStorage.RecordingMode
        Get
            Return _recordingMode
        End Get
        Set(value As WindowsApplication1.Pribero.Storage.RecordingMode)
            _recordingMode = value
        End Set
    End Property
    ''' <summary>
    ''' Trigger enable is an Integer rather than a Boolean, matching ITrigger.
    ''' </summary>
    Public Property Enabled As Integer Implements WindowsApplication1.Pribero.Trigger.ITrigger.Enabled
        Get
            Return _triggerEnabled
        End Get
        Set(value As Integer)
            _triggerEnabled = value
        End Set
    End Property
    Public Property ChannelNumber As Integer Implements WindowsApplication1.Pribero.Trigger.ITrigger.ChannelNumber
        Get
            Return _triggerChannel
        End Get
        Set(value As Integer)
            _triggerChannel = value
        End Set
    End Property
    Public Property ChannelIndex As Integer Implements WindowsApplication1.Pribero.Trigger.ITrigger.ChannelIndex
        Get
            Return _triggerIndex
        End Get
        Set(value As Integer)
            _triggerIndex = value
        End Set
    End Property
    Public Property HysteresisValue As Double Implements WindowsApplication1.Pribero.Trigger.ITrigger.HysteresisValue
        Get
            Return _triggerHysteresis
        End Get
        Set(value As Double)
            _triggerHysteresis = value
        End Set
    End Property
    Public Property Level As Double Implements WindowsApplication1.Pribero.Trigger.ITrigger.Level
        Get
            Return _triggerLevel
        End Get
        Set(value As Double)
            _triggerLevel = value
        End Set
    End Property
    Public Property PostTriggerLength As UInteger Implements WindowsApplication1.Pribero.Trigger.ITrigger.PostTriggerLength
        Get
            Return _postTriggerLength
        End Get
        Set(value As UInteger)
            _postTriggerLength = value
        End Set
    End Property
    Public Property PreTriggerLength As UInteger Implements WindowsApplication1.Pribero.Trigger.ITrigger.PreTriggerLength
        Get
            Return _preTriggerLength
        End Get
        Set(value As UInteger)
            _preTriggerLength = value
        End Set
    End Property
    Public Property ReArm As Boolean Implements WindowsApplication1.Pribero.Trigger.ITrigger.ReArm
        Get
            Return _triggerReArm
        End Get
        Set(value As Boolean)
            _triggerReArm = value
        End Set
    End Property
    Public Property Slope As Integer Implements WindowsApplication1.Pribero.Trigger.ITrigger.Slope
        Get
            Return _TriggerSlope
        End Get
        Set(value As Integer)
            _TriggerSlope = value
        End Set
    End Property
    Public Property Units As String Implements WindowsApplication1.Pribero.Trigger.ITrigger.Units
        Get
            Return _triggerUnits
        End Get
        Set(value As String)
            _triggerUnits = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the list itself, so callers see the values the constructor copied and any edits they
    ''' make are kept.
    ''' </summary>
    Public ReadOnly Property PossibleHysteresisValues As List(Of Double) Implements WindowsApplication1.Pribero.Trigger.ITrigger.PossibleHysteresisValues
        Get
            Return _possibleHysteresisValues
        End Get
    End Property
    Public Property RemoteStorageEnabled As Integer Implements WindowsApplication1.Pribero.Storage.IStorage.RemoteStorageEnabled
        Get
            Return _remoteStorageEnabled
        End Get
        Set(value As Integer)
            _remoteStorageEnabled = value
        End Set
    End Property
    Public Property RemoteStorageLevel As Integer Implements WindowsApplication1.Pribero.Storage.IStorage.RemoteStorageLevel
        Get
            Return _remoteStorageLevel
        End Get
        Set(value As Integer)
            _remoteStorageLevel = value
        End Set
    End Property
    Public Property VeiwerAvailable As Boolean Implements WindowsApplication1.Pribero.Storage.IStorage.VeiwerAvailable
        Get
            Return _viewerAvailable
        End Get
        Set(value As Boolean)
            _viewerAvailable = value
        End Set
    End Property
    ''' <summary>
    ''' Relies on the constructor order that puts the frequency channel at list position 9. Channels
    ''' builds a fresh copy of the list on each read, but the channel objects in it are shared, so
    ''' Enabled reflects the live channel.
    ''' </summary>
    Public ReadOnly Property MaxThroughput As Double Implements WindowsApplication1.Pribero.Storage.IStorage.MaxThroughput
        Get
            If Me.Channels(9).Enabled Then
                Return MAX_THROUGHPUT_WITH_RATE
            Else
                Return MAX_THROUGHPUT
            End If
        End Get
    End Property
    ''' <summary>
    ''' Start and end default to the construction time; nothing here checks that the end follows the
    ''' start.
    ''' </summary>
    Public Property StartDateTime As DateTime Implements WindowsApplication1.Pribero.Storage.ITimedStorage.StartDateTime
        Get
            Return _startDateTime
        End Get
        Set(value As DateTime)
            _startDateTime = value
        End Set
    End Property
    Public Property endDateTime As DateTime Implements WindowsApplication1.Pribero.Storage.ITimedStorage.endDateTime
        Get
            Return _endDateTime
        End Get
        Set(value As DateTime)
            _endDateTime = value
        End Set
    End Property
    Public Property DailyRecordFlag As Boolean Implements WindowsApplication1.Pribero.Storage.ITimedStorage.DailyRecordFlag
        Get
            Return _dailyRecordFlag
        End Get
        Set(value As Boolean)
            _dailyRecordFlag = value
        End Set
    End Property
    Public Property TimedStorageFlag As Boolean Implements WindowsApplication1.Pribero.Storage.ITimedStorage.TimedStorageFlag
        Get
            Return _timedStorageFlag
        End Get
        Set(value As Boolean)
            _timedStorageFlag = value
        End Set
    End Property
    Public Property UTCFlag As Boolean Implements WindowsApplication1.Pribero.Storage.ITimedStorage.UTCFlag
        Get
            Return _UTCFlag
        End Get
        Set(value As Boolean)
            _UTCFlag = value
        End Set
    End Property
    ''' <summary>
    ''' Read-only mirror of _UTCSupportFlag; it changes only when LocaltimeSupported is read.
    ''' </summary>
    Public ReadOnly Property UTCSupportFlag As Boolean Implements WindowsApplication1.Pribero.Storage.ITimedStorage.UTCSupportFlag
        Get
            Return _UTCSupportFlag
        End Get
    End Property
    Public Property RecordOnPowerUp As Boolean Implements WindowsApplication1.Pribero.Storage.IStorage.RecordOnPowerUp
        Get
            Return _recordOnPowerUpFlag
        End Get
        Set(value As Boolean)
            _recordOnPowerUpFlag = value
        End Set
    End Property
    Public ReadOnly Property LocaltimeSupported As Boolean Implements WindowsApplication1.Pribero.Storage.IStorage.LocaltimeSupported
        Get
            ' FirmwareRev text is compared as a number. Both it and CDbl use the current culture,
            ' so the decimal separator matches. An empty revision counts as not supported.
            If FirmwareRev <> "" AndAlso CDbl(FirmwareRev) >= FIRMWARE_REV_UTC_SUPPORTED Then
                _UTCSupportFlag = True
            Else
                _UTCSupportFlag = False
            End If
            Return _UTCSupportFlag
        End Get
    End Property
#End Region 'properties
#Region "channels"
    ''' <summary>
    ''' Field initializers run before a constructor body, so this list and HYSTERESIS_VALUES below
    ''' already exist when the constructors add to them.
    ''' </summary>
    Private _Channels As New List(Of WindowsApplication1.Pribero.Channels.IChannel)
    ''' <summary>
    ''' Sixteen entries keyed 0 to 15. Only the values are used, copied as Doubles into
    ''' _possibleHysteresisValues by each constructor.
    ''' </summary>
    Private HYSTERESIS_VALUES As New Dictionary(Of Integer, Integer) From {{0, 0}, {1, 16}, {2, 32}, {3, 48}, {4, 64}, {5, 96}, {6, 144}, {7, 208}, {8, 304}, {9, 448}, {10, 640}, {11, 928}, {12, 1344}, {13, 1592}, {14, 2816}, {15, 4080}}
    ''' <summary>
    ''' Returns a new list holding the same channel objects. Adding to or removing from the returned
    ''' list does not change the device, but setting Enabled or any other property on a channel in
    ''' it does.
    ''' </summary>
    Public ReadOnly Property Channels As List(Of WindowsApplication1.Pribero.Channels.IChannel) Implements WindowsApplication1.Pribero.Devices.IDevice.Channels
        Get
            Return New List(Of WindowsApplication1.Pribero.Channels.IChannel)(_Channels)
        End Get
    End Property
    ''' <summary>
    ''' Analog voltage input with a single -10 to 10 V range. Besides the IChannel and IIn members
    ''' it carries sensor scaling through ISensor and the IWelrovanChannel fields, which the
    ''' constructors and Initialize derive from the input range.
    ''' </summary>
    Private Class DI2108AnalogIn
        Implements WindowsApplication1.Pribero.Channels.IChannel
        Implements WindowsApplication1.Pribero.Channels.IAnalogVoltage
        Implements WindowsApplication1.Pribero.Channels.IIn
        Implements WindowsApplication1.Pribero.Channels.ISensor
        Implements WindowsApplication1.Pribero.IWelrovanChannel
        Private _number As Integer
        ''' <summary>
        ''' Raw data range of a signed 16-bit sample, -32768 to 32767.
        ''' </summary>
        Private _dataRange As New Range(Of Double)(-32768, 32767)
        Private _enabled As Boolean = False
        Private _oversamplingFactor As Double = 0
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
        ''' Keys 8, 0, 1 and 2. ElementAt(1) in the constructors and Initialize picks the default
        ''' method as the second pair the dictionary enumerates.
        ''' </summary>
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}} 'these need to be ranked 'presampled last point average max min 
        Private _units As String = "Volts"
        Private _m As Double = 1
        Private _b As Double = 0
        Private _changedFlag As Boolean = False
#Region "AnalogInChanscan4"
        Private _windowSlope As Single = 1
        Private _windowOffset As Single = 0
        ''' <summary>
        ''' Overwritten in the constructors from the input range; 20 / 2^14 = 0.001220703125 is the
        ''' same value the -10 to 10 V range gives.
        ''' </summary>
        Private _euSlope As Double = 20 / 2 ^ 14
        Private _euOffset As Double = 0
        Private _engineeringUnits As String = "Volts"
        Private _physicalChannel As Integer = 1
        Private _mvFullScaleIndex As Integer = 1
        Private _gainIndex As Integer = &H0
        Private _acquisitionMode As Integer = 1
        Private _thermocoupleIndex As Integer = &H0
#End Region 'AnalogInChanscan4
        Private _inputRangeIndex As Integer = 0
        ''' <summary>
        ''' One gain code per entry of _possibleInputRanges, matched by position; with only code 0
        ''' and one range, every gain maps to range 0.
        ''' </summary>
        Private _possibleGainIndexes As New List(Of Integer) From {&H0}

        ''' <summary>
        ''' Sets the channel number, the single -10 to 10 V range and the IWelrovanChannel defaults,
        ''' with the physical channel equal to the number.
        ''' </summary>
        Public Sub New(ByVal number As Integer)
            Me._number = number
            _possibleInputRanges.Add(New Range(Of Double)(-10, 10))
            _supportedTypes.Add(GetType(DI2108AnalogIn))
            Me._oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1
            _windowOffset = 0
            ' For -10 to 10 V the slope is 20 / 16384 = 0.001220703125 and the offset 0 / 32768 =
            ' 0. The same two formulas give the slopes and offsets of the other channel classes.
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / ((2 ^ 14))
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "Volts"
            _physicalChannel = number
            _mvFullScaleIndex = 1
            _gainIndex = &H0
            _acquisitionMode = 0
            _thermocoupleIndex = 0
        End Sub
        ''' <summary>
        ''' Number reads _number, which is still 0 here, so this constructor yields channel 0 with
        ''' physical channel 0.
        ''' </summary>
        Public Sub New()
            Me._number = Number
            _possibleInputRanges.Add(New Range(Of Double)(-10, 10))
            _supportedTypes.Add(GetType(DI2108AnalogIn))
            Me._oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / ((2 ^ 14))
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "Volts"
            _physicalChannel = Number
            _mvFullScaleIndex = 1
            _gainIndex = &H0
            _acquisitionMode = 0
            _thermocoupleIndex = 0
        End Sub
        ''' <summary>
        ''' Restores the defaults the constructor set and, unlike the other channel classes, also
        ''' resets the sensor input and output ranges to the input range. Returns 0 on success, or
        ''' -1 after logging an exception.
        ''' </summary>
        Public Function Initialize() As Integer Implements WindowsApplication1.Pribero.Channels.IChannel.Initialize
            Dim status As Integer = 0 'no errors
            Try
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / ((2 ^ 14))
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
                _engineeringUnits = "Volts"
                _physicalChannel = Number
                _mvFullScaleIndex = 1
                _gainIndex = &H0
                _acquisitionMode = 0
                _thermocoupleIndex = 0
                _sensorInputRange.Maximum = _inputRange.Maximum
                _sensorInputRange.Minimum = _inputRange.Minimum
                _sensorOutputRange.Maximum = _inputRange.Maximum
                _sensorOutputRange.Minimum = _inputRange.Minimum
            Catch ex As Exception
                status = -1
                ' Failures go to the shared log through logText and SaveToLogFile; the caller sees
                ' only the -1.
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return status
        End Function

        Public ReadOnly Property DataRange() As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IChannel.DataRange
            Get
                Return _dataRange
            End Get
        End Property
        Public Property Enabled() As Boolean Implements WindowsApplication1.Pribero.Channels.IChannel.Enabled
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value
            End Set
        End Property
        Public ReadOnly Property Number() As Integer Implements WindowsApplication1.Pribero.Channels.IChannel.Number
            Get
                Return _number
            End Get
        End Property
        Public Property OversamplingFactor() As Double Implements WindowsApplication1.Pribero.Channels.IChannel.OversamplingFactor
            Get
                Return _oversamplingFactor
            End Get
            Set(ByVal value As Double)
                _oversamplingFactor = value
            End Set
        End Property
        Public Property OversamplingMethod() As System.Collections.Generic.KeyValuePair(Of Integer, String) Implements WindowsApplication1.Pribero.Channels.IChannel.OversamplingMethod
            Get
                Return _oversamplingMethod
            End Get
            Set(ByVal value As System.Collections.Generic.KeyValuePair(Of Integer, String))
                _oversamplingMethod = value
            End Set
        End Property
        Public Property Annotation() As String Implements WindowsApplication1.Pribero.Channels.IChannel.Annotation
            Get
                Return _annotation
            End Get
            Set(ByVal value As String)
                _annotation = value
            End Set
        End Property
        Public Property Units() As String Implements WindowsApplication1.Pribero.Channels.IChannel.Units
            Get
                Return _units
            End Get
            Set(ByVal value As String)
                ' Units longer than five characters are cut to the first five, so "Millivolts"
                ' becomes "Milli"; shorter text is kept without padding, unlike engineeringUnits.
                If value.Count > 5 Then
                    Dim tmpString As String = value.Substring(0, 5)
                    _units = tmpString
                Else
                    _units = value
                End If
            End Set
        End Property
        Public ReadOnly Property SupportedTypes() As System.Collections.Generic.List(Of System.Type) Implements WindowsApplication1.Pribero.Channels.IChannel.SupportedTypes
            Get
                Dim returnList As New List(Of Type)(_supportedTypes)
                Return returnList
            End Get
        End Property
        ''' <summary>
        ''' CInt(True) is -1 in Visual Basic, so an available channel reports -1 and an unavailable
        ''' one 0.
        ''' </summary>
        Public ReadOnly Property Available() As Integer Implements WindowsApplication1.Pribero.Channels.IIn.Available
            Get
                Return CInt(_available)
            End Get
        End Property
        ''' <summary>
        ''' Accepts only 0 to Count - 1 of PossibleInputRanges, which with one range means only 0;
        ''' other values are ignored without error.
        ''' </summary>
        Public Property InputRangeIndex() As Integer Implements WindowsApplication1.Pribero.Channels.IIn.InputRangeIndex
            Get
                Return _inputRangeIndex
            End Get
            Set(ByVal value As Integer)
                If value >= 0 And value < Me.PossibleInputRanges.Count Then
                    _inputRangeIndex = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' The getter first copies the bounds for _inputRangeIndex into _inputRange, so the
        ''' returned object follows the selected range. Assigning a range has no effect.
        ''' </summary>
        Public Property InputRange() As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IIn.InputRange
            Get
                _inputRange.Maximum = Me.PossibleInputRanges.Item(_inputRangeIndex).Maximum
                _inputRange.Minimum = Me.PossibleInputRanges.Item(_inputRangeIndex).Minimum
                Return _inputRange
            End Get
            Set(ByVal value As Range(Of Double))
            End Set
        End Property
        Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements WindowsApplication1.Pribero.Channels.IIn.PossibleInputRanges
            Get
                Return _possibleInputRanges
            End Get
        End Property
        Public ReadOnly Property PossibleReportingMethods() As System.Collections.Generic.Dictionary(Of Integer, String) Implements WindowsApplication1.Pribero.Channels.IIn.PossibleReportingMethods
            Get
                Return _possibleOversamplingModes
            End Get
        End Property
#Region "interfaceProperties"
        ''' <summary>
        ''' The sensor range setters copy the bounds into the existing objects instead of keeping
        ''' the caller's Range, so later changes to that Range do not reach the channel.
        ''' </summary>
        Public Property SensorInputRange() As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.ISensor.SensorInputRange
            Get
                Return _sensorInputRange
            End Get
            Set(ByVal value As Range(Of Double))
                _sensorInputRange.Maximum = value.Maximum
                _sensorInputRange.Minimum = value.Minimum
            End Set
        End Property
        Public Property SensorOutputRange() As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.ISensor.SensorOutputRange
            Get
                Return _sensorOutputRange
            End Get
            Set(ByVal value As Range(Of Double))
                _sensorOutputRange.Maximum = value.Maximum
                _sensorOutputRange.Minimum = value.Minimum
            End Set
        End Property
        Public Property SensorOutputUnits() As String Implements WindowsApplication1.Pribero.Channels.ISensor.SensorOutputUnits
            Get
                Return _sensorOutputUnits
            End Get
            Set(ByVal value As String)
                _sensorOutputUnits = value
            End Set
        End Property
        Public Property SensorUnits() As String Implements WindowsApplication1.Pribero.Channels.ISensor.SensorUnits
            Get
                Return _sensorInputUnits
            End Get
            Set(ByVal value As String)
                _sensorInputUnits = value
            End Set
        End Property
        Public Property m() As Double Implements WindowsApplication1.Pribero.Channels.ISensor.m
            Get
                Return _m
            End Get
            Set(ByVal value As Double)
                _m = value
            End Set
        End Property
        Public Property b() As Double Implements WindowsApplication1.Pribero.Channels.ISensor.b
            Get
                Return _b
            End Get
            Set(ByVal value As Double)
                _b = value
            End Set
        End Property
        Public Property changedFlag() As Boolean Implements WindowsApplication1.Pribero.IWelrovanChannel.changedFlag
            Get
                Return _changedFlag
            End Get
            Set(ByVal value As Boolean)
                _changedFlag = value
            End Set
        End Property
        ''' <summary>
        ''' The setter masks the value with &amp;HFF; reading it back converts with CByte.
        ''' </summary>
        Public Property acquisitionMode() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.acquisitionMode
            Get
                Return CByte(_acquisitionMode)
            End Get
            Set(ByVal value As Byte)
                _acquisitionMode = value And &HFF
            End Set
        End Property
        ''' <summary>
        ''' Returns the gain code for the selected range, not _gainIndex; the setter below is what
        ''' moves _inputRangeIndex.
        ''' </summary>
        Public Property gGainIndex() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.gGainIndex
            Get
                Return CByte(Me._possibleGainIndexes(_inputRangeIndex))
            End Get
            Set(ByVal value As Byte)
                Dim index As Integer = 0
                _gainIndex = value And &HFFFF
                For index = 0 To Me._possibleGainIndexes.Count - 1
                    If _gainIndex = _possibleGainIndexes(index) Then
                        Exit For
                    End If
                Next
                ' When no entry matches, the loop leaves index equal to Count, one past the last
                ' range, so it falls back to 0. With only gain 0 listed, any gain selects range 0.
                If index >= Me._possibleGainIndexes.Count Then index = 0
                _inputRangeIndex = index
                ' The InputRange getter already copies the selected range into _inputRange; these
                ' two assignments write the same bounds onto that returned object.
                Me.InputRange.Minimum = Me.PossibleInputRanges(_inputRangeIndex).Minimum
                Me.InputRange.Maximum = Me.PossibleInputRanges(_inputRangeIndex).Maximum
            End Set
        End Property
        Public Property engineeringUnits() As String Implements WindowsApplication1.Pribero.IWelrovanChannel.engineeringUnits
            Get
                Return _engineeringUnits
            End Get
            Set(ByVal value As String)
                ' Pads or cuts to exactly five characters: "mV" becomes "mV" plus three spaces,
                ' "Counts" becomes "Count", and an empty string becomes five spaces. Nothing
                ' throws NullReferenceException at .Length.
                If value.Length > 5 Then
                    _engineeringUnits = value.Substring(0, 5)
                ElseIf value.Length < 1 Then
                    _engineeringUnits = Space(5)
                Else
                    _engineeringUnits = value + Space(5 - value.Length)
                End If
            End Set
        End Property
        Public Property euOffset() As Double Implements WindowsApplication1.Pribero.IWelrovanChannel.euOffset
            Get
                Return _euOffset
            End Get
            Set(ByVal value As Double)
                _euOffset = value
            End Set
        End Property
        Public Property euSlope() As Double Implements WindowsApplication1.Pribero.IWelrovanChannel.euSlope
            Get
                Return _euSlope
            End Get
            Set(ByVal value As Double)
                _euSlope = value
            End Set
        End Property
        ''' <summary>
        ''' Stored as an index and returned through CByte.
        ''' </summary>
        Public Property mvFullScale() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.mvFullScale
            Get
                Return CByte(_mvFullScaleIndex)
            End Get
            Set(ByVal value As Byte)
                _mvFullScaleIndex = value And &HFF
            End Set
        End Property
        Public Property physicalChannel() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.physicalChannel
            Get
                Return CByte(_physicalChannel)
            End Get
            Set(ByVal value As Byte)
                _physicalChannel = value And 255
            End Set
        End Property
        Public Property thermocoupleType() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.thermocoupleType
            Get
                Return CByte(_thermocoupleIndex)
            End Get
            Set(ByVal value As Byte)
                _thermocoupleIndex = value And &HFF
            End Set
        End Property
        Public Property windowOFfset() As Single Implements WindowsApplication1.Pribero.IWelrovanChannel.windowOFfset
            Get
                Return _windowOffset
            End Get
            Set(ByVal value As Single)
                _windowOffset = value
            End Set
        End Property
        Public Property windowSlope() As Single Implements WindowsApplication1.Pribero.IWelrovanChannel.windowSlope
            Get
                Return _windowSlope
            End Get
            Set(ByVal value As Single)
                _windowSlope = value
            End Set
        End Property
        ''' <summary>
        ''' Always False; the setter ignores its value.
        ''' </summary>
        Public Property useNewRangeFlag As Boolean Implements WindowsApplication1.Pribero.IWelrovanChannel.useNewRangeFlag
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property
        Public Property useNewGainFlag As Boolean Implements WindowsApplication1.Pribero.IWelrovanChannel.useNewGainFlag
            Get
                Return False
            End Get
            Set(value As Boolean)
            End Set
        End Property
#End Region 'interfaceProperties
#Region "interfaceSpecificFunctions"
        ''' <summary>
        ''' Always False; assignments are ignored.
        ''' </summary>
        Public Property unipolarFlag As Boolean Implements WindowsApplication1.Pribero.Channels.IAnalogVoltage.unipolarFlag
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property
#End Region
    End Class
    ''' <summary>
    ''' Digital input channel covering ports 0 to 6. Its range index, acquisition mode and units are
    ''' fixed: the Units, acquisitionMode and InputRangeIndex setters ignore their values.
    ''' </summary>
    Private Class DI2108DigitalIn
        Implements WindowsApplication1.Pribero.Channels.IChannel
        Implements WindowsApplication1.Pribero.Channels.IDigital
        Implements WindowsApplication1.Pribero.Channels.IIn
        Implements WindowsApplication1.Pribero.IWelrovanChannel

        Private _number As Integer
        Private _priberoRange As New Range(Of Double)(-32768, 32767)
        Private _enabled As Boolean = False
        Private _oversamplingFactor As Double = 0
        Private _oversamplingMethod As KeyValuePair(Of Integer, String)
        Private _sampleRate As Double = 1
        Private _supportedTypes As New List(Of Type)
        Private _available As Boolean = True
        ''' <summary>
        ''' Range of -128 to 128, from which the constructors derive the scaling below.
        ''' </summary>
        Private _inputRange As New Range(Of Double)(-128, 128)
        Private _possibleInputRanges As New List(Of Range(Of Double))
        Private _iODirection As Integer = 0
        Private _annotation As String = " "
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
        Private _units As String = "LSB  "
        ''' <summary>
        ''' Ports 0 to 6, the same span as _digitalChannelsRange in the device.
        ''' </summary>
        Private _ports As New Range(Of Integer)(0, 6)
        Private _changedFlag As Boolean = False
#Region "AnalogInChanscan4"
        Private _windowSlope As Single = 1
        Private _windowOffset As Single = 0
        Private _euSlope As Double = 20 / 2 ^ 14
        Private _euOffset As Double = 0
        Private _engineeringUnits As String = "LSB  "
        ''' <summary>
        ''' The default 9 is replaced by the channel number in the numbered constructor, 8 as the
        ''' device builds it, and by 0 in the parameterless one.
        ''' </summary>
        Private _physicalChannel As Integer = 9
        Private _mvFullScaleIndex As Integer = &H0
        Private _gainIndex As Integer = &H0
        ''' <summary>
        ''' Fixed acquisition mode; the constructors and Initialize set the same value again and the
        ''' acquisitionMode setter cannot change it.
        ''' </summary>
        Private _acquisitionMode As Integer = &H28
        Private _thermocoupleIndex As Integer = &H0
#End Region 'AnalogInChanscan4

        ''' <summary>
        ''' For -128 to 128 the slope is 256 / 16384 = 0.015625 and the offset 0 / 32768 = 0.
        ''' </summary>
        Public Sub New(ByVal number As Integer)
            Me._number = number
            _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
            _supportedTypes.Add(GetType(DI2108DigitalIn))
            Me._iODirection = 0
            Me._oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / ((2 ^ 14))
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "LSB  "
            _physicalChannel = number
            _mvFullScaleIndex = &H0
            _gainIndex = &H0
            _acquisitionMode = &H28
            _thermocoupleIndex = &H0
        End Sub
        ''' <summary>
        ''' _number is never set here, so Number and the physical channel are both 0.
        ''' </summary>
        Public Sub New()
            _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
            _supportedTypes.Add(GetType(DI2108DigitalIn))
            Me._iODirection = 0
            Me._oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / ((2 ^ 14))
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "LSB  "
            _physicalChannel = Number
            _mvFullScaleIndex = &H0
            _gainIndex = &H0
            _acquisitionMode = &H28
            _thermocoupleIndex = &H0
        End Sub
        ''' <summary>
        ''' Resets the same defaults the constructors set; returns 0, or -1 after logging an
        ''' exception.
        ''' </summary>
        Public Function Initialize() As Integer Implements WindowsApplication1.Pribero.Channels.IChannel.Initialize
            Dim status As Integer = 0 'no errors
            Try
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / ((2 ^ 14))
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
                _engineeringUnits = "LSB  "
                _physicalChannel = Number
                _mvFullScaleIndex = &H0
                _gainIndex = &H0
                _acquisitionMode = &H28
                _thermocoupleIndex = &H0
            Catch ex As Exception
                status = -1
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return status
        End Function

        Public ReadOnly Property DataRange() As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IChannel.DataRange
            Get
                Return _priberoRange
            End Get
        End Property
        Public Property Enabled() As Boolean Implements WindowsApplication1.Pribero.Channels.IChannel.Enabled
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value
            End Set
        End Property
        Public ReadOnly Property Number() As Integer Implements WindowsApplication1.Pribero.Channels.IChannel.Number
            Get
                Return _number
            End Get
        End Property
        Public Property OversamplingFactor() As Double Implements WindowsApplication1.Pribero.Channels.IChannel.OversamplingFactor
            Get
                Return _oversamplingFactor
            End Get
            Set(ByVal value As Double)
                _oversamplingFactor = value
            End Set
        End Property
        Public Property OversamplingMethod() As System.Collections.Generic.KeyValuePair(Of Integer, String) Implements WindowsApplication1.Pribero.Channels.IChannel.OversamplingMethod
            Get
                Return _oversamplingMethod
            End Get
            Set(ByVal value As System.Collections.Generic.KeyValuePair(Of Integer, String))
                _oversamplingMethod = value
            End Set
        End Property
        Public Property Annotation() As String Implements WindowsApplication1.Pribero.Channels.IChannel.Annotation
            Get
                Return _annotation
            End Get
            Set(ByVal value As String)
                _annotation = value
            End Set
        End Property

        ''' <summary>
        ''' Units stay "LSB" padded to five characters; assignments are ignored.
        ''' </summary>
        Public Property Units() As String Implements WindowsApplication1.Pribero.Channels.IChannel.Units
            Get
                Return _units
            End Get
            Set(ByVal value As String)

            End Set
        End Property
        Public ReadOnly Property SupportedTypes() As System.Collections.Generic.List(Of System.Type) Implements WindowsApplication1.Pribero.Channels.IChannel.SupportedTypes
            Get
                Dim returnList As New List(Of Type)(_supportedTypes)
                Return returnList
            End Get
        End Property
        Public Property Direction() As Integer Implements WindowsApplication1.Pribero.Channels.IDigital.Direction
            Get
                Return Me._iODirection
            End Get
            Set(ByVal value As Integer)
                _iODirection = value
            End Set
        End Property
        Public ReadOnly Property Available() As Integer Implements WindowsApplication1.Pribero.Channels.IIn.Available
            Get
                Return CInt(_available)
            End Get
        End Property
        ''' <summary>
        ''' Always 0, since only one range exists; assignments are ignored.
        ''' </summary>
        Public Property InputRangeIndex() As Integer Implements WindowsApplication1.Pribero.Channels.IIn.InputRangeIndex
            Get
                Return 0
            End Get
            Set(ByVal value As Integer)

            End Set
        End Property
        ''' <summary>
        ''' Unlike the analog channel, this setter copies the new bounds into _inputRange.
        ''' </summary>
        Public Property InputRange() As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IIn.InputRange
            Get
                Return _inputRange
            End Get
            Set(ByVal value As Range(Of Double))
                _inputRange.Maximum = value.Maximum
                _inputRange.Minimum = value.Minimum
            End Set
        End Property
        Public Property Ports() As Range(Of Integer) Implements WindowsApplication1.Pribero.Channels.IDigital.Ports
            Get
                Return _ports
            End Get
            Set(ByVal value As Range(Of Integer))
                _ports = value
            End Set
        End Property
        Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements WindowsApplication1.Pribero.Channels.IIn.PossibleInputRanges
            Get
                Return _possibleInputRanges
            End Get
        End Property
        Public ReadOnly Property PossibleReportingMethods() As System.Collections.Generic.Dictionary(Of Integer, String) Implements WindowsApplication1.Pribero.Channels.IIn.PossibleReportingMethods
            Get
                Return _possibleOversamplingModes
            End Get
        End Property
        Public Property changedFlag() As Boolean Implements WindowsApplication1.Pribero.IWelrovanChannel.changedFlag
            Get
                Return _changedFlag
            End Get
            Set(ByVal value As Boolean)
                _changedFlag = value
            End Set
        End Property
        ''' <summary>
        ''' Fixed by the constructors and Initialize; the setter ignores its value.
        ''' </summary>
        Public Property acquisitionMode() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.acquisitionMode
            Get
                Return CByte(_acquisitionMode)
            End Get
            Set(ByVal value As Byte)
            End Set
        End Property
        ''' <summary>
        ''' Stores any code masked to 16 bits; the getter returns it through CByte.
        ''' </summary>
        Public Property gGainIndex() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.gGainIndex
            Get
                Return CByte(_gainIndex)
            End Get
            Set(ByVal value As Byte)
                _gainIndex = value And &HFFFF
            End Set
        End Property
        ''' <summary>
        ''' Same five-character padding rule as the analog channel.
        ''' </summary>
        Public Property engineeringUnits() As String Implements WindowsApplication1.Pribero.IWelrovanChannel.engineeringUnits
            Get
                Return _engineeringUnits
            End Get
            Set(ByVal value As String)
                If value.Length > 5 Then
                    _engineeringUnits = value.Substring(0, 5)
                ElseIf value.Length < 1 Then
                    _engineeringUnits = Space(5)
                Else
                    _engineeringUnits = value + Space(5 - value.Length)
                End If
            End Set
        End Property
        Public Property euOffset() As Double Implements WindowsApplication1.Pribero.IWelrovanChannel.euOffset
            Get
                Return _euOffset
            End Get
            Set(ByVal value As Double)
                _euOffset = value
            End Set
        End Property
        Public Property euSlope() As Double Implements WindowsApplication1.Pribero.IWelrovanChannel.euSlope
            Get
                Return _euSlope
            End Get
            Set(ByVal value As Double)
                _euSlope = value
            End Set
        End Property
        Public Property mvFullScale() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.mvFullScale
            Get
                Return CByte(_mvFullScaleIndex)
            End Get
            Set(ByVal value As Byte)
                _mvFullScaleIndex = value And &HFF
            End Set
        End Property
        Public Property physicalChannel() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.physicalChannel
            Get
                Return CByte(_physicalChannel)
            End Get
            Set(ByVal value As Byte)
                _physicalChannel = value And &HFF
            End Set
        End Property
        Public Property thermocoupleType() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.thermocoupleType
            Get
                Return CByte(_thermocoupleIndex)
            End Get
            Set(ByVal value As Byte)
                _thermocoupleIndex = value And &HFF
            End Set
        End Property
        Public Property windowOFfset() As Single Implements WindowsApplication1.Pribero.IWelrovanChannel.windowOFfset
            Get
                Return _windowOffset
            End Get
            Set(ByVal value As Single)
                _windowOffset = value
            End Set
        End Property
        Public Property windowSlope() As Single Implements WindowsApplication1.Pribero.IWelrovanChannel.windowSlope
            Get
                Return _windowSlope
            End Get
            Set(ByVal value As Single)
                _windowSlope = value
            End Set
        End Property
        Public Property useNewRangeFlag As Boolean Implements WindowsApplication1.Pribero.IWelrovanChannel.useNewRangeFlag
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property
        Public Property useNewGainFlag As Boolean Implements WindowsApplication1.Pribero.IWelrovanChannel.useNewGainFlag
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

    End Class
    ''' <summary>
    ''' Counter input channel on port 3 with a fixed 0 to 65536 range. Gain code &amp;H10 and
    ''' acquisition mode &amp;H66 are fixed, and the setters for them and for Units, Direction,
    ''' InputRange and InputRangeIndex ignore their values.
    ''' </summary>
    Private Class DI2108CounterIn
        Implements WindowsApplication1.Pribero.Channels.IChannel
        Implements WindowsApplication1.Pribero.Channels.IDigital
        Implements WindowsApplication1.Pribero.Channels.IIn
        Implements WindowsApplication1.Pribero.Channels.ICounter
        Implements WindowsApplication1.Pribero.IWelrovanChannel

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
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}} 'these need to be ranked 'presampled last point average max min 
        ''' <summary>
        ''' Four characters; engineeringUnits pads to five only when set through its setter, so the
        ''' initial value stays "Cnts" without padding.
        ''' </summary>
        Private _units As String = "Cnts"
        Private _ports As New Range(Of Integer)(3, 3)
        Private _changedFlag As Boolean = False
#Region "AnalogInChanscan4"
        Private _windowSlope As Single = 1
        Private _windowOffset As Single = 0
        Private _euSlope As Double = 20 / 2 ^ 14
        Private _euOffset As Double = 0
        Private _engineeringUnits As String = "Cnts"
        Private _physicalChannel As Integer = 1
        Private _mvFullScaleIndex As Integer = &H0
        Private _gainIndex As Integer = &H10
        Private _acquisitionMode As Integer = &H66
        Private _thermocoupleIndex As Integer = &H0
#End Region 'AnalogInChanscan4

        Public Sub New(ByVal number As Integer)
            Me._number = number
            _possibleInputRanges.Add(New Range(Of Double)(0, 65536))
            _supportedTypes.Add(GetType(DI2108CounterIn))
            Me._oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            Me._iODirection = 0
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1
            _windowOffset = 0
            ' For 0 to 65536 the slope is 65536 / 16384 = 4 and the offset 65536 / 32768 = 2.
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / ((2 ^ 14))
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "Cnts"
            _physicalChannel = number
            _mvFullScaleIndex = &H0
            _gainIndex = &H10
            _acquisitionMode = &H66
            _thermocoupleIndex = &H0
        End Sub
        ''' <summary>
        ''' _number stays 0 here, so Number and the physical channel are 0.
        ''' </summary>
        Public Sub New()
            _possibleInputRanges.Add(New Range(Of Double)(0, 65536))
            _supportedTypes.Add(GetType(DI2108CounterIn))
            Me._iODirection = 0
            Me._oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / ((2 ^ 14))
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "Cnts"
            _physicalChannel = Number
            _mvFullScaleIndex = &H0
            _gainIndex = &H10
            _acquisitionMode = &H66
            _thermocoupleIndex = &H0
        End Sub

        ''' <summary>
        ''' Restores the constructor defaults, including the fixed gain code and acquisition mode;
        ''' returns 0, or -1 after logging an exception.
        ''' </summary>
        Public Function Initialize() As Integer Implements WindowsApplication1.Pribero.Channels.IChannel.Initialize
            Dim status As Integer = 0 'no errors
            Try
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / ((2 ^ 14))
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
                _engineeringUnits = "Cnts"
                _physicalChannel = Number
                _mvFullScaleIndex = &H0
                _gainIndex = &H10
                _acquisitionMode = &H66
                _thermocoupleIndex = &H0
            Catch ex As Exception
                status = -1
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return status
        End Function

        Public ReadOnly Property DataRange() As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IChannel.DataRange
            Get
                Return _dataRange
            End Get
        End Property
        Public Property Enabled() As Boolean Implements WindowsApplication1.Pribero.Channels.IChannel.Enabled
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value
            End Set
        End Property
        Public ReadOnly Property Number() As Integer Implements WindowsApplication1.Pribero.Channels.IChannel.Number
            Get
                Return _number
            End Get
        End Property
        Public Property OversamplingFactor() As Double Implements WindowsApplication1.Pribero.Channels.IChannel.OversamplingFactor
            Get
                Return _oversamplingFactor
            End Get
            Set(ByVal value As Double)
                _oversamplingFactor = value
            End Set
        End Property
        Public Property OversamplingMethod() As System.Collections.Generic.KeyValuePair(Of Integer, String) Implements WindowsApplication1.Pribero.Channels.IChannel.OversamplingMethod
            Get
                Return _oversamplingMethod
            End Get
            Set(ByVal value As System.Collections.Generic.KeyValuePair(Of Integer, String))
                _oversamplingMethod = value
            End Set
        End Property
        Public Property Annotation() As String Implements WindowsApplication1.Pribero.Channels.IChannel.Annotation
            Get
                Return _annotation
            End Get
            Set(ByVal value As String)
                _annotation = value
            End Set
        End Property
        Public Property Units() As String Implements WindowsApplication1.Pribero.Channels.IChannel.Units
            Get
                Return _units
            End Get
            Set(ByVal value As String)

            End Set
        End Property
        Public ReadOnly Property SupportedTypes() As System.Collections.Generic.List(Of System.Type) Implements WindowsApplication1.Pribero.Channels.IChannel.SupportedTypes
            Get
                Dim returnList As New List(Of Type)(_supportedTypes)
                Return returnList
            End Get
        End Property
        ''' <summary>
        ''' Direction stays 0; assignments are ignored.
        ''' </summary>
        Public Property Direction() As Integer Implements WindowsApplication1.Pribero.Channels.IDigital.Direction
            Get
                Return _iODirection
            End Get
            Set(ByVal value As Integer)

            End Set
        End Property
        Public ReadOnly Property Available() As Integer Implements WindowsApplication1.Pribero.Channels.IIn.Available
            Get
                Return CInt(_available)
            End Get
        End Property
        Public Property InputRangeIndex() As Integer Implements WindowsApplication1.Pribero.Channels.IIn.InputRangeIndex
            Get
                Return 0
            End Get
            Set(ByVal value As Integer)

            End Set
        End Property
        Public Property InputRange() As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IIn.InputRange
            Get
                Return _inputRange
            End Get
            Set(ByVal value As Range(Of Double))

            End Set
        End Property
        Public Property Ports() As Range(Of Integer) Implements WindowsApplication1.Pribero.Channels.IDigital.Ports
            Get
                Return _ports
            End Get
            Set(ByVal value As Range(Of Integer))
                _ports = value
            End Set
        End Property
        Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements WindowsApplication1.Pribero.Channels.IIn.PossibleInputRanges
            Get
                Return _possibleInputRanges
            End Get
        End Property
        Public ReadOnly Property PossibleReportingMethods() As System.Collections.Generic.Dictionary(Of Integer, String) Implements WindowsApplication1.Pribero.Channels.IIn.PossibleReportingMethods
            Get
                Return _possibleOversamplingModes
            End Get
        End Property
        Public Sub Reset() Implements WindowsApplication1.Pribero.Channels.ICounter.Reset

        End Sub
#Region "interfaceProperties"
        Public Property changedFlag() As Boolean Implements WindowsApplication1.Pribero.IWelrovanChannel.changedFlag
            Get
                Return _changedFlag
            End Get
            Set(ByVal value As Boolean)
                _changedFlag = value
            End Set
        End Property
        Public Property acquisitionMode() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.acquisitionMode
            Get
                Return CByte(_acquisitionMode)
            End Get
            Set(ByVal value As Byte)
            End Set
        End Property
        Public Property gGainIndex() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.gGainIndex
            Get
                Return CByte(_gainIndex)
            End Get
            Set(ByVal value As Byte)
            End Set
        End Property
        ''' <summary>
        ''' Same five-character padding rule as the other channel classes.
        ''' </summary>
        Public Property engineeringUnits() As String Implements WindowsApplication1.Pribero.IWelrovanChannel.engineeringUnits
            Get
                Return _engineeringUnits
            End Get
            Set(ByVal value As String)
                If value.Length > 5 Then
                    _engineeringUnits = value.Substring(0, 5)
                ElseIf value.Length < 1 Then
                    _engineeringUnits = Space(5)
                Else
                    _engineeringUnits = value + Space(5 - value.Length)
                End If
            End Set
        End Property
        Public Property euOffset() As Double Implements WindowsApplication1.Pribero.IWelrovanChannel.euOffset
            Get
                Return _euOffset
            End Get
            Set(ByVal value As Double)
                _euOffset = value
            End Set
        End Property
        Public Property euSlope() As Double Implements WindowsApplication1.Pribero.IWelrovanChannel.euSlope
            Get
                Return _euSlope
            End Get
            Set(ByVal value As Double)
                _euSlope = value
            End Set
        End Property
        Public Property mvFullScale() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.mvFullScale
            Get
                Return CByte(_mvFullScaleIndex)
            End Get
            Set(ByVal value As Byte)
                _mvFullScaleIndex = value And &HFF
            End Set
        End Property
        Public Property physicalChannel() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.physicalChannel
            Get
                Return CByte(_physicalChannel)
            End Get
            Set(ByVal value As Byte)
                _physicalChannel = value And 255
            End Set
        End Property
        Public Property thermocoupleType() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.thermocoupleType
            Get
                Return CByte(_thermocoupleIndex)
            End Get
            Set(ByVal value As Byte)
                _thermocoupleIndex = value And &HFF
            End Set
        End Property
        Public Property windowOFfset() As Single Implements WindowsApplication1.Pribero.IWelrovanChannel.windowOFfset
            Get
                Return _windowOffset
            End Get
            Set(ByVal value As Single)
                _windowOffset = value
            End Set
        End Property
        Public Property windowSlope() As Single Implements WindowsApplication1.Pribero.IWelrovanChannel.windowSlope
            Get
                Return _windowSlope
            End Get
            Set(ByVal value As Single)
                _windowSlope = value
            End Set
        End Property
        Public Property useNewRangeFlag As Boolean Implements WindowsApplication1.Pribero.IWelrovanChannel.useNewRangeFlag
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property
        Public Property useNewGainFlag As Boolean Implements WindowsApplication1.Pribero.IWelrovanChannel.useNewGainFlag
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property
#End Region 'interfaceProperties
    End Class
    ''' <summary>
    ''' Frequency input on port 2 with ten selectable full-scale ranges from 10000 Hz down to 10 Hz.
    ''' Rate maps a rate in Hz to a gain code through _frequencyIndex, and gGainIndex maps a gain
    ''' code back to a range through _possibleGainIndexes.
    ''' </summary>
    Private Class DI2108FrequencyIn
        Implements WindowsApplication1.Pribero.Channels.IChannel
        Implements WindowsApplication1.Pribero.Channels.IIn
        Implements WindowsApplication1.Pribero.Channels.IFrequency
        Implements WindowsApplication1.Pribero.Channels.IDigital
        Implements WindowsApplication1.Pribero.IWelrovanChannel

        Private _number As Integer
        Private _dataRange As New Range(Of Double)(-32768, 32767)
        Private _enabled As Boolean = False
        Private _oversamplingFactor As Double = 0
        Private _oversamplingMethod As KeyValuePair(Of Integer, String)
        Private _sampleRate As Double = 1
        Private _supportedTypes As New List(Of Type)
        Private _available As Boolean = True
        Private _inputRange As New Range(Of Double)(0, 65536)
        Private _iODirection As Integer = 0
        ''' <summary>
        ''' The default 10000 matches the 0 to 10000 starting range and gain code 3, which
        ''' _frequencyIndex also gives for 10000.
        ''' </summary>
        Private _rate As Double = 10000
        Private _possibleFrequencyRanges As New List(Of Range(Of Double))
        Private _annotation As String = " "
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}} 'these need to be ranked 'presampled last point average max min 
        ''' <summary>
        ''' Exact rates in Hz mapped to gain codes 1 to 12. Codes 3 to 12 also appear in
        ''' _possibleGainIndexes, so 10000 Hz gives code 3 and the 0 to 10000 range; 50000 and 20000
        ''' give codes 1 and 2, which have no range entry.
        ''' </summary>
        Private _frequencyIndex As New Dictionary(Of Integer, Integer) From {{50000, 1}, {20000, 2}, {10000, 3}, {5000, 4}, {2000, 5}, {1000, 6}, {500, 7}, {200, 8}, {100, 9}, {50, 10}, {20, 11}, {10, 12}}
        Private _units As String = "Hz"
        Private _ports As New Range(Of Integer)(2, 2)
        Private _changedFlag As Boolean = False
#Region "AnalogInChanscan4"
        Private _windowSlope As Single = 1
        Private _windowOffset As Single = 0
        Private _euSlope As Double = 20 / 2 ^ 14
        Private _euOffset As Double = 0
        ''' <summary>
        ''' Two characters; padded to five only when set through engineeringUnits.
        ''' </summary>
        Private _engineeringUnits As String = "Hz"
        Private _physicalChannel As Integer = 1
        Private _mvFullScaleIndex As Integer = &H0
        ''' <summary>
        ''' Code 3 is the one paired with the 0 to 10000 starting range.
        ''' </summary>
        Private _gainIndex As Integer = &H3
        Private _acquisitionMode As Integer = &H65
        Private _thermocoupleIndex As Integer = &H0
        Private _newGainFlag As Boolean = False
#End Region 'AnalogInChanscan4
        Private myConstants As Header.Constants = New Header.Constants
        Private _baseFrequency As Double = 1.0E+05
        Private _inputRangeIndex As Integer = 0
        ''' <summary>
        ''' Position i here pairs with position i of _possibleFrequencyRanges: code 3 with 0 to
        ''' 10000, code 4 with 0 to 5000, and so on to code 12 with 0 to 10.
        ''' </summary>
        Private _possibleGainIndexes As New List(Of Integer) From {3, 4, 5, 6, 7, 8, 9, 10, 11, 12}

        ''' <summary>
        ''' Fills the ten ranges in descending order; that order has to stay aligned with
        ''' _possibleGainIndexes.
        ''' </summary>
        Public Sub New(ByVal number As Integer)
            Me._number = number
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
            _supportedTypes.Add(GetType(DI2108FrequencyIn))
            Me._iODirection = 0
            Me._oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            ' A new Range separate from the first list entry, so later edits through InputRange or
            ' gGainIndex leave the list of possible ranges unchanged.
            _inputRange = New Range(Of Double)(0, 10000)
            _windowSlope = 1
            _windowOffset = 0
            ' For 0 to 10000 the slope is 10000 / 16384 = 0.6103515625 and the offset 10000 /
            ' 32768 = 0.30517578125.
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / ((2 ^ 14))
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "Hz"
            _physicalChannel = number
            _mvFullScaleIndex = &H0
            _gainIndex = &H3
            _acquisitionMode = &H65
            _thermocoupleIndex = &H0
        End Sub
        ''' <summary>
        ''' _number stays 0 in this constructor, so Number and the physical channel are 0.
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
            _supportedTypes.Add(GetType(DI2108FrequencyIn))
            Me._iODirection = 0
            Me._oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange = New Range(Of Double)(0, 10000)
            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / ((2 ^ 14))
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "Hz"
            _physicalChannel = Number
            _mvFullScaleIndex = &H0
            _gainIndex = &H3
            _acquisitionMode = &H65
            _thermocoupleIndex = &H0
        End Sub

        ''' <summary>
        ''' Also replaces _inputRange with a new object, so a Range obtained from InputRange before
        ''' this call no longer follows the channel. _rate and _inputRangeIndex are left as they
        ''' were.
        ''' </summary>
        Public Function Initialize() As Integer Implements WindowsApplication1.Pribero.Channels.IChannel.Initialize
            Dim status As Integer = 0 'no errors
            Try
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(0, 10000)
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / ((2 ^ 14))
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
                _engineeringUnits = "Hz"
                _physicalChannel = Number
                _mvFullScaleIndex = &H0
                _gainIndex = &H3
                _acquisitionMode = &H65
                _thermocoupleIndex = &H0
            Catch ex As Exception
                status = -1
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return status
        End Function

        Public ReadOnly Property DataRange() As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IChannel.DataRange
            Get
                Return _dataRange
            End Get
        End Property
        Public Property Enabled() As Boolean Implements WindowsApplication1.Pribero.Channels.IChannel.Enabled
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value
            End Set
        End Property
        Public ReadOnly Property Number() As Integer Implements WindowsApplication1.Pribero.Channels.IChannel.Number
            Get
                Return _number
            End Get
        End Property
        Public Property OversamplingFactor() As Double Implements WindowsApplication1.Pribero.Channels.IChannel.OversamplingFactor
            Get
                Return _oversamplingFactor
            End Get
            Set(ByVal value As Double)
                _oversamplingFactor = value
            End Set
        End Property
        Public Property OversamplingMethod() As System.Collections.Generic.KeyValuePair(Of Integer, String) Implements WindowsApplication1.Pribero.Channels.IChannel.OversamplingMethod
            Get
                Return _oversamplingMethod
            End Get
            Set(ByVal value As System.Collections.Generic.KeyValuePair(Of Integer, String))
                _oversamplingMethod = value
            End Set
        End Property
        Public Property Annotation() As String Implements WindowsApplication1.Pribero.Channels.IChannel.Annotation
            Get
                Return _annotation
            End Get
            Set(ByVal value As String)
                _annotation = value
            End Set
        End Property
        ''' <summary>
        ''' Units stay "Hz"; assignments are ignored.
        ''' </summary>
        Public Property Units() As String Implements WindowsApplication1.Pribero.Channels.IChannel.Units
            Get
                Return _units
            End Get
            Set(ByVal value As String)

            End Set
        End Property
        Public ReadOnly Property SupportedTypes() As System.Collections.Generic.List(Of System.Type) Implements WindowsApplication1.Pribero.Channels.IChannel.SupportedTypes
            Get
                Dim returnList As New List(Of Type)(_supportedTypes)
                Return returnList
            End Get
        End Property
        Public Property Direction() As Integer Implements WindowsApplication1.Pribero.Channels.IDigital.Direction
            Get
                Return _iODirection
            End Get
            Set(ByVal value As Integer)

            End Set
        End Property
        Public ReadOnly Property Available() As Integer Implements WindowsApplication1.Pribero.Channels.IIn.Available
            Get
                Return CInt(_available)
            End Get
        End Property
        ''' <summary>
        ''' The setter copies the bounds into the current _inputRange object.
        ''' </summary>
        Public Property InputRange() As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IIn.InputRange
            Get
                Return _inputRange
            End Get
            Set(ByVal value As Range(Of Double))
                _inputRange.Maximum = value.Maximum
                _inputRange.Minimum = value.Minimum
            End Set
        End Property
        Public Property Ports() As Range(Of Integer) Implements WindowsApplication1.Pribero.Channels.IDigital.Ports
            Get
                Return _ports
            End Get
            Set(ByVal value As Range(Of Integer))
                _ports = value
            End Set
        End Property
        Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements WindowsApplication1.Pribero.Channels.IIn.PossibleInputRanges
            Get
                Return _possibleFrequencyRanges
            End Get
        End Property
        Public ReadOnly Property PossibleReportingMethods() As System.Collections.Generic.Dictionary(Of Integer, String) Implements WindowsApplication1.Pribero.Channels.IIn.PossibleReportingMethods
            Get
                Return _possibleOversamplingModes
            End Get
        End Property
        ''' <summary>
        ''' Looks up the gain code after rounding the rate with CInt: 10000 gives 3, and 9999.6
        ''' rounds to 10000 and also gives 3. A rate not in _frequencyIndex, such as 12345, throws
        ''' KeyNotFoundException after _rate has already changed. _inputRangeIndex is not touched
        ''' here.
        ''' </summary>
        Public Property Rate() As Double Implements WindowsApplication1.Pribero.Channels.IFrequency.Rate
            Get
                Return _rate
            End Get
            Set(ByVal value As Double)
                _rate = value
                _gainIndex = _frequencyIndex(CInt(_rate))
            End Set
        End Property
        ''' <summary>
        ''' Same list object as PossibleInputRanges, so both views hold the same ranges.
        ''' </summary>
        Public ReadOnly Property SupportedFrequencyRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements WindowsApplication1.Pribero.Channels.IFrequency.SupportedFrequencyRanges
            Get
                Return _possibleFrequencyRanges
            End Get
        End Property
        Public Property changedFlag() As Boolean Implements WindowsApplication1.Pribero.IWelrovanChannel.changedFlag
            Get
                Return _changedFlag
            End Get
            Set(ByVal value As Boolean)
                _changedFlag = value
            End Set
        End Property
        Public Property acquisitionMode() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.acquisitionMode
            Get
                Return CByte(_acquisitionMode)
            End Get
            Set(ByVal value As Byte)
            End Set
        End Property
        ''' <summary>
        ''' Returns the code paired with _inputRangeIndex, not _gainIndex.
        ''' </summary>
        Public Property gGainIndex() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.gGainIndex
            Get
                Return CByte(_possibleGainIndexes(_inputRangeIndex))
            End Get
            Set(value As Byte)
                ' Finds the position of the code in _possibleGainIndexes; a code not listed, such
                ' as 1 or 2, falls back to position 0. Example: code 5 is at position 2, which
                ' selects the 0 to 2000 range.
                Dim foundFlag As Boolean = False
                Dim index As Integer = 0
                _gainIndex = value And &HFFFF
                For index = 0 To Me._possibleGainIndexes.Count - 1
                    If _gainIndex = _possibleGainIndexes(index) Then
                        foundFlag = True
                        Exit For
                    End If
                Next
                If foundFlag Then
                    _inputRangeIndex = index
                Else
                    _inputRangeIndex = 0
                End If
                ' InputRange returns _inputRange itself here, so these assignments update the
                ' channel's current range in place.
                Me.InputRange.Minimum = Me.PossibleInputRanges(_inputRangeIndex).Minimum
                Me.InputRange.Maximum = Me.PossibleInputRanges(_inputRangeIndex).Maximum
            End Set
        End Property
        Public Property InputRangeIndex As Integer Implements WindowsApplication1.Pribero.Channels.IIn.InputRangeIndex
            Get
                Return _inputRangeIndex
            End Get
            Set(value As Integer)
                ' Accepts 0 to 9, one index per possible range; other values are ignored.
                If value >= 0 And value < PossibleInputRanges.Count Then
                    _inputRangeIndex = value
                End If
            End Set
        End Property
        Public Property engineeringUnits() As String Implements WindowsApplication1.Pribero.IWelrovanChannel.engineeringUnits
            Get
                Return _engineeringUnits
            End Get
            Set(ByVal value As String)
                If value.Length > 5 Then
                    _engineeringUnits = value.Substring(0, 5)
                ElseIf value.Length < 1 Then
                    _engineeringUnits = Space(5)
                Else
                    _engineeringUnits = value + Space(5 - value.Length)
                End If
            End Set
        End Property
        Public Property euOffset() As Double Implements WindowsApplication1.Pribero.IWelrovanChannel.euOffset
            Get
                Return _euOffset
            End Get
            Set(ByVal value As Double)
                _euOffset = value
            End Set
        End Property
        Public Property euSlope() As Double Implements WindowsApplication1.Pribero.IWelrovanChannel.euSlope
            Get
                Return _euSlope
            End Get
            Set(ByVal value As Double)
                _euSlope = value
            End Set
        End Property
        Public Property mvFullScale() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.mvFullScale
            Get
                Return CByte(_mvFullScaleIndex)
            End Get
            Set(ByVal value As Byte)
                _mvFullScaleIndex = value And &HFF
            End Set
        End Property
        Public Property physicalChannel() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.physicalChannel
            Get
                Return CByte(_physicalChannel)
            End Get
            Set(ByVal value As Byte)
                _physicalChannel = value And 255
            End Set
        End Property
        Public Property thermocoupleType() As Byte Implements WindowsApplication1.Pribero.IWelrovanChannel.thermocoupleType
            Get
                Return CByte(_thermocoupleIndex)
            End Get
            Set(ByVal value As Byte)
                _thermocoupleIndex = value And &HFF
            End Set
        End Property
        Public Property windowOFfset() As Single Implements WindowsApplication1.Pribero.IWelrovanChannel.windowOFfset
            Get
                Return _windowOffset
            End Get
            Set(ByVal value As Single)
                _windowOffset = value
            End Set
        End Property
        Public Property windowSlope() As Single Implements WindowsApplication1.Pribero.IWelrovanChannel.windowSlope
            Get
                Return _windowSlope
            End Get
            Set(ByVal value As Single)
                _windowSlope = value
            End Set
        End Property
        Public Property useNewRangeFlag As Boolean Implements WindowsApplication1.Pribero.IWelrovanChannel.useNewRangeFlag
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property
        Public Property useNewGainFlag As Boolean Implements WindowsApplication1.Pribero.IWelrovanChannel.useNewGainFlag
            Get
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property
    End Class
#End Region 'channels

#Region "mycode"
    ''' <summary>
    ''' Reads the serial number over UDP with an "info 6" query, expecting the reply to begin with
    ''' the echoed command. It disconnects afterwards whether or not it opened the link, and a
    ''' connection that is not a UDPConnection fails the first cast, which sets _status to 2 and
    ''' returns an empty string.
    ''' </summary>
    Private Function GetSerialNumber() As String
        Dim command As String = ""
        Dim serial As String = ""
        Try
            command = "info 6"
            Dim commandBytes() As Byte = Encoding.ASCII.GetBytes(command)
            Try
                CType(_Connection, UDPConnection).Connect()
                CType(_Connection, UDPConnection).Write(commandBytes, 0, Len(command))
                ' Waits a fixed second before reading instead of polling, so each call takes at
                ' least one second.
                Thread.Sleep(1000)
                ' Sixteen bytes hold the six-character echo, the character after it and an
                ' eight-character serial, 6 + 1 + 8 = 15.
                Dim recBuffer(15) As Byte
                Dim byteCount As Integer = CType(_Connection, UDPConnection).Read(recBuffer, 0, 16)
                command = System.Text.Encoding.ASCII.GetString(recBuffer, 0, byteCount)
                ' Replies under 12 characters are treated as no answer.
                If Len(command) < 12 Then
                    command = ""
                Else
                    Try
                        Dim index As Integer = command.IndexOf("info 6")
                        ' Skips the six-character echo and the character after it, then takes
                        ' eight characters; a reply "info 6 A1B2C3D4" yields "A1B2C3D4". A reply
                        ' too short for that throws, and the Catch turns it into an empty string.
                        command = command.Substring(index + 7, 8)
                    Catch ex As Exception
                        command = ""
                    End Try
                End If
                serial = command
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            CType(_Connection, UDPConnection).Disconnect()
            Return serial
        Catch ex As Exception
            _status = 2
            Return serial
        End Try
    End Function
    ''' <summary>
    ''' USB request helper that writes an ASCII command and expects the device to echo it before the
    ''' answer. It works on _Connection and returns an empty string when the link is closed, the
    ''' reply is shorter than the echo plus returnLength, or the echo is missing.
    ''' </summary>
    Private Function SendCommandWithEcho1(ByVal myConnection As LibUSBConnection, ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String
        Dim result As String = ""
        Dim readBuffer(512) As Byte
        Dim bytesRead As Integer
        Dim response As String = ""
        Dim commandText As String = command
        ' Example: "info 3" with returnLength 2 expects 6 + 2 = 8 bytes, and the read asks for at
        ' most that many.
        Dim expectedLength As Integer = command.Length + returnLength
        Dim commandBytes() As Byte = Encoding.ASCII.GetBytes(commandText)
        Try
            If CType(_Connection, LibUSBConnection).IsConnected Then
                CType(_Connection, LibUSBConnection).Write(commandBytes, 0, Len(commandText))
                bytesRead = CType(_Connection, LibUSBConnection).Read(readBuffer, 0, expectedLength)
                response = Encoding.ASCII.GetString(readBuffer, 0, bytesRead)
                ' A short reply means the echo and the answer did not both arrive.
                If Len(response) < expectedLength Then
                    result = ""
                Else
                    ' The answer starts after the echo and one more character and runs to the end
                    ' of what was read.
                    Dim startIndex As Integer = response.IndexOf(commandText) + commandText.Length + 1
                    If startIndex > 0 Then expectedLength = response.Length - startIndex
                    If response.IndexOf(commandText) >= 0 Then result = response.Substring(startIndex, expectedLength) Else result = ""
                End If
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Routes to the SendCommandEcho overload for the connection's actual type; with neither type,
    ''' or on an exception, the result is an empty string. The USB callers in this class open a
    ''' closed link before calling this.
    ''' </summary>
    Public Function SendCommandWithEcho(ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String Implements WindowsApplication1.Pribero.Devices.IDevice.SendCommandWithEcho
        Dim response As String = ""
        Try
            If TypeOf _Connection Is UDPConnection Then
                response = SendCommandEcho(CType(_Connection, UDPConnection), command, returnLength, timeout)
            ElseIf TypeOf _Connection Is LibUSBConnection Then
                response = SendCommandEcho(CType(_Connection, LibUSBConnection), command, returnLength, timeout)
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
        Return response
    End Function
    ''' <summary>
    ''' Asks for a two-character hardware revision over USB, opening the link only if it was closed
    ''' and closing it again in that case. A "timeout" reply passes through unchanged and is
    ''' discarded by HardwareRev.
    ''' </summary>
    Private Function GetHardwareRev(ByVal myConnection As LibUSBConnection) As String
        Dim command As String
        command = "info 3"
        Dim wasConnected As Boolean = False
        Try
            If Not CType(_Connection, LibUSBConnection).IsConnected Then
                CType(_Connection, LibUSBConnection).Connect()
            Else
                wasConnected = True
            End If
            command = SendCommandWithEcho(command, 2, 200)
            ' Trim removes surrounding whitespace; the Replace calls then drop NUL and
            ' carriage-return characters anywhere in the text.
            command = command.Trim()
            command = command.Replace(vbNullChar, "")
            command = command.Replace(vbCr, "")
            If Not wasConnected Then
                CType(_Connection, LibUSBConnection).Disconnect()
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            command = ""
        End Try
        Return command
    End Function
    ''' <summary>
    ''' Reads the revision with a raw write and read instead of SendCommandWithEcho: up to 12 bytes,
    ''' of which at least 9 must arrive, the six-character echo, one more character and two revision
    ''' characters. Example: "info 3 50" gives "50".
    ''' </summary>
    Private Function GetHardwareRev3(ByVal myConnection As LibUSBConnection) As String
        Dim command As String
        Dim readBuffer(512) As Byte
        command = "info 3"
        Dim bytesRead As Integer
        Dim commandBytes() As Byte = Encoding.ASCII.GetBytes(command)
        Dim wasConnected As Boolean = False
        Try
            If Not CType(_Connection, LibUSBConnection).IsConnected Then
                CType(_Connection, LibUSBConnection).Connect()
            Else
                wasConnected = True
            End If
            CType(_Connection, LibUSBConnection).Write(commandBytes, 0, Len(command))
            bytesRead = CType(_Connection, LibUSBConnection).Read(readBuffer, 0, 12)
            command = Encoding.ASCII.GetString(readBuffer, 0, bytesRead)
            If Len(command) < 9 Then
                command = ""
            Else
                Try
                    Dim index As Integer = command.IndexOf("info 3")
                    command = command.Substring(index + 7, 2)
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    command = ""
                End Try
            End If
            If Not wasConnected Then
                CType(_Connection, LibUSBConnection).Disconnect()
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            command = ""
        End Try
        Return command
    End Function
    ''' <summary>
    ''' Reads the hardware revision over UDP. When the link is closed it connects to remote port
    ''' 51235 and first sends "port" with the local port number; it then polls twice with a 200 ms
    ''' window each, keeping the last reply, and takes the two characters after the echo.
    ''' </summary>
    Private Function GetHardwareRev(ByVal myConnection As UDPConnection) As String
        Dim command As String
        command = "info 3"
        Dim bytesRead As Integer
        Dim commandBytes() As Byte = Encoding.ASCII.GetBytes(command)
        Dim wasConnected As Boolean = False
        Dim localEndPoint As New IPEndPoint(IPAddress.Any, 0)
        Dim receiveBuffer(512) As Byte
        Try
            If Not myConnection.IsConnected Then
                wasConnected = False
                myConnection.Port = 51235
                myConnection.Connect()
                ' The local port is known only after Connect binds the socket, so it is read here
                ' and sent in the "port" command.
                localEndPoint = CType(myConnection._UDPSocket.Client.LocalEndPoint, IPEndPoint)
                command = "port " & localEndPoint.Port.ToString()
                commandBytes = Encoding.ASCII.GetBytes(command)
                myConnection.Write(commandBytes, 0, Len(command))
            Else
                wasConnected = True
            End If
            Dim timeout As Integer = 200
            Dim watch As New Stopwatch
            watch.Restart()
            ' commandBytes still holds the "port" command when the link was just opened here, or
            ' "info 3" when it was already open.
            CType(_Connection, UDPConnection).Write(commandBytes, 0, Len(command))
            Dim available As Integer
            ' Busy-polls Available until at least 9 bytes are waiting or 200 ms pass; setting
            ' timeout to 0 ends the loop right after a read.
            While watch.ElapsedMilliseconds < timeout
                available = CType(_Connection, UDPConnection).Available
                If available >= 9 Then
                    bytesRead = CType(_Connection, UDPConnection).Read(receiveBuffer, 0, available)
                    ' Decodes the whole 513-byte buffer, trailing zero bytes included, so command
                    ' is 513 characters long once any reply has been read.
                    command = Encoding.ASCII.GetString(receiveBuffer)
                    timeout = 0
                End If
            End While
            ' Sends "info 3" explicitly, so the revision is requested whether or not the first
            ' exchange was the port command.
            command = "info 3"
            commandBytes = Encoding.ASCII.GetBytes(command)
            myConnection.Write(commandBytes, 0, Len(command))
            timeout = 200
            watch.Restart()
            While watch.ElapsedMilliseconds < timeout
                available = CType(_Connection, UDPConnection).Available
                If available >= 9 Then
                    bytesRead = CType(_Connection, UDPConnection).Read(receiveBuffer, 0, available)
                    command = Encoding.ASCII.GetString(receiveBuffer)
                    timeout = 0
                End If
            End While
            ' If no reply arrived in either window, command still holds "info 3", six characters,
            ' and the result is empty.
            If Len(command) < 9 Then
                command = ""
            Else
                Try
                    Dim index As Integer = command.IndexOf("info 3")
                    ' Takes the two characters that follow the echo and one more character.
                    command = command.Substring(index + 7, 2)
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    command = ""
                End Try
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            command = ""
        End Try
        Return command
    End Function
    ''' <summary>
    ''' Same exchange as the UDP GetHardwareRev, except that the first poll watches
    ''' _UDPListener.Available while reading from _Connection, and an exception returns the
    ''' exception message instead of an empty string.
    ''' </summary>
    Private Function GetHardwareRev2(ByVal myConnection As UDPConnection) As String
        Dim command As String
        command = "info 3"
        Dim bytesRead As Integer
        Dim commandBytes() As Byte = Encoding.ASCII.GetBytes(command)
        Dim wasConnected As Boolean = False
        Dim localEndPoint As New IPEndPoint(IPAddress.Any, 0)
        Dim receiveBuffer(512) As Byte
        Try
            If Not myConnection.IsConnected Then
                wasConnected = False
                myConnection.Port = 51235
                myConnection.Connect()
                localEndPoint = CType(myConnection._UDPSocket.Client.LocalEndPoint, IPEndPoint)
                command = "port " & localEndPoint.Port.ToString()
                commandBytes = Encoding.ASCII.GetBytes(command)
                myConnection.Write(commandBytes, 0, Len(command))
            Else
                wasConnected = True
            End If
            Dim timeout As Integer = 200
            Dim watch As New Stopwatch
            watch.Restart()
            CType(_Connection, UDPConnection).Write(commandBytes, 0, Len(command))
            Dim available As Integer
            While watch.ElapsedMilliseconds < timeout
                available = _UDPListener.Available
                If available >= 9 Then
                    bytesRead = CType(_Connection, UDPConnection).Read(receiveBuffer, 0, available)
                    command = Encoding.ASCII.GetString(receiveBuffer)
                    timeout = 0
                End If
            End While
            command = "info 3"
            commandBytes = Encoding.ASCII.GetBytes(command)
            myConnection.Write(commandBytes, 0, Len(command))
            watch.Restart()
            While watch.ElapsedMilliseconds < timeout
                available = CType(_Connection, UDPConnection).Available
                If available >= 9 Then
                    bytesRead = CType(_Connection, UDPConnection).Read(receiveBuffer, 0, available)
                    command = Encoding.ASCII.GetString(receiveBuffer)
                    timeout = 0
                End If
            End While
            If Len(command) < 9 Then
                command = ""
            Else
                Try
                    Dim index As Integer = command.IndexOf("info 3")
                    command = command.Substring(index + 7, 2)
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    command = ""
                End Try
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            command = ex.Message
        End Try
        Return command
    End Function
    ''' <summary>
    ''' Reads two hexadecimal characters with "info 2" over UDP and turns them into "d.dd" text by
    ''' dividing by 100. It opens the link only if it is closed and closes it again in that case.
    ''' </summary>
    Private Function GetFirmwareRev(ByVal myConnection As UDPConnection) As String
        Dim command As String
        command = "info 2"
        Dim wasConnected As Boolean = False
        Try
            If Not CType(_Connection, UDPConnection).IsConnected Then
                CType(_Connection, UDPConnection).Connect()
            Else
                wasConnected = True
            End If
            command = SendCommandWithEcho(command, 2, 200)
            command = command.Trim()
            command = command.Replace(vbNullChar, "")
            command = command.Replace(vbCr, "")
            ' Example: "8B" is 139, and 139 / 100 formats as "1.39"; two hex digits top out at FF
            ' = 255, which gives "2.55".
            command = (Val("&H" & command) / 100).ToString("F2")
            If Not wasConnected Then
                CType(_Connection, UDPConnection).Disconnect()
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            command = ""
        End Try
        Return command
    End Function
    ''' <summary>
    ''' USB variant of the firmware query with the same conversion. An empty or "timeout" reply is
    ''' returned unconverted, so FirmwareRev can tell no answer from a real revision.
    ''' </summary>
    Private Function GetFirmwareRev(ByVal myConnection As LibUSBConnection) As String
        Dim command As String
        command = "info 2"
        Dim wasConnected As Boolean = False
        Try
            If Not CType(_Connection, LibUSBConnection).IsConnected Then
                CType(_Connection, LibUSBConnection).Connect()
            Else
                wasConnected = True
            End If
            command = SendCommandWithEcho(command, 2, 200)
            command = command.Trim()
            command = command.Replace(vbNullChar, "")
            command = command.Replace(vbCr, "")
            If command <> "" AndAlso command <> "timeout" Then command = (Val("&H" & command) / 100).ToString("F2")
            If Not wasConnected Then
                CType(_Connection, LibUSBConnection).Disconnect()
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            command = ""
        End Try
        Return command
    End Function
    ''' <summary>
    ''' Requests 16 characters of key with "info 4". The open-if-closed and close-if-opened handling
    ''' applies only to USB; a UDP connection is used as it stands.
    ''' </summary>
    Private Function GetKey() As String
        Dim command As String
        command = "info 4"
        Dim wasConnected As Boolean = False
        Try
            If TypeOf _Connection Is LibUSBConnection Then
                If Not CType(_Connection, LibUSBConnection).IsConnected Then
                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    wasConnected = True
                End If
            End If
            command = SendCommandWithEcho(command, 16, 200)
            If TypeOf _Connection Is LibUSBConnection Then
                If Not wasConnected Then
                    CType(_Connection, LibUSBConnection).Disconnect()
                End If
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            command = ""
        End Try
        Return command
    End Function
    ''' <summary>
    ''' Raw USB variant of the key query that takes the 16 characters following the echo and one
    ''' more character.
    ''' </summary>
    Private Function GetKey1() As String
        Dim command As String
        Dim readBuffer(512) As Byte
        command = "info 4"
        Dim bytesRead As Integer
        Dim commandBytes() As Byte = Encoding.ASCII.GetBytes(command)
        Dim wasConnected As Boolean = False
        Try
            If Not CType(_Connection, LibUSBConnection).IsConnected Then
                wasConnected = False
                CType(_Connection, LibUSBConnection).Connect()
            Else
                wasConnected = True
            End If
            CType(_Connection, LibUSBConnection).Write(commandBytes, 0, Len(command))
            bytesRead = CType(_Connection, LibUSBConnection).Read(readBuffer, 0, 5)
            command = Encoding.ASCII.GetString(readBuffer, 0, bytesRead)
            If Len(command) < 24 Then
                command = ""
            Else
                Try
                    Dim index As Integer = command.IndexOf("info 4")
                    command = command.Substring(index + 7, 16)
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    command = ""
                End Try
            End If
            If Not wasConnected Then
                CType(_Connection, LibUSBConnection).Disconnect()
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            command = ""
        End Try
        Return command
    End Function
    ''' <summary>
    ''' Multiplies the three counters and divides by BASE_CLOCK_FREQUENCY. Example: 375 × 160 × 1 =
    ''' 60000 ticks, and 60000 / 60e6 = 0.001 s. The arithmetic is Double, so a zero counter gives 0
    ''' rather than an error.
    ''' </summary>
    Private Function GetSampleInterval() As Double Implements WindowsApplication1.Pribero.Devices.IDevice.GetSampleInterval
        Dim resultInterval As Double = 0
        Dim sampleRate As Double = 0
        Try
            sampleRate = _burstrateDivider
            sampleRate *= _decimationFactor
            sampleRate *= _averagingCounter
            sampleRate /= BASE_CLOCK_FREQUENCY
            resultInterval = sampleRate
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
        Return resultInterval
    End Function
    ''' <summary>
    ''' Main interval search used by SetSampleInterval. It converts the request to ticks, tries
    ''' burst counters from 375 (or 3000 with a frequency channel enabled) up to 3000, eleven
    ''' averaging values for each and the best-fitting decimation, and keeps the triple whose tick
    ''' product is closest to the request within the throughput limits. Returns the achieved
    ''' interval in seconds, -5 above 1024 s, -1 on an exception, or 0 when no triple passed the
    ''' filters.
    ''' </summary>
    Private Function FindClosestInterval(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        Dim resultInterval As Double = 0.0
        Dim ibCntr As Long, ifCntr As Long, iaCntr As Long
        Dim dCounterValue As Double
        Dim newInterval As Long, newdecimationFactor As Long, newdecoff As Long
        Dim newsamplingIntervalValue As Double, samplingIntervalDiff As Double, chanData As Double
        Dim enabledAnalogChanCntr As Integer = 0
        Dim testinterval As Double
        Dim tempInterval As Double
        Dim tempThroughput As Double = 0.0 'V/s
        Dim limitedRate As Double = 0.0 'Hz
        Dim deviceThroughput As Double = 0.0
        Dim actualInterval As Double = desiredInterval
        Dim myDeviceConstant As Header.Constants = New Header.Constants()
        Dim decStart As Integer, decaLimit As Integer
        Dim rateOverride As Boolean = False 'frequency in rate channel will supercede burst counter
        Dim minBurstValue As Integer = MIN_BURST_COUNTER
        Dim throughputLimit As Integer = MAX_THROUGHPUT
        Dim maxdeca As Integer = MAX_THROUGHPUT
        Dim totalFreq As Double = 0

        Try
            ' enabledAnalogChanCntr counts only enabled analog channels and drives the throughput
            ' filters; totalFreq counts every enabled channel and is used only when a frequency
            ' channel is enabled.
            For Each i As WindowsApplication1.Pribero.Channels.IChannel In _Channels
                If i.Enabled Then
                    If TypeOf i Is WindowsApplication1.Pribero.Channels.IAnalogVoltage Then enabledAnalogChanCntr += 1 'get the total number of channels
                    ' An enabled frequency channel switches the search to rate mode: burst
                    ' counters start at 3000 and the total rate limit drops to 40000 per second.
                    If TypeOf (i) Is WindowsApplication1.Pribero.Channels.IFrequency Then
                        rateOverride = True
                        minBurstValue = 3000
                        throughputLimit = MAX_DECA_VALUE
                    End If
                    totalFreq += 1
                End If
            Next

            ' In SAF mode the request is raised to at least 1 ms before the search, and candidates
            ' under 1 ms are skipped further down.
            If myHeader.FileStorageMode = WindowsApplication1.Pribero.Storage.RecordingMode.SAF Then '...this is strange to me but it works
                If actualInterval < 0.001 Then actualInterval = 0.001
            End If
            ' Rate mode caps the total rate at 40000 samples per second by lengthening the
            ' interval. Example: 3 enabled channels at 0.00005 s would be 60000 per second, so the
            ' interval becomes 3 / 40000 = 0.000075 s.
            If rateOverride Then
                If throughputLimit < (1 / actualInterval) * totalFreq Then
                    actualInterval = totalFreq / throughputLimit
                End If
            End If
            ' build up the timing counters needed to achieve requested timing 
            ' check for interval too large 

            tempInterval = actualInterval * BASE_CLOCK_FREQUENCY 'calculated desired sample period in ticks

            ' 6.144e10 ticks is 1024 s at 60 MHz, the same as MAX_BURST_COUNTER × MAX_DEC_VALUE ×
            ' MAX_DECA_VALUE; the value also seeds the best-difference tracking below.
            testinterval = 6.144 * 10 ^ 10 'absurd interval, guaranteed to be > sample interval
            If tempInterval > testinterval Then 'interval too large
                Return -5.0
            End If

            ' Lower burst counters are tried first, and a later tie never replaces an earlier
            ' match, so the search favours the shortest burst that fits.
            For ibCntr = minBurstValue To MAX_BURST_COUNTER
                'limits on dec and deca values
                decStart = CInt(Math.Floor(tempInterval / (512 * ibCntr)))
                ' decStart is the smallest averaging count that keeps decimation at or under 512
                ' for this burst counter, floored and raised to at least 1; decaLimit is the count
                ' at which decimation would reach 1. Example: 60000 ticks at burst 375 gives
                ' floor(60000 / 192000) = 0, raised to 1, and decaLimit = 160.
                If decStart < 1 Then
                    decStart = 1
                End If
                decaLimit = CInt(Math.Ceiling(tempInterval / (1 * ibCntr)))

                ' A start above 40000 cannot be met by any averaging count in range, so this burst
                ' counter is skipped.
                If decStart > (MAX_DECA_VALUE) Then 'we are limited to 40K number of scans 
                    Continue For
                End If

                ' Only eleven averaging values from decStart are tried for each burst counter,
                ' which keeps the search to at most 2626 × 11 steps.
                For iaCntr = decStart To decStart + 10

                    If iaCntr > 40000 Or iaCntr > decaLimit Then
                        Continue For
                    End If

                    ' CLng rounds to the nearest integer, with halves going to even, so decimation
                    ' is the closest whole factor; for example 60000 / (375 × 1) = 160 exactly.
                    ifCntr = CLng(tempInterval / (ibCntr * iaCntr))
                    If ifCntr > 512 Then
                        Continue For
                    End If
                    If ifCntr < 1 Then
                        Continue For
                    End If
                    limitedRate = ((BASE_CLOCK_FREQUENCY / (iaCntr * ifCntr * ibCntr)) * enabledAnalogChanCntr)
                    samplingIntervalDiff = iaCntr * ifCntr * ibCntr / BASE_CLOCK_FREQUENCY
                    ' In SAF mode candidates shorter than 1 ms are skipped, matching the clamp at
                    ' the start.
                    If myHeader.FileStorageMode = WindowsApplication1.Pribero.Storage.RecordingMode.SAF Then '...this is strange to me but it works
                        If samplingIntervalDiff < 0.001 Then Continue For
                    End If
                    ' Samples per second if the burst counter alone set the pace for every enabled
                    ' analog channel. Anything above 160000 is rejected below, so n analog
                    ' channels need a burst counter of at least 375 × n: 375 for one channel, 3000
                    ' for eight.
                    deviceThroughput = (BASE_CLOCK_FREQUENCY / CDbl(ibCntr)) * enabledAnalogChanCntr 'V/S (actually samples per second)
                    resultInterval = ifCntr * iaCntr * ibCntr
                    resultInterval = resultInterval / BASE_CLOCK_FREQUENCY
                    If deviceThroughput > maxdeca Then
                        Continue For
                    End If
                    ' Calculate the valid scan interval given the dec and deca and ibvalues
                    dCounterValue = ibCntr * ifCntr * iaCntr
                    ' In rate mode resultInterval briefly holds a rate, all enabled channels times
                    ' 60e6 over the tick product, which must stay at or under 40000 per second.
                    If rateOverride Then
                        resultInterval = (totalFreq * BASE_CLOCK_FREQUENCY) / dCounterValue
                        If resultInterval > throughputLimit Then Continue For
                    End If

                    ' Is this scan interval the closest we can find? 
                    newsamplingIntervalValue = Math.Abs(dCounterValue - tempInterval) 'difference = calculated Value - desired Value
                    ' Strict comparison keeps the first candidate among equal differences. An
                    ' exact match, a difference of 0, ends the averaging loop for this burst
                    ' counter.
                    If newsamplingIntervalValue < testinterval Then
                        newInterval = ibCntr
                        newdecimationFactor = ifCntr
                        testinterval = newsamplingIntervalValue
                        chanData = dCounterValue
                        newdecoff = iaCntr
                        If newsamplingIntervalValue = 0 Then
                            Exit For
                        End If
                    End If
                Next
                ' After an exact match the outer loop ends too, provided the analog rate stays
                ' within 160000. Example: one analog channel at 0.001 s finds burst 375,
                ' decimation 160 and averaging 1 on the first try; 60e6 / 60000 = 1000 per second,
                ' so the search stops there.
                If newsamplingIntervalValue = 0 Then
                    If enabledAnalogChanCntr > 0 Then
                        '  evaluate the effective throughput to account for the fact that to sample all 4 channels
                        ' you must generate 4 internal ticks in the burst counter 
                        tempThroughput = BASE_CLOCK_FREQUENCY * enabledAnalogChanCntr / (newInterval * newdecimationFactor * newdecoff)
                        If tempThroughput <= MAX_THROUGHPUT Then
                            Exit For '  clock conditions have now been satisfied
                        End If
                    End If
                End If
            Next
            ' if we get this far either an exact match was found 
            ' or we searched through all possible ibvalues and found the 
            ' closest match to the desired scan interval 
            srCounter = CInt(newInterval)
            dec = CInt(newdecimationFactor)
            deca = CInt(newdecoff)
            ' If no candidate passed the filters, all three counters are 0 and the result is 0.
            resultInterval = (newInterval * newdecimationFactor * newdecoff) / BASE_CLOCK_FREQUENCY
        Catch ex As Exception
            resultInterval = -1.0
        End Try
        Return resultInterval
    End Function

    ''' <summary>
    ''' Alternative search that walks the decimation factor down from 512 and, for each, picks the
    ''' averaging count and burst counter that fit best, stopping at the first burst counter above
    ''' 3000. Returns the ticks of the best triple over 60e6, -5 above 1024 s, or -1 on an
    ''' exception.
    ''' </summary>
    Private Function FindClosestInterval4(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        Dim resultInterval As Double = 0.0
        Dim ibCntr As Long, ifCntr As Long, iaCntr As Long
        Dim dCounterValue As Double
        Dim newInterval As Long, newdecimationFactor As Long, newdecoff As Long
        Dim newsamplingIntervalValue As Double, samplingIntervalDiff As Double, chanData As Double
        Dim enabledAnalogChanCntr As Integer = 0
        Dim testinterval As Double
        Dim tempInterval As Double
        Dim deviceThroughput As Double = 0.0
        Dim TargetThroughput As Double
        Dim maxBCValue As Integer = 60000000
        Dim maxBurstCounter As Integer = MAX_BURST_COUNTER
        Dim minBurstCounter As Integer = MIN_BURST_COUNTER
        Dim maxDecValue As Integer = MAX_DEC_VALUE
        Dim maxDecaValue As Integer = MAX_DECA_VALUE


        Try
            If myHeader.FileStorageMode = WindowsApplication1.Pribero.Storage.RecordingMode.SAF Then
                ' In SAF mode a request under 1 ms only shows a message box; the search still
                ' runs.
                If desiredInterval < 0.001 Then MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
            End If
            For Each i As WindowsApplication1.Pribero.Channels.IChannel In _Channels
                If i.Enabled Then
                    If TypeOf (i) Is WindowsApplication1.Pribero.Channels.IAnalogVoltage Then enabledAnalogChanCntr += 1 'get the total number of channels
                End If
            Next
            tempInterval = desiredInterval * maxBCValue 'calculated desired sample period in ticks
            testinterval = CDbl(maxBurstCounter) * CDbl(maxDecValue) * maxDecaValue 'largest possible interval, guaranteed to be > sample interval
            ' -5 marks a request above 1024 s.
            If tempInterval > testinterval Then
                Return -5.0
            End If
            For iaCntr = maxDecValue To 1 Step -1
                ' Example for 60000 ticks: decimation 160 gives averaging ceil(60000 / 480000) = 1
                ' and burst 60000 / 160 = 375, an exact match. Higher decimations such as 161 give
                ' a burst of 373, below 375, and are skipped.
                ifCntr = CLng(Math.Ceiling(tempInterval / (maxBurstCounter * iaCntr))) 'this will give the largest iaCntr and ifCntr to minimize passthrough cases
                ibCntr = CLng(tempInterval / (iaCntr * ifCntr)) 'This  gives the closest ib Value to minimize pass through
                TargetThroughput = 60000000 / (ifCntr * iaCntr * ibCntr) * enabledAnalogChanCntr
                samplingIntervalDiff = ifCntr * iaCntr * ibCntr / 60000000
                ' In SAF mode candidates under 1 ms are skipped, even though the check above only
                ' showed a message.
                If myHeader.FileStorageMode = WindowsApplication1.Pribero.Storage.RecordingMode.SAF Then 'this block filters out intervals slower than 0.001 if in slow averageing (SAF) mode
                    If samplingIntervalDiff < 0.001 Then
                        Continue For
                    End If
                End If

                deviceThroughput = (60000000 / (ibCntr) * enabledAnalogChanCntr) 'V/S (actually samples per second)
                ' Same per-channel rule as FindClosestInterval: n analog channels need a burst
                ' counter of at least 375 × n.
                If deviceThroughput > MAX_THROUGHPUT Then
                    Continue For
                End If

                ' The loop ends at the first burst counter above 3000 instead of skipping it.
                If ibCntr > maxBurstCounter Then
                    Exit For
                End If

                If ibCntr < minBurstCounter Then
                    Continue For
                End If

                ' Calculate the valid scan interval given the dec and deca and ibvalues
                dCounterValue = ifCntr * iaCntr * ibCntr
                ' Is this scan interval the closest we can find? 
                newsamplingIntervalValue = Math.Abs(dCounterValue - tempInterval) 'difference = calculated Value - desired Value
                ' Strict comparison keeps the first candidate with a given difference, which here
                ' is the one with the highest decimation.
                If newsamplingIntervalValue < testinterval Then
                    newInterval = ibCntr
                    newdecimationFactor = iaCntr
                    testinterval = newsamplingIntervalValue
                    chanData = dCounterValue
                    newdecoff = ifCntr

                    If newsamplingIntervalValue = 0 Then
                        Exit For
                    End If
                End If
            Next

            ' if we get this far either an exact match was found 
            ' or we searched through all possible ibvalues and found the 
            ' closest match to the desired scan interval 
            srCounter = CInt(newInterval)
            ' Unlike FindClosestInterval, iaCntr is the decimation here and ifCntr the averaging
            ' count, so dec receives iaCntr and deca receives ifCntr.
            dec = CInt(newdecimationFactor)
            deca = CInt(newdecoff)
            resultInterval = (newInterval * newdecimationFactor * newdecoff) / BASE_CLOCK_FREQUENCY
        Catch ex As Exception
            resultInterval = -1.0
        End Try
        Return resultInterval
    End Function
    ''' <summary>
    ''' Same descending search as FindClosestInterval4 without the channel count, the SAF check and
    ''' the throughput check; only the 375 to 3000 burst window and the 1024 s ceiling limit the
    ''' result.
    ''' </summary>
    Private Function FindClosestInterval2(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        Dim resultInterval As Double = 0.0
        Dim ibCntr As Long, ifCntr As Long, iaCntr As Long
        Dim dCounterValue As Double
        Dim newInterval As Long, newdecimationFactor As Long, newdecoff As Long
        Dim newsamplingIntervalValue As Double, chanData As Double
        Dim testinterval As Double
        Dim tempInterval As Double
        Dim maxBCValue As Integer = 60000000
        Dim maxBurstCounter As Integer = MAX_BURST_COUNTER
        Dim minBurstCounter As Integer = MIN_BURST_COUNTER
        Dim maxDecValue As Integer = MAX_DEC_VALUE
        Dim maxDecaValue As Integer = MAX_DECA_VALUE
        Try

            tempInterval = desiredInterval * maxBCValue 'calculated desired sample period in ticks
            testinterval = CDbl(maxBurstCounter) * CDbl(maxDecValue) * maxDecaValue 'largest possible interval, guaranteed to be > sample interval
            If tempInterval > testinterval Then
                Return -5.0
            End If

            For iaCntr = maxDecValue To 1 Step -1
                ifCntr = CLng(Math.Ceiling(tempInterval / (maxBurstCounter * iaCntr))) 'this will give the largest iaCntr and ifCntr to minimize passthrough cases
                ibCntr = CLng(tempInterval / (iaCntr * ifCntr)) 'This  gives the closest ib Value to minimize pass through

                ' The first burst counter above 3000 ends the search.
                If ibCntr > maxBurstCounter Then
                    Exit For
                End If

                If ibCntr < minBurstCounter Then
                    Continue For
                End If

                ' Calculate the valid scan interval given the dec and deca and ibvalues
                dCounterValue = ifCntr * iaCntr * ibCntr
                ' Is this scan interval the closest we can find? 
                newsamplingIntervalValue = Math.Abs(dCounterValue - tempInterval) 'difference = calculated Value - desired Value
                If newsamplingIntervalValue < testinterval Then
                    newInterval = ibCntr
                    newdecimationFactor = iaCntr
                    testinterval = newsamplingIntervalValue
                    chanData = dCounterValue
                    newdecoff = ifCntr

                    If newsamplingIntervalValue = 0 Then
                        Exit For
                    End If
                End If
            Next

            ' if we get this far either an exact match was found 
            ' or we searched through all possible ibvalues and found the 
            ' closest match to the desired scan interval 
            srCounter = CInt(newInterval)
            dec = CInt(newdecimationFactor)
            deca = CInt(newdecoff)
            resultInterval = (newInterval * newdecimationFactor * newdecoff) / BASE_CLOCK_FREQUENCY
        Catch ex As Exception
            resultInterval = -1.0
        End Try
        Return resultInterval
    End Function
    ''' <summary>
    ''' Search in two stages: it first fixes the averaging count as the smallest that brings the
    ''' request within 3000 × 512 ticks, then tries every burst counter from 375 to 3000 with the
    ''' decimation just below and just above the remaining ticks per burst, keeping the closest
    ''' product.
    ''' </summary>
    Private Function FindClosestInterval1(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        Dim resultInterval As Double = 0.0
        Dim dwelltime As Long, dtemp As Long, dtemp2 As Long, passThroughFlag As Long
        Dim dCounterValue As Double
        Dim newInterval As Long
        Dim samplingIntervalDiff As Double, chanData As Double
        Dim testinterval As Double
        Dim tempInterval As Double
        Try
            tempInterval = desiredInterval * BASE_CLOCK_FREQUENCY 'calculated desired sample period in ticks

            ' 1536000 is 3000 × 512, the most ticks one burst and one decimation can cover.
            ' Integer division plus the check below gives the ceiling: 60000 ticks gives 0 and
            ' then 1, while 3072000 gives exactly 2 with no increment.
            dtemp = CLng(tempInterval) \ 1536000
            If (dtemp = tempInterval / 1536000.0) Then
            Else
                dtemp += 1
            End If

            If (dtemp > 40000) Then
                resultInterval = -2 'interval too large
            Else
                passThroughFlag = dtemp
                ' Divides the request by the averaging count, so the loop below only has to fit
                ' burst × decimation to what remains.
                tempInterval = tempInterval / dtemp

                Dim goodCandidate As Boolean = True
                For dwelltime = 375 To 3000

                    ' Integer division gives the decimation at or below the target; the dtemp + 1
                    ' candidate further down covers the one just above.
                    dtemp = CLng(tempInterval) \ dwelltime
                    If (dtemp > 512) Then
                        GoTo NEXTb
                    Else
                        dCounterValue = dwelltime * dtemp
                        samplingIntervalDiff = Math.Abs(dCounterValue - tempInterval) 'difference = calculated Value - desired Value

                        ' goodCandidate forces the first candidate in range to be taken, because
                        ' testinterval starts at 0 and no difference could be smaller.
                        If (samplingIntervalDiff < testinterval Or goodCandidate) Then
                            newInterval = dtemp
                            dtemp2 = dwelltime
                            testinterval = samplingIntervalDiff
                            chanData = dCounterValue
                            goodCandidate = False
                        Else
                        End If
                        dtemp += 1 ' counter must be incremented by one to start at the correct value
                        If dtemp > 512 Then GoTo NEXTb 'counter is maxed out => next burst counter
                        dCounterValue = dwelltime * dtemp
                        samplingIntervalDiff = Math.Abs(dCounterValue - tempInterval) 'difference = calculated Value - desired Value
                        If (samplingIntervalDiff < testinterval Or (samplingIntervalDiff = -1)) Then
                            newInterval = dtemp
                            dtemp2 = dwelltime
                            testinterval = samplingIntervalDiff
                            chanData = dCounterValue
                        End If
                    End If
NEXTb:
                Next dwelltime
            End If

            'if we get this far then either an exact match was found
            'or we searched through all possible dwell times and counter values
            '  and found the closest match to the desired scan interva
            srCounter = CInt(dtemp2)
            dec = CInt(newInterval)
            deca = CInt(passThroughFlag)

            resultInterval = (dtemp2 * newInterval * passThroughFlag) / BASE_CLOCK_FREQUENCY
        Catch ex As Exception
            resultInterval = -1.0
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
        Return resultInterval
    End Function
    ''' <summary>
    ''' Brute-force variant that holds decimation and averaging at 1 and steps the burst counter up
    ''' from 375. It stops at the first step whose distance to the request does not shrink and
    ''' returns that step's tick count dCounterValue; if every step improves, it returns 0.
    ''' </summary>
    Private Function FindClosestInterval3(ByVal desiredInterval As Double, ByVal srCounter As Integer, ByVal dec As Integer, ByVal deca As Integer) As Double
        Dim resultInterval As Double = 0.0
        Dim dwelltime As Long, dtemp As Long, dtemp2 As Long, passThroughFlag As Long
        Dim dCounterValue As Double
        Dim newInterval As Long, newdecoff As Long
        Dim newsamplingIntervalValue As Double, chanData As Double
        Dim testinterval As Double
        Dim tempInterval As Double
        Try
            tempInterval = desiredInterval * BASE_CLOCK_FREQUENCY
            dwelltime = 375
            dtemp = 1
            passThroughFlag = 1
            'this is a brute force method of finding the closest interval. Start at the lowest dwell time
            'and increment. do not exit loop until currentDiff>lastDiff
            dCounterValue = dwelltime * dtemp * passThroughFlag
            ' Adding 100 makes the starting difference larger than the one at burst 375, so that
            ' first step is always accepted.
            testinterval = Math.Abs(dCounterValue - tempInterval) + 100 'difference = calculated Value - desired Value

            For dwelltime = 375 To 3000
                dCounterValue = dwelltime * dtemp * passThroughFlag
                newsamplingIntervalValue = Math.Abs(dCounterValue - tempInterval) 'difference = calculated Value - desired Value
                If newsamplingIntervalValue < testinterval Then
                    dtemp2 = dwelltime
                    newInterval = dtemp
                    newdecoff = passThroughFlag
                    testinterval = newsamplingIntervalValue
                    chanData = dCounterValue
                Else 'current samplingIntervalDiff must be > testinterval - loop is sorted by ascending deviation
                    srCounter = CInt(dtemp2)
                    dec = CInt(dtemp)
                    deca = CInt(passThroughFlag)
                    Return dCounterValue
                End If
            Next dwelltime

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            resultInterval = -1.0
        End Try
        Return resultInterval
    End Function

    ''' <summary>
    ''' Public entry point for timing. It rejects requests whose enabled channels per second exceed
    ''' 160000, asks FindClosestInterval for a counter triple, and stores the triple only when the
    ''' search succeeded and the resulting rate is within 160000. Returns the achieved interval, -1
    ''' after the early check or an exception, and 0 otherwise.
    ''' </summary>
    Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements WindowsApplication1.Pribero.Devices.IDevice.SetSampleInterval
        Dim resultInterval As Double = 0.0
        Dim actualInterval As Double = 0.0
        Dim burstRate As Long, decimation As Long, deca As Long
        Dim desiredInterval As Double
        Dim enabledChanCntr As Integer = 0 'how many channels enabled
        Dim dataThroughput As Double
        Dim desiredThroughput As Double = 0.0
        Dim decaHack As Integer
        desiredInterval = Interval
        Try
            ' Counts every enabled channel, digital, frequency and counter included, through the
            ' Channels copy; FindClosestInterval counts analog channels separately for its own
            ' limits.
            For Each i As WindowsApplication1.Pribero.Channels.IChannel In Me.Channels
                If i.Enabled Then
                    enabledChanCntr += 1
                End If
            Next
            ' Example: two channels at 0.00000625 s ask for 320000 samples per second, above
            ' 160000, so -1 comes back before any search.
            desiredThroughput = enabledChanCntr / Interval
            If desiredThroughput > MAX_THROUGHPUT Then
                Return -1
            End If

            actualInterval = FindClosestInterval(desiredInterval, burstRate, decimation, deca)

            If enabledChanCntr > 0 Then
                ' Example: one channel with burst 375, decimation 160 and averaging 1 gives 60e6 /
                ' 60000 = 1000 per second. A failed search leaves the counters at 0, so this
                ' division yields Infinity, which fails the check below.
                dataThroughput = BASE_CLOCK_FREQUENCY * enabledChanCntr / (burstRate * deca * decimation)
            Else
                ' With no channels enabled dataThroughput stays 0, so the branch below still
                ' stores the counters found; only a failed search keeps the old ones.
                MsgBox("no channels enabled")
            End If
            ' Both conditions must hold: the rate check covers all enabled channels, and
            ' actualInterval > 0 excludes the -5, -1 and 0 results of the search.
            If dataThroughput <= MAX_THROUGHPUT AndAlso actualInterval > 0 Then
                _burstrateDivider = CInt(burstRate)
                _decimationFactor = CInt(decimation)
                _averagingCounter = CInt(deca)
                resultInterval = actualInterval
                _sampleInterval = actualInterval
                decaHack = _decimationFactor * _averagingCounter
            Else
                MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            resultInterval = -1.0
        End Try
        Return resultInterval
    End Function
    ''' <summary>
    ''' Fixed bounds tied to the counter limits: 375 × 1 × 1 ticks = 0.00000625 s at the low end,
    ''' and 3000 × 512 × 40000 ticks = 1024 s at the high end.
    ''' </summary>
    Private Function GetSampleIntervalRange() As Range(Of Double)
        Dim intervalRange As New Range(Of Double)
        Try
            With intervalRange
                .Maximum = 1024
                .Minimum = 0.00000625
            End With
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
        Return intervalRange
    End Function
#End Region 'mycode
End Class
End Namespace
