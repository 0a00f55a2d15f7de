' Models one DI-5108 acquisition unit reached through either a LibUsbDotNet USB connection or a
' UDP connection, and serves as its device, storage and trigger settings object. The constructors
' store the connection and build eleven channel objects in a fixed order: eight analog voltage
' inputs, then one digital, one frequency and one counter input, whose properties hold each
' channel's setup values. Revision, key and Ethernet queries send short ASCII "info" commands
' through SendCommandWithEcho, connect first when the link is closed, and close only links they
' opened; the revision and key getters cache non-empty answers. The sample period is a burst-rate
' divider times a decimation factor times an averaging counter, in cycles of a 60 MHz clock.
' SetSampleInterval has FindClosestInterval search those three counters under channel-count
' throughput limits, and stores them only if the result passes.
Imports System.IO
Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero.Storage
Imports System.ComponentModel
Imports System.Threading
Imports System.Text
Imports System.Timers
Imports System.Net.Sockets
Imports System.Net
Imports WindowsApplication1.Pribero.Trigger

Namespace Pribero.Devices
''' <summary>
''' One instance serves IDevice, IStorage and ITrigger at once. The storage and trigger settings are
''' plain fields of this object, and their setters only store values; no device command is sent when
''' they change.
''' </summary>
Public Class DI5108
    Implements IDevice
    Implements IStorage
    Implements ITrigger

    Friend Const ModelName As String = "DI-5108"
    ''' <summary>
    ''' Every interval in the class is a count of these clock cycles divided by this value. For
    ''' example, the default burst divider of 60000 with decimation and averaging of 1 gives 60000 /
    ''' 60,000,000 = 0.001 s.
    ''' </summary>
    Friend Const BASE_CLOCK_FREQUENCY As Double = 60000000  '60 MHZ base clock
    'Maximum burst rate counter value
    Friend Const MAX_BURST_COUNTER As Integer = 3000
    'Minimum burst rate counter value
    '60,000,000 / 160,000 = 375
    Friend Const MIN_BURST_COUNTER As Integer = 375

    ''' <summary>
    ''' These are the bounds of the decimation factor that FindClosestInterval searches. Together
    ''' with MAX_BURST_COUNTER and MAX_DECA_VALUE they cap the longest period at 3000 × 512 × 40000
    ''' / 60,000,000 = 1024 s, the maximum that GetSampleIntervalRange reports.
    ''' </summary>
    Friend Const MAX_DEC_VALUE As Integer = 512
    Friend Const MIN_DEC_VALUE As Integer = 1


    ''' <summary>
    ''' This is the upper bound of the averaging multiplier that FindClosestInterval searches. The
    ''' same method also reuses this 40000 as the total-rate cap while a frequency channel is
    ''' enabled.
    ''' </summary>
    Friend Const MAX_DECA_VALUE As Integer = 40000
    Friend Const MIN_DECA_VALUE As Integer = 1

    ''' <summary>
    ''' This is the total of samples per second over all enabled channels, and it equals 60,000,000
    ''' / 375, the rate at the smallest burst counter. SetSampleInterval rejects requests whose
    ''' channel count divided by the interval exceeds it, and MaxThroughput reports it while channel
    ''' 9 is disabled.
    ''' </summary>
    Friend Const MAX_THROUGHPUT As Double = 160000
    ''' <summary>
    ''' MaxThroughput reports this lower limit while the frequency channel at list index 9 is
    ''' enabled.
    ''' </summary>
    Friend Const MAX_THROUGHPUT_WITH_RATE As Double = 40000
    ''' <summary>
    ''' When any enabled channel implements IFrequency, FindClosestInterval starts its burst-counter
    ''' scan here instead of at 375. Because this equals MAX_BURST_COUNTER, only a divider of 3000
    ''' is then tried.
    ''' </summary>
    Friend Const MIN_BURST_COUNTER_WITH_RATE As Integer = 3000

    ''' <summary>
    ''' The DecimationFactor setter and FindClosestInterval1 clamp with this value. It holds the
    ''' same 512 as MAX_DEC_VALUE, which FindClosestInterval uses, so the two change together.
    ''' </summary>
    Friend Const _maxDecimationFactor As Integer = 512

    ''' <summary>
    ''' It is left empty here and set to 375..65535 by every constructor. The BurstRateDivider
    ''' setter stores only values this range contains.
    ''' </summary>
    Friend _burstRateDividerRange As New Range(Of Integer)

    'Hardware revision flags for channel functionality
    Friend Const HARDWARE_REV_STAND_ALONE_SUPPORTED As Integer = 78
    ''' <summary>
    ''' The thresholds are compared with the hardware revision text read as hexadecimal. A revision
    ''' "50" (0x50 = 80) therefore passes this test, while "4E" (0x4E = 78) passes only the
    ''' thresholds of 78.
    ''' </summary>
    Friend Const HARDWARE_REV_RECORD_ON_PU_SUPPORTED As Integer = 80
    ''' <summary>
    ''' It holds the same 78 as the stand-alone threshold. EthernetSupported compares against
    ''' HARDWARE_REV_STAND_ALONE_SUPPORTED, so changing only this constant leaves Ethernet detection
    ''' as it is.
    ''' </summary>
    Friend Const HARDWARE_REV_ETHERNET_SUPPORTED As Integer = 78
    'Firmware revision flag for UTC support
    Friend Const FIRMWARE_REV_UTC_SUPPORTED As Single = 1.39

    Private _Description As String
    Private _Running As Boolean
    ''' <summary>
    ''' It holds a LibUSBConnection from the USB constructors or a UDPConnection from the UDP
    ''' constructor or the Connection setter. The query methods test its runtime type with TypeOf
    ''' and cast it before each call.
    ''' </summary>
    Public WithEvents _Connection As IConnection
    ''' <summary>
    ''' This UdpClient is separate and is created with the object. Among the methods here only
    ''' GetHardwareRev2 reads it, by polling its Available count.
    ''' </summary>
    Public WithEvents _UDPListener As New UdpClient

    Friend _commandBuffer() As Byte
    Private _acquiring As Boolean = False

    Private _DataBuffer() As Short
    Private _asciData As String = ""
    ''' <summary>
    ''' The USB constructors copy the argument into this list. For UDP it holds the connection's
    ''' _SerialNumber. The SerialNumber setter replaces the list instance without copying it.
    ''' </summary>
    Friend _serialNumber As List(Of String)
    Private _dllName As String
    ''' <summary>
    ''' The UDP constructor sets it to 0, and GetSerialNumber sets it to 2 when a step outside its
    ''' inner Try fails. Otherwise it changes only through Status.
    ''' </summary>
    Friend _status As Integer = 0

    Private _ModelNumber As String = ModelName
    ''' <summary>
    ''' This is the cache for Key. An empty value means the key has not been read yet, so a failed
    ''' or empty GetKey reply is tried again on the next read.
    ''' </summary>
    Friend _key As String = ""

    Private _analogChannelsRange As New Range(Of Integer)
    Private _digitalChannelsRange As New Range(Of Integer)
    Private _rateChannelsRange As New Range(Of Integer)
    Private _counterChannelsRange As New Range(Of Integer)
    ''' <summary>
    ''' The SampleInterval setter, the UDP constructor (0.01 s) and SetSampleInterval write it. The
    ''' SampleInterval getter does not read it, because the reported interval is always derived from
    ''' the three counters below.
    ''' </summary>
    Private _sampleInterval As Double = 1I / 1000I
    Private _decimationFactor As Integer = 1
    ''' <summary>
    ''' The three counters below multiply into the sample period in base-clock cycles: 60000 × 1 × 1
    ''' cycles at 60 MHz gives the default 1 ms. SetSampleInterval rewrites all three together.
    ''' </summary>
    Private _burstrateDivider As Integer = 60000 / 1
    Private _averagingCounter As Integer = 1 'Enable averaging CIC filter
    ''' <summary>
    ''' This is the upper limit of the AveragingCounter setter. A larger value leaves the current
    ''' counter unchanged instead of being clamped to the limit.
    ''' </summary>
    Private _maxAveragingCounter As Integer = 32767
    ''' <summary>
    ''' This is the cached revision text, and empty means not read yet. A USB "timeout" reply is
    ''' stored as empty, so the next read asks the device again.
    ''' </summary>
    Private _HardwareRev As String = ""
    Private _StandaloneFlag As Boolean = False

    Private _connectionType As Type
    Private _ethernetSupportedFlag As Boolean = False
    Private _fileFormat As FileFormat = WindowsApplication1.Pribero.Storage.FileFormat.WHC
    Private _fileSize As Long = 0
    Private _recordingLength As Long = 0
    Private _recordingMode As RecordingMode


    Private _headerSize As Integer = 1536

    'Trigger properties
    Private _triggerChannel As Integer = 0
    Private _triggerIndex As Integer = 0
    Private _triggerHysteresis As Double = 0
    Private _triggerLevel As Double = 0
    Private _postTriggerLength As UInteger = 0
    Private _preTriggerLength As UInteger = 0
    Private _triggerReArm As Boolean = False
    Private _TriggerSlope As Integer = 0
    Private _triggerUnits As String = ""
    Private _triggerEnabled As Integer = 0
    ''' <summary>
    ''' Each constructor fills it from HYSTERESIS_VALUES. PossibleHysteresisValues hands out this
    ''' same list instance, so edits made by a caller also change it here.
    ''' </summary>
    Private _possibleHysteresisValues As New List(Of Double)
    Private _remoteStorageEnabled As Integer = 0
    Private _remoteStorageLevel As Integer = 0

    Private _firwareRev As String = ""
    Private _viewerAvailable As Boolean = False

    Private _sampleIntervalMode As Integer = 0
    ''' <summary>
    ''' Like _StandaloneFlag and _ethernetSupportedFlag, it is rewritten on every read of its
    ''' property, so the stored value is only the last result.
    ''' </summary>
    Private _recordOnPUSupportedFlag As Boolean = False
    Private _syncSupportedFlag As Boolean = True
    Private _UTCSupportFlag As Boolean = False
    Private _recordOnPowerUpFlag As Boolean = False
    ''' <summary>
    ''' The constructors build it in a fixed order: indices 0 to 7 are analog, 8 is digital, 9 is
    ''' frequency and 10 is counter. MaxThroughput reads index 9 as the frequency channel, so that
    ''' order must be kept.
    ''' </summary>
    Private _Channels As New List(Of IChannel)

    ''' <summary>
    ''' This table has keys 0 to 15. Its values are copied in enumeration order into
    ''' _possibleHysteresisValues by every constructor, and nothing else here reads the table.
    ''' </summary>
    Private HYSTERESIS_VALUES As New Dictionary(Of Integer, Integer) From {
        {0, 0},
        {1, 16},
        {2, 32},
        {3, 48},
        {4, 64},
        {5, 96},
        {6, 144},
        {7, 208},
        {8, 304},
        {9, 448},
        {10, 640},
        {11, 928},
        {12, 1344},
        {13, 1592},
        {14, 2816},
        {15, 4080}
    }

    ''' <summary>
    ''' It models one of the eight bipolar voltage inputs. The selected range is kept as
    ''' _inputRangeIndex into _possibleInputRanges; both InputRangeIndex and gGainIndex move that
    ''' index, and InputRange and gGainIndex read it back.
    ''' </summary>
    Private Class DI5108AnalogIn
        Implements IChannel
        Implements IAnalogVoltage
        Implements IIn
        Implements ISensor
        Implements IWelrovanChannel

        Private _number As Integer
        ''' <summary>
        ''' DataRange reports this signed 16-bit span, which stays fixed for the life of the
        ''' channel.
        ''' </summary>
        Private _dataRange As Range(Of Double) = New Range(Of Double)(-32768, 32767)
        Private _enabled As Boolean = False
        Private _oversamplingFactor As Double = 0
        Private _oversamplingMethod As KeyValuePair(Of Integer, String)
        Private _sampleRate As Double = 1
        Private _supportedTypes As New List(Of Type)
        Private _available As Boolean = True
        Private _inputRange As Range(Of Double) = New Range(Of Double)(-10, 10)
        ''' <summary>
        ''' The order matters: position i here pairs with position i of _possibleGainIndexes, so
        ''' ±0.5 V at position 4 goes with gain code 10.
        ''' </summary>
        Private _possibleInputRanges As New List(Of Range(Of Double))
        Private _sensorInputRange As New Range(Of Double)(-10, 10)
        Private _sensorOutputRange As New Range(Of Double)(-10, 10)
        Private _sensorOutputUnits As String = "Volts"
        Private _sensorInputUnits As String = "Volts"
        Private _annotation As String = " "
        ''' <summary>
        ''' Its keys are the codes held in OversamplingMethod. The constructors and Initialize
        ''' select ElementAt(1), which for this table enumerates as {0, "Average/CIC"}.
        ''' </summary>
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {
            {8, "Last Point"},
            {0, "Average/CIC"},
            {1, "Max"},
            {2, "Min"}
            }
        Private _units As String = "Volts"
        Private _m As Double = 1
        Private _b As Double = 0
        Private _changedFlag As Boolean = False
        Private _windowSlope As Single = 1
        Private _windowOffset As Single = 0
        ''' <summary>
        ''' Every constructor overwrites this field default with the slope computed for the ±10 V
        ''' range.
        ''' </summary>
        Private _euSlope As Double = 10 / (2 ^ 13)
        Private _euOffset As Double = 0
        Private _engineeringUnits As String = "Volts"
        Private _physicalChannel As Integer = 1
        Private _mvFullScaleIndex As Integer = 1
        Private _gainIndex As Integer = 0
        Private _acquisitionMode As Integer = 1
        Private _thermocoupleIndex As Integer = 0

        Private _inputRangeIndex As Integer = 0
        ''' <summary>
        ''' It holds the gain code reported for each input range, matched by position. The
        ''' gGainIndex setter searches this list, and its getter indexes the list with
        ''' _inputRangeIndex.
        ''' </summary>
        Private _possibleGainIndexes As New List(Of Integer) From {0, 1, 2, 3, 10, 4}

        ''' <summary>
        ''' It builds the six ranges, then sets the default ±10 V range and its scaling. The
        ''' physical channel equals the channel number, and the acquisition mode becomes 0 instead
        ''' of the field default of 1.
        ''' </summary>
        Public Sub New(ByVal number As Integer)
            _number = number

            'Create possible input ranges
            _possibleInputRanges.Add(New Range(Of Double)(-10, 10)) 'Analog input required by Sensor Class
            _possibleInputRanges.Add(New Range(Of Double)(-5, 5))
            _possibleInputRanges.Add(New Range(Of Double)(-2, 2))
            _possibleInputRanges.Add(New Range(Of Double)(-1, 1))
            _possibleInputRanges.Add(New Range(Of Double)(-0.5, 0.5))
            _possibleInputRanges.Add(New Range(Of Double)(-0.2, 0.2))


            'Supported types is populated by senors that are present during "Channel Discovery"
            _supportedTypes.Add(GetType(DI5108AnalogIn))

            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)

            _changedFlag = True

            _inputRange = New Range(Of Double)(-10, 10)
            _windowSlope = 1
            _windowOffset = 0
            ' The slope is the full span over 2^14 counts: (10 − (−10)) / 16384 ≈ 0.00122 per
            ' count for ±10 V. The offset is the range midpoint over 2^15, which is 0 for any
            ' range centred on zero.
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2 ^ 14)
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "Volts"
            _physicalChannel = number
            _mvFullScaleIndex = 1
            _gainIndex = 0
            _acquisitionMode = 0
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' It repeats the setup of the numbered constructor. Number reads back _number, which is
        ''' still 0 here, so both the channel number and the physical channel end up 0.
        ''' </summary>
        Public Sub New()
            _number = Number

            'Create possible input ranges
            _possibleInputRanges.Add(New Range(Of Double)(-10, 10)) 'Analog input required by Sensor Class
            _possibleInputRanges.Add(New Range(Of Double)(-5, 5))
            _possibleInputRanges.Add(New Range(Of Double)(-2, 2))
            _possibleInputRanges.Add(New Range(Of Double)(-1, 1))
            _possibleInputRanges.Add(New Range(Of Double)(-0.5, 0.5))
            _possibleInputRanges.Add(New Range(Of Double)(-0.2, 0.2))

            'Supported types is populated by senors that are present during "Channel Discovery"
            _supportedTypes.Add(GetType(DI5108AnalogIn))

            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)

            _changedFlag = True

            _inputRange = New Range(Of Double)(-10, 10)
            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2 ^ 14)
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "Volts"
            _physicalChannel = Number
            _mvFullScaleIndex = 1
            _gainIndex = 0
            _acquisitionMode = 0
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' It returns 0 after restoring the defaults, or −1 after logging an exception. It also
        ''' copies the ±10 V range into the sensor input and output ranges, which the constructors
        ''' leave at their field defaults.
        ''' </summary>
        Public Function Initialize() As Integer Implements IChannel.Initialize
            Initialize = 0
            Try
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                ' _inputRangeIndex is reset here as well, because the InputRange getter copies
                ' from that index.
                _inputRangeIndex = 0
                _inputRange = New Range(Of Double)(-10, 10)
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2 ^ 14)
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
                _engineeringUnits = "Volts"
                _physicalChannel = Number
                _mvFullScaleIndex = 1
                _gainIndex = 0
                _acquisitionMode = 0
                _thermocoupleIndex = 0

                'Sensor Properties
                _sensorInputRange.Maximum = _inputRange.Maximum
                _sensorInputRange.Minimum = _inputRange.Minimum
                _sensorOutputRange.Maximum = _inputRange.Maximum
                _sensorOutputRange.Minimum = _inputRange.Minimum
            Catch ex As Exception
                Initialize = -1
                ' logText, logFileName and SaveToLogFile are shared logging members declared
                ' outside this class. Every catch block here writes the same "Error in" text with
                ' the failing method name, the message and the stack trace.
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                    ex.Message & vbCrLf & _
                    ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
        End Function

        Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _dataRange
            End Get
        End Property

        ''' <summary>
        ''' SetSampleInterval and FindClosestInterval count the enabled channels, so enabling more
        ''' channels raises the shortest interval those methods accept.
        ''' </summary>
        Public Property Enabled() As Boolean Implements IChannel.Enabled
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the channel number
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Number() As Integer Implements IChannel.Number
            Get
                Return _number
            End Get
        End Property

        Public Property OversamplingFactor() As Double Implements IChannel.OversamplingFactor
            Get
                Return _oversamplingFactor
            End Get

            Set(ByVal value As Double)
                _oversamplingFactor = value
            End Set
        End Property

        ''' <summary>
        ''' The value is stored as given; a pair that is not in PossibleReportingMethods is not
        ''' rejected.
        ''' </summary>
        Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
            Get
                Return _oversamplingMethod
            End Get
            Set(ByVal value As KeyValuePair(Of Integer, String))
                _oversamplingMethod = value
            End Set
        End Property

        Public Property Annotation() As String Implements IChannel.Annotation
            Get
                Return _annotation
            End Get
            Set(ByVal value As String)
                _annotation = value
            End Set
        End Property

        Public Property Units() As String Implements IChannel.Units
            Get
                Units = _units
            End Get
            Set(ByVal value As String)
                ' At most five characters are kept, so "Millivolts" becomes "Milli". Shorter text
                ' is stored unpadded, unlike engineeringUnits, and a Nothing value throws on
                ' Count.
                If value.Count > 5 Then
                    Dim truncatedUnits As String = value.Substring(0, 5)
                    _units = truncatedUnits
                Else
                    _units = value
                End If
            End Set
        End Property

        Public ReadOnly Property SupportedTypes() As List(Of Type) Implements IChannel.SupportedTypes
            Get
                ' It returns a copy, so callers cannot add types to this channel's own list. That
                ' list holds only this class's type.
                Dim Types As New List(Of Type)(_supportedTypes)
                Return Types
            End Get
        End Property

        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                ' The Boolean field converts to Integer, so True is reported as −1, not 1.
                Return _available
            End Get
        End Property

        Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
            Get
                Return _inputRangeIndex
            End Get
            Set(value As Integer)
                ' Indexes outside 0..5 are ignored without notice; for example, 6 or −1 leave the
                ' current range in place.
                If value >= 0 And value < PossibleInputRanges.Count Then _inputRangeIndex = value
            End Set
        End Property

        Public Property InputRange() As Range(Of Double) Implements IIn.InputRange
            Get
                ' The getter copies the bounds of the selected range into _inputRange and returns
                ' that same object, so its values follow _inputRangeIndex at each read. The setter
                ' ignores assignments; a range is chosen through InputRangeIndex or gGainIndex.
                _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
                _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                Return _inputRange
            End Get
            Set(ByVal value As Range(Of Double))
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                ' It returns the internal list, not a copy, so edits by a caller change the ranges
                ' that InputRange and gGainIndex use.
                Return _possibleInputRanges
            End Get
        End Property

        Public ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
            Get
                Return _possibleOversamplingModes
            End Get
        End Property

        Public Property SensorInputRange() As Range(Of Double) Implements ISensor.SensorInputRange
            Get
                Return _sensorInputRange
            End Get
            Set(ByVal value As Range(Of Double))
                ' The bounds are copied into the existing object rather than keeping the caller's
                ' instance, so a reference obtained earlier sees the new values.
                _sensorInputRange.Maximum = value.Maximum
                _sensorInputRange.Minimum = value.Minimum
            End Set
        End Property

        Public Property SensorOutputRange() As Range(Of Double) Implements ISensor.SensorOutputRange
            Get
                Return _sensorOutputRange
            End Get
            Set(ByVal value As Range(Of Double))
                _sensorOutputRange.Maximum = value.Maximum
                _sensorOutputRange.Minimum = value.Minimum
            End Set
        End Property

        Public Property SensorOutputUnits() As String Implements ISensor.SensorOutputUnits
            Get
                Return _sensorOutputUnits
            End Get
            Set(ByVal value As String)
                _sensorOutputUnits = value
            End Set
        End Property

        Public Property SensorUnits() As String Implements ISensor.SensorUnits
            Get
                Return _sensorInputUnits
            End Get
            Set(ByVal value As String)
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

        ''' <summary>
        ''' The constructors and Initialize set it to True. Only assignments through this property
        ''' clear it.
        ''' </summary>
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
                ' The mask keeps the low eight bits, and since value is already a Byte it stores
                ' the value unchanged.
                _acquisitionMode = (value And &HFF)
            End Set
        End Property

        Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
            Get
                ' It reports the gain code for the current range index: index 4 (±0.5 V) gives 10,
                ' and index 5 (±0.2 V) gives 4.
                Return _possibleGainIndexes(_inputRangeIndex)
            End Get
            Set(value As Byte)
                ' The setter finds the position of the code in _possibleGainIndexes and selects
                ' the range at that position. Code 10 stops the loop at i = 4, which selects ±0.5
                ' V. An unknown code such as 7 runs the loop to completion, which leaves i = 6,
                ' equal to Count, so the else branch falls back to ±10 V.
                Dim i As Integer = 0
                _gainIndex = ((value) And &HFFFF)
                For i = 0 To (_possibleGainIndexes.Count - 1)
                    If (_gainIndex = _possibleGainIndexes(i)) Then
                        Exit For
                    End If
                Next
                If i < _possibleGainIndexes.Count Then
                    _inputRangeIndex = i
                Else
                    _inputRangeIndex = 0
                End If
                _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
            End Set
        End Property

        Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
            Get
                Return _engineeringUnits
            End Get
            Set(value As String)
                ' It always stores exactly five characters: "Volts" is kept, "V" gets four
                ' trailing spaces, "" becomes five spaces, and longer text is cut to five. A
                ' Nothing value throws on Length.
                If (value.Length > 5) Then
                    _engineeringUnits = value.Substring(0, 5)
                ElseIf (value.Length < 1) Then
                    _engineeringUnits = Space(5)
                Else
                    _engineeringUnits = (value + Space((5 - value.Length)))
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

        ''' <summary>
        ''' The constructors and Initialize derive these from the range. Selecting another range
        ''' later through InputRangeIndex or gGainIndex does not recompute euSlope or euOffset.
        ''' </summary>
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
                _mvFullScaleIndex = (value And &HFF)
            End Set
        End Property

        Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
            Get
                Return _physicalChannel
            End Get
            Set(value As Byte)
                _physicalChannel = (value And &HFF)
            End Set
        End Property

        Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
            Get
                Return _thermocoupleIndex
            End Get
            Set(value As Byte)
                _thermocoupleIndex = (value And &HFF)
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
        ''' Analog and digital inputs report False here, while the counter and frequency inputs
        ''' report True; none of them stores an assigned value.
        ''' </summary>
        Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
            Get
                Return False
            End Get
            Set(value As Boolean)
                'no effect
            End Set
        End Property

        Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
            Get
                Return False
            End Get
            Set(value As Boolean)
                'no effect
            End Set
        End Property

        ''' <summary>
        ''' It is always False, and every possible range of this class is symmetric about zero.
        ''' </summary>
        Public Property unipolarFlag As Boolean Implements IAnalogVoltage.unipolarFlag
            Get
                Return False
            End Get
            Set(value As Boolean)
                'no effect
            End Set
        End Property
    End Class

    ''' <summary>
    ''' It models the single digital input, which the device constructors number 8. It has one fixed
    ''' range of −128..128 and reports 0 for InputRangeIndex. It ignores writes to acquisitionMode,
    ''' while gGainIndex stores and returns the raw code.
    ''' </summary>
    Private Class DI5108DigitalIn
        Implements IChannel
        Implements IDigital
        Implements IIn
        Implements IWelrovanChannel

        Private _number As Integer
        Private _priberoRange As Range(Of Double) = New Range(Of Double)(-32768, 32767)
        Private _enabled As Boolean = False
        Private _oversamplingFactor As Double = 0
        Private _oversamplingMethod As KeyValuePair(Of Integer, String)
        Private _sampleRate As Double = 1
        Private _supportedTypes As New List(Of Type)
        Private _available As Boolean = True
        Private _inputRange As Range(Of Double) = New Range(Of Double)(-128, 128)
        Private _possibleInputRanges As New List(Of Range(Of Double))
        Private _iODirection As Integer = 0
        Private _annotation As String = " "
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {
            {8, "Last Point"},
            {0, "Average/CIC"},
            {1, "Max"},
            {2, "Min"}
            }
        Private _units As String = "LSB  "
        ''' <summary>
        ''' Ports reports this span, and its setter replaces the instance with the caller's object.
        ''' </summary>
        Private _ports As New Range(Of Integer)(0, 6)
        Private _changedFlag As Boolean = False
        Private _windowSlope As Single = 1
        Private _windowOffset As Single = 0
        Private _euSlope As Double = 10 / (2 ^ 13)
        Private _euOffset As Double = 0
        Private _engineeringUnits As String = "LSB  "
        Private _physicalChannel As Integer = 9
        Private _mvFullScaleIndex As Integer = 0
        Private _gainIndex As Integer = 0
        Private _acquisitionMode As Integer = 40
        Private _thermocoupleIndex As Integer = 0

        ''' <summary>
        ''' The −128..128 range gives euSlope = 256 / 16384 = 0.015625 and euOffset = 0, and the
        ''' acquisition mode is set to 40.
        ''' </summary>
        Public Sub New(ByVal number As Integer)
            _number = number

            'Create possible input ranges
            _possibleInputRanges.Add(New Range(Of Double)(-128, 128)) 'Analog input required by Sensor Class

            'Supported types is populated by senors that are present during "Channel Discovery"
            _supportedTypes.Add(GetType(DI5108DigitalIn))

            _iODirection = 0
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum

            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2 ^ 14)
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "LSB  "
            _physicalChannel = number
            _mvFullScaleIndex = 0
            _gainIndex = 0
            _acquisitionMode = 40
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' Unlike the analog class, this constructor never assigns _number, so Number and
        ''' physicalChannel are both 0.
        ''' </summary>
        Public Sub New()
            'Create possible input ranges
            _possibleInputRanges.Add(New Range(Of Double)(-128, 128)) 'Analog input required by Sensor Class

            'Supported types is populated by senors that are present during "Channel Discovery"
            _supportedTypes.Add(GetType(DI5108DigitalIn))

            _iODirection = 0
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum

            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2 ^ 14)
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "LSB  "
            _physicalChannel = Number
            _mvFullScaleIndex = 0
            _gainIndex = 0
            _acquisitionMode = 40
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' It restores the constructor defaults, including direction 0, and returns 0; after
        ''' logging an exception it returns −1.
        ''' </summary>
        Public Function Initialize() As Integer Implements IChannel.Initialize
            Initialize = 0
            Try
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2 ^ 14)
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
                _engineeringUnits = "LSB"
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = 40
                _thermocoupleIndex = 0
            Catch ex As Exception
                Initialize = -1
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                    ex.Message & vbCrLf & _
                    ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
        End Function

        Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _priberoRange
            End Get
        End Property

        Public Property Enabled() As Boolean Implements IChannel.Enabled
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the channel number
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Number() As Integer Implements IChannel.Number
            Get
                Return _number
            End Get
        End Property

        Public Property OversamplingFactor() As Double Implements IChannel.OversamplingFactor
            Get
                Return _oversamplingFactor
            End Get
            Set(ByVal value As Double)
                _oversamplingFactor = value
            End Set
        End Property

        Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
            Get
                Return _oversamplingMethod
            End Get

            Set(ByVal value As KeyValuePair(Of Integer, String))
                _oversamplingMethod = value
            End Set
        End Property

        Public Property Annotation() As String Implements IChannel.Annotation
            Get
                Return _annotation
            End Get
            Set(ByVal value As String)
                _annotation = value
            End Set
        End Property

        ''' <summary>
        ''' The units stay fixed at the constructor value; assignments are ignored.
        ''' </summary>
        Public Property Units() As String Implements IChannel.Units
            Get
                Return _units
            End Get
            Set(ByVal value As String)
            End Set
        End Property

        Public ReadOnly Property SupportedTypes() As List(Of Type) Implements IChannel.SupportedTypes
            Get
                Dim Types As New List(Of Type)(_supportedTypes)
                Return Types
            End Get
        End Property

        ''' <summary>
        ''' The direction is stored as given with no range check, and Initialize resets it to 0.
        ''' </summary>
        Public Property Direction() As Integer Implements IDigital.Direction
            Get
                Return _iODirection
            End Get
            Set(ByVal value As Integer)
                _iODirection = value
            End Set
        End Property

        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                Return _available
            End Get
        End Property

        ''' <summary>
        ''' The setter copies any bounds into _inputRange, so the range can move away from the
        ''' single possible range; euSlope and euOffset are not recomputed.
        ''' </summary>
        Public Property InputRange() As Range(Of Double) Implements IIn.InputRange
            Get
                Return _inputRange
            End Get
            Set(ByVal value As Range(Of Double))
                _inputRange.Maximum = value.Maximum
                _inputRange.Minimum = value.Minimum
            End Set
        End Property

        Public Property Ports() As Range(Of Integer) Implements IDigital.Ports
            Get
                Return _ports
            End Get
            Set(ByVal value As Range(Of Integer))
                _ports = value
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Return _possibleInputRanges
            End Get
        End Property

        Public ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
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
                'no effect
            End Set
        End Property

        Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
            Get
                Return _gainIndex
            End Get
            Set(value As Byte)
                ' The code is stored directly; the mask does not change a Byte, and no range is
                ' selected.
                _gainIndex = (value And &HFFFF)
            End Set
        End Property

        Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
            Get
                Return 0
            End Get
            Set(value As Integer)
                'No Effect
            End Set
        End Property

        Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
            Get
                Return _engineeringUnits
            End Get
            Set(value As String)
                If (value.Length > 5) Then
                    _engineeringUnits = value.Substring(0, 5)
                ElseIf (value.Length < 1) Then
                    _engineeringUnits = Space(5)
                Else
                    _engineeringUnits = (value + Space((5 - value.Length)))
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
                _mvFullScaleIndex = (value And &HFF)
            End Set
        End Property

        Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
            Get
                Return _physicalChannel
            End Get
            Set(value As Byte)
                _physicalChannel = (value And &HFF)
            End Set
        End Property

        Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
            Get
                Return _thermocoupleIndex
            End Get
            Set(value As Byte)
                _thermocoupleIndex = (value And &HFF)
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
    ''' It models the counter input, which the device constructors number 10. Its range of 0..65536
    ''' is fixed, the gain code stays 16, and the setters of InputRange, Direction, Units,
    ''' acquisitionMode and gGainIndex ignore assignments.
    ''' </summary>
    Private Class DI5108CounterIn
        Implements IChannel
        Implements IDigital
        Implements IIn
        Implements ICounter
        Implements IWelrovanChannel

        Private _number As Integer
        Private _dataRange As Range(Of Double) = New Range(Of Double)(-32768, 32767)
        Private _enabled As Boolean = False
        Private _oversamplingFactor As Double = 0
        Private _oversamplingMethod As KeyValuePair(Of Integer, String)
        Private _sampleRate As Double = 1
        Private _supportedTypes As New List(Of Type)
        Private _available As Boolean = True
        Private _inputRange As Range(Of Double) = New Range(Of Double)(0, 65536)
        Private _possibleInputRanges As New List(Of Range(Of Double))
        Private _iODirection As Integer
        Private _annotation As String = "Cnts"
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {
            {8, "Last Point"},
            {0, "Average/CIC"},
            {1, "Max"},
            {2, "Min"}
            }
        Private _units As String = ""
        Private _ports As New Range(Of Integer)(3, 3)
        Private _changedFlag As Boolean = False
        Private _windowSlope As Single = 1
        Private _windowOffset As Single = 0
        Private _euSlope As Double = 10 / (2 ^ 13)
        Private _euOffset As Double = 0
        Private _engineeringUnits As String = "Cnts"
        Private _physicalChannel As Integer = 1
        Private _mvFullScaleIndex As Integer = 0
        Private _gainIndex As Integer = 16
        Private _acquisitionMode As Integer = 102
        Private _thermocoupleIndex As Integer = 0


        ''' <summary>
        ''' The unsigned range 0..65536 gives euSlope = 65536 / 16384 = 4 and euOffset = 65536 /
        ''' 32768 = 2, so its offset is not zero, unlike the symmetric analog and digital ranges.
        ''' </summary>
        Public Sub New(ByVal number As Integer)
            _number = number

            'Create possible input ranges
            _possibleInputRanges.Add(New Range(Of Double)(0, 65536)) 'Analog input required by Sensor Class

            'Supported types is populated by senors that are present during "Channel Discovery"
            _supportedTypes.Add(GetType(DI5108CounterIn))

            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _iODirection = 0
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2 ^ 14)
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "Cnts"
            _physicalChannel = number
            _mvFullScaleIndex = 0
            _gainIndex = 16
            _acquisitionMode = 102
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' _number is not assigned here, so Number and physicalChannel are both 0.
        ''' </summary>
        Public Sub New()
            'Create possible input ranges
            _possibleInputRanges.Add(New Range(Of Double)(0, 65536)) 'Analog input required by Sensor Class

            'Supported types is populated by senors that are present during "Channel Discovery"
            _supportedTypes.Add(GetType(DI5108CounterIn))

            _iODirection = 0
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange.Maximum = _possibleInputRanges(0).Maximum
            _inputRange.Minimum = _possibleInputRanges(0).Minimum
            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2 ^ 14)
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "Cnts"
            _physicalChannel = Number
            _mvFullScaleIndex = 0
            _gainIndex = 16
            _acquisitionMode = 102
            _thermocoupleIndex = 0
        End Sub

        Public Function Initialize() As Integer Implements IChannel.Initialize
            Initialize = 0
            Try
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2 ^ 14)
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
                _engineeringUnits = "Cnts"
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 16
                _acquisitionMode = 102
                _thermocoupleIndex = 0
            Catch ex As Exception
                Initialize = -1
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                    ex.Message & vbCrLf & _
                    ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
        End Function

        Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _dataRange
            End Get
        End Property

        Public Property Enabled() As Boolean Implements IChannel.Enabled
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the channel number
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Number() As Integer Implements IChannel.Number
            Get
                Return _number
            End Get
        End Property

        Public Property OversamplingFactor() As Double Implements IChannel.OversamplingFactor
            Get
                Return _oversamplingFactor
            End Get
            Set(ByVal value As Double)
                _oversamplingFactor = value
            End Set
        End Property

        Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
            Get
                Return _oversamplingMethod
            End Get
            Set(ByVal value As KeyValuePair(Of Integer, String))
                _oversamplingMethod = value
            End Set
        End Property

        Public Property Annotation() As String Implements IChannel.Annotation
            Get
                Return _annotation
            End Get
            Set(ByVal value As String)
                _annotation = value
            End Set
        End Property

        Public Property Units() As String Implements IChannel.Units
            Get
                Return _units
            End Get
            Set(ByVal value As String)
            End Set
        End Property

        Public ReadOnly Property SupportedTypes() As List(Of Type) Implements IChannel.SupportedTypes
            Get
                Dim Types As New List(Of Type)(_supportedTypes)
                Return Types
            End Get
        End Property

        Public Property Direction() As Integer Implements IDigital.Direction
            Get
                Return _iODirection
            End Get
            Set(ByVal value As Integer)
            End Set
        End Property

        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                Return _available
            End Get
        End Property

        Public Property InputRange() As Range(Of Double) Implements IIn.InputRange
            Get
                Return _inputRange

            End Get
            Set(ByVal value As Range(Of Double))
            End Set
        End Property

        Public Property Ports() As Range(Of Integer) Implements IDigital.Ports
            Get
                Return _ports
            End Get
            Set(ByVal value As Range(Of Integer))
                _ports = value
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Return _possibleInputRanges
            End Get
        End Property

        Public ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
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
                'no effect
            End Set
        End Property

        ''' <summary>
        ''' The constructors and Initialize fix the gain code at 16; writes do not change it.
        ''' </summary>
        Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
            Get
                Return _gainIndex
            End Get
            Set(value As Byte)
                'NO EFFECT
            End Set
        End Property

        Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
            Get
                Return 0
            End Get
            Set(value As Integer)
                'no effect
            End Set
        End Property

        Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
            Get
                Return _engineeringUnits
            End Get
            Set(value As String)
                If (value.Length > 5) Then
                    _engineeringUnits = value.Substring(0, 5)
                ElseIf (value.Length < 1) Then
                    _engineeringUnits = Space(5)
                Else
                    _engineeringUnits = (value + Space((5 - value.Length)))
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
                _mvFullScaleIndex = (value And &HFF)
            End Set
        End Property

        Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
            Get
                Return _physicalChannel
            End Get
            Set(value As Byte)
                _physicalChannel = (value And &HFF)
            End Set
        End Property

        Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
            Get
                Return _thermocoupleIndex
            End Get
            Set(value As Byte)
                _thermocoupleIndex = (value And &HFF)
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
        ''' The counter and frequency inputs report True here, and analog and digital inputs report
        ''' False; assignments are ignored.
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
    ''' It models the frequency input, which the device constructors number 9. FindClosestInterval
    ''' detects it through IFrequency and MaxThroughput through index 9. Its ten ranges run from
    ''' 0..10000 down to 0..10 and pair by position with gain codes 3 to 12, which gGainIndex and
    ''' InputRangeIndex select.
    ''' </summary>
    Private Class DI5108FrequencyIn
        Implements IChannel
        Implements IIn
        Implements IFrequency
        Implements IDigital
        Implements IWelrovanChannel

        Private _number As Integer
        Private _dataRange As Range(Of Double) = New Range(Of Double)(-32768, 32767)
        Private _enabled As Boolean = False
        Private _oversamplingFactor As Double = 0
        Private _oversamplingMethod As KeyValuePair(Of Integer, String)
        Private _sampleRate As Double = 1
        Private _supportedTypes As New List(Of Type)
        Private _available As Boolean = True
        Private _inputRange As Range(Of Double) = New Range(Of Double)(0, 65536)
        Private _iODirection As Integer
        Private _rate As Double = 10000
        Private _possibleFrequencyRanges As New List(Of Range(Of Double))
        Private _annotation As String = " "
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {
            {8, "Last Point"},
            {0, "Average/CIC"},
            {1, "Max"},
            {2, "Min"}
            }
        ''' <summary>
        ''' The Rate setter looks up the gain code here. For example, 10000 gives 3, which matches
        ''' position 0 of _possibleGainIndexes and the range 0..10000.
        ''' </summary>
        Private _frequencyIndex As New Dictionary(Of Integer, Integer) From {
            {50000, 1},
            {20000, 2},
            {10000, 3},
            {5000, 4},
            {2000, 5},
            {1000, 6},
            {500, 7},
            {200, 8},
            {100, 9},
            {50, 10},
            {20, 11},
            {10, 12}
            }
        Private _units As String = "Hz"
        Private _ports As New Range(Of Integer)(2, 2)
        Private _changedFlag As Boolean = False
        Private _windowSlope As Single = 1
        Private _windowOffset As Single = 0
        Private _euSlope As Double = 10 / (2 ^ 13)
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
        ''' Position i pairs with _possibleFrequencyRanges(i): code 3 goes with 0..10000 and code 12
        ''' with 0..10.
        ''' </summary>
        Private _possibleGainIndexes As New List(Of Integer) From {3, 4, 5, 6, 7, 8, 9, 10, 11, 12}

        ''' <summary>
        ''' The default range 0..10000 gives euSlope = 10000 / 16384 ≈ 0.61 and euOffset = 10000 /
        ''' 32768 ≈ 0.305, with gain code 3.
        ''' </summary>
        Public Sub New(ByVal number As Integer)
            _number = number


            'Create possible input ranges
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

            'Supported types is populated by senors that are present during "Channel Discovery"
            _supportedTypes.Add(GetType(DI5108FrequencyIn))

            _iODirection = 0
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            ' _inputRange becomes a new object while _inputRangeIndex stays 0, which points at the
            ' same bounds of 0..10000.
            _inputRange = New Range(Of Double)(0, 10000)
            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2 ^ 14)
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "Hz"
            _physicalChannel = number
            _mvFullScaleIndex = 0
            _gainIndex = 3
            _acquisitionMode = 101
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' _number is not assigned here, so Number and physicalChannel are both 0.
        ''' </summary>
        Public Sub New()
            'Create possible input ranges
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

            'Supported types is populated by senors that are present during "Channel Discovery"
            _supportedTypes.Add(GetType(DI5108FrequencyIn))

            _iODirection = 0
            _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
            _changedFlag = True
            _inputRange = New Range(Of Double)(0, 10000)
            _windowSlope = 1
            _windowOffset = 0
            _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2 ^ 14)
            _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
            _engineeringUnits = "Hz"
            _physicalChannel = Number
            _mvFullScaleIndex = 0
            _gainIndex = 3
            _acquisitionMode = 101
            _thermocoupleIndex = 0
        End Sub

        ''' <summary>
        ''' It replaces _inputRange with a new 0..10000 object, so an object obtained earlier from
        ''' InputRange no longer tracks this channel. It returns 0, or −1 after logging an
        ''' exception.
        ''' </summary>
        Public Function Initialize() As Integer Implements IChannel.Initialize
            Initialize = 0
            Try
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(0, 10000)
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2 ^ 14)
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2 ^ 15)
                _engineeringUnits = "Hz"
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 3
                _acquisitionMode = 101
                _thermocoupleIndex = 0
            Catch ex As Exception
                Initialize = -1
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                    ex.Message & vbCrLf & _
                    ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
        End Function

        Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
            Get
                Return _dataRange
            End Get
        End Property

        Public Property Enabled() As Boolean Implements IChannel.Enabled
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the channel number
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Number() As Integer Implements IChannel.Number
            Get
                Return _number
            End Get
        End Property

        Public Property OversamplingFactor() As Double Implements IChannel.OversamplingFactor
            Get
                Return _oversamplingFactor
            End Get
            Set(ByVal value As Double)
                _oversamplingFactor = value
            End Set
        End Property

        Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
            Get
                Return _oversamplingMethod
            End Get
            Set(ByVal value As KeyValuePair(Of Integer, String))
                _oversamplingMethod = value
            End Set
        End Property

        Public Property Annotation() As String Implements IChannel.Annotation
            Get
                Return _annotation
            End Get
            Set(ByVal value As String)
                _annotation = value
            End Set
        End Property

        Public Property Units() As String Implements IChannel.Units
            Get
                Return _units
            End Get
            Set(ByVal value As String)
            End Set
        End Property

        Public ReadOnly Property SupportedTypes() As List(Of Type) Implements IChannel.SupportedTypes
            Get
                Dim Types As New List(Of Type)(_supportedTypes)
                Return Types
            End Get
        End Property

        Public Property Direction() As Integer Implements IDigital.Direction
            Get
                Return _iODirection
            End Get
            Set(ByVal value As Integer)
            End Set
        End Property

        Public ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                Return _available
            End Get
        End Property

        Public Property InputRange() As Range(Of Double) Implements IIn.InputRange
            Get
                Return _inputRange

            End Get
            Set(ByVal value As Range(Of Double))
                ' The bounds are copied into the current object; euSlope and euOffset keep their
                ' earlier values.
                _inputRange.Maximum = value.Maximum
                _inputRange.Minimum = value.Minimum
            End Set
        End Property

        Public Property Ports() As Range(Of Integer) Implements IDigital.Ports
            Get
                Return _ports
            End Get
            Set(ByVal value As Range(Of Integer))
                _ports = value
            End Set
        End Property

        Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                Return _possibleFrequencyRanges
            End Get
        End Property

        Public ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
            Get
                Return _possibleOversamplingModes
            End Get
        End Property

        Public Property Rate() As Double Implements IFrequency.Rate
            Get
                Return _rate
            End Get
            Set(ByVal value As Double)
                ' The rate is stored first and then converted to an Integer key for the lookup. A
                ' rate that is not a key, for example 3000, throws KeyNotFoundException after
                ' _rate has already changed.
                _rate = value
                _gainIndex = _frequencyIndex(_rate)
            End Set
        End Property

        ''' <summary>
        ''' This is the same list instance that PossibleInputRanges returns, so both views change
        ''' together.
        ''' </summary>
        Public ReadOnly Property SupportedFrequencyRanges() As List(Of Range(Of Double)) Implements IFrequency.SupportedFrequencyRanges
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
                'no effect
            End Set
        End Property

        Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
            Get
                ' It reports the code at _inputRangeIndex; the _gainIndex that the setters store
                ' is not read here.
                Return _possibleGainIndexes(_inputRangeIndex)
            End Get
            Set(value As Byte)
                ' The setter searches the ten codes. A match selects that position, so code 5
                ' gives index 2 and 0..2000; no match falls back to index 0 and 0..10000. The
                ' bounds are copied into the current _inputRange object.
                Dim foundMatch As Boolean = False
                Dim i As Integer = 0
                _gainIndex = ((value) And &HFFFF)
                For i = 0 To (_possibleGainIndexes.Count - 1)
                    If (_gainIndex = _possibleGainIndexes(i)) Then
                        foundMatch = True
                        Exit For
                    End If
                Next
                If foundMatch Then
                    _inputRangeIndex = i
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
                ' Only 0..9 is accepted, and any other value is ignored.
                If value >= 0 And value < PossibleInputRanges.Count Then _inputRangeIndex = value
            End Set
        End Property

        Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
            Get
                Return _engineeringUnits
            End Get
            Set(value As String)
                If (value.Length > 5) Then
                    _engineeringUnits = value.Substring(0, 5)
                ElseIf (value.Length < 1) Then
                    _engineeringUnits = Space(5)
                Else
                    _engineeringUnits = (value + Space((5 - value.Length)))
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
                _mvFullScaleIndex = (value And &HFF)
            End Set
        End Property

        Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
            Get
                Return _physicalChannel
            End Get
            Set(value As Byte)
                _physicalChannel = (value And &HFF)
            End Set
        End Property

        Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
            Get
                Return _thermocoupleIndex
            End Get
            Set(value As Byte)
                _thermocoupleIndex = (value And &HFF)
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

    ''' <summary>
    ''' It builds a LibUSBConnection for the first serial number, copies the whole list, sets the
    ''' channel and divider ranges, and creates the eleven channels. An empty list throws on
    ''' serialNumber(0).
    ''' </summary>
    Public Sub New(ByVal myUSBDevice As LibUsbDotNet.Main.UsbRegistry, ByVal serialNumber As List(Of String))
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
        ' BurstRateDivider uses these bounds, which run from the 375 minimum up to 65535.
        _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
        ' The analog channels 0 to 7 are added first, so each list index equals its channel
        ' number; the digital, frequency and counter inputs follow as 8, 9 and 10.
        For i As Integer = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
            Dim es As DI5108AnalogIn = New DI5108AnalogIn(i)
            _Channels.Add(es)
        Next
        Dim di As DI5108DigitalIn = New DI5108DigitalIn(_analogChannelsRange.Maximum + 1)
        _Channels.Add(di)
        Dim fi As DI5108FrequencyIn = New DI5108FrequencyIn(_analogChannelsRange.Maximum + 2)
        _Channels.Add(fi)
        Dim ci As DI5108CounterIn = New DI5108CounterIn(_analogChannelsRange.Maximum + 3)
        _Channels.Add(ci)

        ' Clearing before the refill makes the list hold each value of HYSTERESIS_VALUES exactly
        ' once.
        _possibleHysteresisValues.Clear()
        For Each pair As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
            _possibleHysteresisValues.Add(pair.Value)
        Next
    End Sub
    ''' <summary>
    ''' It performs the same setup as the list overload, for a single serial number.
    ''' </summary>
    Public Sub New(ByVal myUSBDevice As LibUsbDotNet.Main.UsbRegistry, ByVal serialNumber As String)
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
        _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
        For i As Integer = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
            Dim es As DI5108AnalogIn = New DI5108AnalogIn(i)
            _Channels.Add(es)
        Next
        Dim di As DI5108DigitalIn = New DI5108DigitalIn(_analogChannelsRange.Maximum + 1)
        _Channels.Add(di)
        Dim fi As DI5108FrequencyIn = New DI5108FrequencyIn(_analogChannelsRange.Maximum + 2)
        _Channels.Add(fi)
        Dim ci As DI5108CounterIn = New DI5108CounterIn(_analogChannelsRange.Maximum + 3)
        _Channels.Add(ci)

        _possibleHysteresisValues.Clear()
        For Each pair As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
            _possibleHysteresisValues.Add(pair.Value)
        Next
    End Sub

    ''' <summary>
    ''' The setup is wrapped in Try, so an exception stops the remaining steps and is neither logged
    ''' nor rethrown. The model is reported as "DI-5108E", and the stored interval starts at 0.01 s.
    ''' </summary>
    Public Sub New(ByVal myConnection As UDPConnection)
        Try
            _Connection = myConnection
            _Description = ""
            _Running = False
            _acquiring = False
            _ModelNumber = "DI-5108E"
            _serialNumber = New List(Of String)
            ' The serial number comes from the connection object, not from a query to the device.
            _serialNumber.Add(myConnection._SerialNumber)
            _sampleInterval = 1 / 100
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            _digitalChannelsRange = New Range(Of Integer)(0, 6)
            _rateChannelsRange = New Range(Of Integer)(1, 1)
            _counterChannelsRange = New Range(Of Integer)(1, 1)
            _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
            _status = 0
            For i As Integer = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                Dim es As DI5108AnalogIn = New DI5108AnalogIn(i)
                _Channels.Add(es)
            Next
            Dim di As DI5108DigitalIn = New DI5108DigitalIn(_analogChannelsRange.Maximum + 1)
            _Channels.Add(di)
            Dim fi As DI5108FrequencyIn = New DI5108FrequencyIn(_analogChannelsRange.Maximum + 2)
            _Channels.Add(fi)
            Dim ci As DI5108CounterIn = New DI5108CounterIn(_analogChannelsRange.Maximum + 3)
            _Channels.Add(ci)
            _possibleHysteresisValues.Clear()
            For Each pair As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(pair.Value)
            Next

        Catch ex As Exception
            Dim Message As String = ex.Message
        End Try
    End Sub


    ''' <summary>
    ''' Returns the connection object used to communicated with the device.
    ''' </summary>
    ''' <value></value>
    ''' <returns>connection</returns>
    ''' <remarks></remarks>
    Public Property Connection() As IConnection Implements IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(ByVal connection As IConnection)
            ' Replacing the connection does not clear the cached _HardwareRev, _firwareRev or
            ' _key, so once read they keep the earlier device's answers.
            _Connection = connection
        End Set
    End Property

    ''' <summary>
    ''' Read-only property - Returns the sample interval mode so FTDC can does not enable slider control
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property sampleIntervalMode As Integer Implements IDevice.sampleIntervalMode
        Get
            ' The value is always 0, because nothing in this class changes _sampleIntervalMode.
            Return _sampleIntervalMode
        End Get
    End Property

    ''' <summary>
    ''' Returns the current sample interval in seconds
    ''' </summary>
    ''' <value></value>
    ''' <returns>sampleInterval</returns>
    ''' <remarks></remarks>
    Public Property SampleInterval() As Double Implements IDevice.SampleInterval
        Get
            ' The getter derives the interval from the three counters, so assigning this property
            ' only stores _sampleInterval and does not change what is read back. SetSampleInterval
            ' is the call that changes the counters.
            Return GetSampleInterval()
        End Get
        Set(ByVal value As Double)
            _sampleInterval = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the interval range of the device
    ''' </summary>
    ''' <value></value>
    ''' <returns>sampleIntervalRange</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SampleIntervalRange() As Range(Of Double) Implements IDevice.SampleIntervalRange
        Get
            Return GetSampleIntervalRange()
        End Get
    End Property

    ''' <summary>
    ''' The decimation factor is the number of samples that are decimated before 
    ''' they are sent to the host PC.
    ''' </summary>
    ''' <value></value>
    ''' <returns>decimationFactor</returns>
    ''' <remarks></remarks>
    Public Property DecimationFactor() As Integer Implements IDevice.DecimationFactor
        Get
            Return _decimationFactor
        End Get
        Set(ByVal value As Integer)
            ' Values above 512 are clamped to 512, and any other value, including 0 or a negative
            ' one, is stored as given. GetSampleInterval multiplies it in directly, so 0 yields an
            ' interval of 0.
            If value <= _maxDecimationFactor Then
                _decimationFactor = value
            Else
                _decimationFactor = _maxDecimationFactor
            End If
        End Set
    End Property

    ''' <summary>
    ''' Averaging counter 
    ''' </summary>
    ''' <value></value>
    ''' <returns>averagingCounter</returns>
    ''' <remarks>Use the Averaging Counter to set the number of samples
    ''' to average in the sample. Allowed entries range from 1 to 32,767.
    ''' Set the Averaging Counter to 1 if no averaging is required.</remarks>
    Public Property AveragingCounter() As Integer Implements IDevice.AveragingCounter
        Get
            Return _averagingCounter
        End Get
        Set(ByVal value As Integer)
            ' Values up to 32767 are stored with no lower bound; larger ones leave the current
            ' counter unchanged.
            If value <= _maxAveragingCounter Then
                _averagingCounter = value
            Else
                _averagingCounter = _averagingCounter
            End If
        End Set
    End Property

    ''' <summary>
    ''' Base rate divider
    ''' </summary>
    ''' <value></value>
    ''' <returns>burstRateDivider</returns>
    ''' <remarks>Use the Base Rate Counter to set the interval between multiple scans.
    ''' 375 to 65,535</remarks>
    Public Property BurstRateDivider() As Integer
        Get
            Return _burstrateDivider
        End Get
        Set(ByVal value As Integer)
            ' Values outside the range are dropped without notice: 300 lies below 375 and is
            ' ignored, and the previous divider stays.
            If _burstRateDividerRange.ContainsValue(value) Then
                _burstrateDivider = value
            End If
        End Set
    End Property

    Public ReadOnly Property IsRunning() As Boolean Implements IDevice.IsRunning
        Get
        End Get
    End Property

    ''' <summary>
    ''' Read-only Property used to identify a DI-5108's capabilities.
    ''' If the hardware revision is 'X' then capability is supported.
    ''' </summary>
    ''' <returns>
    ''' Returns true if hardware revision is supports
    ''' creating uninterupted files.
    ''' </returns>
    ''' <remarks></remarks>
    Public ReadOnly Property StandaloneSupported As Boolean Implements IDevice.StandaloneSupported
        Get
            ' It reads HardwareRev, which may query the device on first use, and treats that text
            ' as hexadecimal: "4E" gives 78 and passes, while an empty revision gives 0 and fails.
            If Val("&H" & HardwareRev) >= HARDWARE_REV_STAND_ALONE_SUPPORTED Then
                _StandaloneFlag = True
            Else
                _StandaloneFlag = False
            End If
            Return _StandaloneFlag
        End Get
    End Property

    ''' <summary>
    ''' Read-only Property used to identify a DI-5108's capabilities.
    ''' If the hardware revision is 'X' then capability is supported.
    ''' </summary>
    ''' <returns>
    ''' Returns true if hardware revision is supports
    ''' Ethernet communication.
    ''' </returns>
    ''' <remarks></remarks>
    Public ReadOnly Property EthernetSupported As Boolean Implements IDevice.EthernetSupported
        Get
            ' The result is recomputed on every read. Below revision 78 the answer is False
            ' without contacting the device; over UDP it is True; over USB the device is asked
            ' with "info E".
            Dim wasConnected As Boolean = False
            'bug at rev77 ethernet communication was supported 2/5/2016
            If Val("&H" & HardwareRev) >= HARDWARE_REV_STAND_ALONE_SUPPORTED Then
                If _Connection.GetType() Is GetType(UDPConnection) Then
                    'This code runs if DI5108 is connected via its UDP Connection
                    _ethernetSupportedFlag = True
                Else
                    ' The USB link is opened only if it is closed, and that is remembered, so the
                    ' link is closed afterwards only when this getter opened it.
                    If (Not CType(_Connection, LibUSBConnection).IsConnected) Then
                        CType(_Connection, LibUSBConnection).Connect()
                    Else
                        wasConnected = True
                    End If
                    Dim commandString As String = "info E"
                    ' One reply character is requested within 200 ms. Any reply containing "1"
                    ' counts as supported, while an empty reply or a timeout has no "1" and reads
                    ' as unsupported.
                    Dim response As String = SendCommandWithEcho(commandString, 1, 200)
                    If response.Contains("1") Then
                        _ethernetSupportedFlag = True
                    Else
                        _ethernetSupportedFlag = False
                    End If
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

    ''' <summary>
    ''' Property used to identify a DI-5108's capabilities.
    ''' </summary>
    ''' <returns>
    ''' Returns true if hardware revision supports
    ''' ability to sync data from both the Frequency
    ''' and Analog channels.
    ''' </returns>
    ''' <remarks></remarks>
    Public Property SyncSupported As Boolean
        Get
            ' It is a settable flag that starts True. No revision check is made here, unlike the
            ' three revision-based capability properties.
            Return _syncSupportedFlag
        End Get
        Set(value As Boolean)
            _syncSupportedFlag = value
        End Set
    End Property

    ''' <summary>
    ''' Read-only Property used to identify a DI-5108's capabilities.
    ''' If the hardware revision is 'X' then capability is supported.
    ''' </summary>
    ''' <returns>
    ''' Returns true if hardware revision supports
    ''' record on power up feature.
    ''' </returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RecordOnPUSupported() As Boolean Implements IDevice.RecordOnPUSupported
        Get
            ' It applies the same hexadecimal test with a threshold of 80: "50" passes, and "4F"
            ' (79) fails.
            If Val("&H" & HardwareRev) >= HARDWARE_REV_RECORD_ON_PU_SUPPORTED Then
                _recordOnPUSupportedFlag = True
            Else
                _recordOnPUSupportedFlag = False
            End If
            Return _recordOnPUSupportedFlag
        End Get
    End Property

    ''' <summary>
    ''' Returns the Serial Number of the DI5108
    ''' </summary>
    ''' <value></value>
    ''' <returns>serialNumber</returns>
    ''' <remarks></remarks>
    Public Property SerialNumber() As List(Of String) Implements IDevice.SerialNumber
        Get
            Return _serialNumber
        End Get
        Set(ByVal value As List(Of String))
            _serialNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Returns status of the DI5108
    ''' </summary>
    ''' <value></value>
    ''' <returns>Status</returns>
    ''' <remarks></remarks>
    Public Property Status() As Integer Implements IDevice.Status
        Get
            Return _status
        End Get
        Set(ByVal value As Integer)
            _status = value
        End Set
    End Property

    ''' <summary>
    ''' Returns connection key for the DI5108
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>The key is the device's unique identifier.</remarks>
    Public ReadOnly Property Key() As String Implements IDevice.Key
        Get
            ' GetKey runs only while the cached key is empty, so after a successful reply the key
            ' is read from the device once per object.
            If _key = "" Then _key = GetKey()
            Return _key
        End Get
    End Property

    ''' <summary>
    ''' Returns the base clock frequenct
    ''' </summary>
    ''' <value></value>
    ''' <returns>baseClockFrequenct</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BaseClockFrequency() As Double Implements IDevice.BaseClockFrequency
        Get
            Return BASE_CLOCK_FREQUENCY
        End Get
    End Property

    ''' <summary>
    ''' Returns the model number of the DI5108 
    ''' </summary>
    ''' <value></value>
    ''' <returns>modelNumber</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ModelNumber() As String Implements IDevice.ModelNumber
        Get
            ' The value is "DI-5108" after USB construction and "DI-5108E" after UDP construction,
            ' and it is fixed afterwards.
            Return _ModelNumber
        End Get
    End Property

    ''' <summary>
    ''' Returns the firmware revision as a string.
    ''' </summary>
    ''' <value>Returns the firmware revision.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FirmwareRev() As String Implements IDevice.FirmwareRev
        Get
            Dim numberOfOctets As Integer = 3
            ' The revision is read once and cached. An empty result (after an exception or an
            ' empty USB reply) and a USB "timeout" are queried again on the next read. A
            ' connection of any other type leaves it empty.
            If _firwareRev = "" Then
                If TypeOf _Connection Is LibUSBConnection Then
                    _firwareRev = GetFirmwareRev(CType(_Connection, LibUSBConnection))
                    If _firwareRev = "timeout" Then _firwareRev = ""
                ElseIf TypeOf _Connection Is UDPConnection Then
                    _firwareRev = GetFirmwareRev(CType(_Connection, UDPConnection))
                End If
            End If
            Return _firwareRev
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' Returns the hardware revision as a string.
    ''' </summary>
    ''' <value>Returns the hardware revision.</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property HardwareRev() As String Implements IDevice.HardwareRev
        Get
            ' Like FirmwareRev, it asks once and caches the answer. A USB "timeout" or empty
            ' result is not kept, so the next read asks again, and a connection of another type
            ' leaves the revision empty.
            Dim numberOfOctets As Integer = 3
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
    ''' Returns the channels
    ''' </summary>
    ''' <value></value>
    ''' <returns>channels</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Channels() As List(Of IChannel) Implements IDevice.Channels
        Get
            ' A new list is returned on each read, so adding or removing entries does not affect
            ' the device. The channel objects themselves are shared, so changes made to them
            ' stick.
            Dim myChannels As List(Of IChannel) = New List(Of IChannel)(_Channels)
            Return myChannels
        End Get
    End Property

    ''' <summary>
    ''' The storage settings below are only held on this object; their setters store values as
    ''' given, with no range check and no device command.
    ''' </summary>
    Public Property FileFormat() As FileFormat Implements IStorage.FileFormat
        Get
            Return _fileFormat
        End Get
        Set(ByVal value As FileFormat)
            _fileFormat = value
        End Set
    End Property

    Public Property FileSize() As Long Implements IStorage.FileSize
        Get
            Return _fileSize
        End Get
        Set(ByVal value As Long)
            _fileSize = value
        End Set
    End Property

    Public Property HeaderSize() As Long Implements IStorage.HeaderSize
        Get
            Return _headerSize
        End Get
        Set(ByVal value As Long)
            ' The value is kept in an Integer field, so a Long above 2,147,483,647 throws an
            ' OverflowException on assignment.
            _headerSize = value
        End Set
    End Property

    Public Property RecordingLength() As Long Implements IStorage.RecordingLength
        Get
            Return _recordingLength
        End Get
        Set(ByVal value As Long)
            _recordingLength = value
        End Set
    End Property

    Public Property RecordingMode() As RecordingMode Implements IStorage.RecordingMode
        Get
            Return _recordingMode
        End Get
        Set(ByVal value As RecordingMode)
            _recordingMode = value
        End Set
    End Property

    Public Property RemoteStorageEnabled() As Integer Implements IStorage.RemoteStorageEnabled
        Get
            Return _remoteStorageEnabled
        End Get
        Set(ByVal value As Integer)
            _remoteStorageEnabled = value
        End Set
    End Property

    Public Property RemoteStorageLevel() As Integer Implements IStorage.RemoteStorageLevel
        Get
            Return _remoteStorageLevel
        End Get
        Set(ByVal value As Integer)
            _remoteStorageLevel = value
        End Set
    End Property

    Public Property VeiwerAvailable() As Boolean Implements IStorage.VeiwerAvailable
        Get
            Return _viewerAvailable
        End Get
        Set(ByVal value As Boolean)
            _viewerAvailable = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the maximum throughput; lower when the frequency channel is enabled.
    ''' </summary>
    Public ReadOnly Property MaxThroughput() As Double Implements IStorage.MaxThroughput
        Get
            ' Index 9 is the frequency input because of the constructor order; Channels copies the
            ' list on each read.
            If Me.Channels(9).Enabled Then
                Return MAX_THROUGHPUT_WITH_RATE
            Else
                Return MAX_THROUGHPUT
            End If
        End Get
    End Property

    Public Property RecordOnPowerUp() As Boolean Implements IStorage.RecordOnPowerUp
        Get
            Return _recordOnPowerUpFlag
        End Get
        Set(ByVal value As Boolean)
            ' The value is only stored; RecordOnPUSupported, which reads the hardware revision, is
            ' not consulted.
            _recordOnPowerUpFlag = value
        End Set
    End Property

    ''' <summary>
    ''' When true, UTC days and a fractional number of seconds will be used for storing
    ''' the single header date in .WHC and .WDH files.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    Public ReadOnly Property LocaltimeSupported As Boolean Implements IStorage.LocaltimeSupported
        Get
            ' Double.TryParse uses the current culture, the same culture the "F2" formatting in
            ' GetFirmwareRev used. An empty FirmwareRev does not parse and reads as unsupported. The
            ' constant is a Single that widens to about 1.3899999857, so a revision string of "1.39"
            ' compares as supported.
            Dim firmwareRevValue As Double = 0
            If Double.TryParse(Me.FirmwareRev, firmwareRevValue) AndAlso (firmwareRevValue >= FIRMWARE_REV_UTC_SUPPORTED) Then
                _UTCSupportFlag = True
            Else
                _UTCSupportFlag = False
            End If
            Return _UTCSupportFlag
        End Get
    End Property

#Region "Trigger Properties and Methods"
    ''' <summary>
    ''' This Integer trigger flag comes from ITrigger and is separate from the channels' Boolean
    ''' Enabled. None of the trigger setters sends anything to the device; the values are only
    ''' stored.
    ''' </summary>
    Public Property Enabled() As Integer Implements ITrigger.Enabled
        Get
            Return _triggerEnabled
        End Get
        Set(ByVal value As Integer)
            _triggerEnabled = value
        End Set
    End Property

    Public Property ChannelNumber() As Integer Implements ITrigger.ChannelNumber
        Get
            Return _triggerChannel
        End Get
        Set(ByVal value As Integer)
            ' ChannelNumber and ChannelIndex are two separately stored values; neither setter
            ' keeps them consistent with each other or with _Channels.
            _triggerChannel = value
        End Set
    End Property

    Public Property ChannelIndex() As Integer Implements ITrigger.ChannelIndex
        Get
            Return _triggerIndex
        End Get
        Set(ByVal value As Integer)
            _triggerIndex = value
        End Set
    End Property

    Public Property HysteresisValue() As Double Implements ITrigger.HysteresisValue
        Get
            Return _triggerHysteresis
        End Get
        Set(ByVal value As Double)
            ' The value is stored as given and is not checked against PossibleHysteresisValues.
            _triggerHysteresis = value
        End Set
    End Property

    Public Property Level() As Double Implements ITrigger.Level
        Get
            Return _triggerLevel
        End Get
        Set(ByVal value As Double)
            _triggerLevel = value
        End Set
    End Property

    Public Property PostTriggerLength() As UInteger Implements ITrigger.PostTriggerLength
        Get
            Return _postTriggerLength
        End Get
        Set(ByVal value As UInteger)
            _postTriggerLength = value
        End Set
    End Property

    Public Property PreTriggerLength() As UInteger Implements ITrigger.PreTriggerLength
        Get
            Return _preTriggerLength
        End Get
        Set(ByVal value As UInteger)
            _preTriggerLength = value
        End Set
    End Property

    Public Property ReArm() As Boolean Implements ITrigger.ReArm
        Get
            Return _triggerReArm
        End Get
        Set(ByVal value As Boolean)
            _triggerReArm = value
        End Set
    End Property

    Public Property Slope() As Integer Implements ITrigger.Slope
        Get
            Return _TriggerSlope
        End Get
        Set(ByVal value As Integer)
            _TriggerSlope = value
        End Set
    End Property

    Public Property Units() As String Implements ITrigger.Units
        Get
            Return _triggerUnits
        End Get
        Set(ByVal value As String)
            _triggerUnits = value
        End Set
    End Property

    Public ReadOnly Property PossibleHysteresisValues() As List(Of Double) Implements ITrigger.PossibleHysteresisValues
        Get
            Return _possibleHysteresisValues
        End Get
    End Property

    ''' <summary>
    ''' It works over UDP only. It connects, sends "info 6", waits a fixed second, reads up to 16
    ''' bytes and keeps 8 characters. Fewer than 12 characters give "". Errors inside the exchange
    ''' are logged, while an error outside it, such as a failed cast or disconnect, sets _status to
    ''' 2.
    ''' </summary>
    Private Function GetSerialNumber() As String
        Dim commandString As String = ""
        Dim Response As String = ""
        Try
            commandString = "info 6"

            Dim sendData() As Byte = (System.Text.Encoding.ASCII.GetBytes(commandString))
            Try
                CType(_Connection, UDPConnection).Connect()
                CType(_Connection, UDPConnection).Write(sendData, 0, Len(commandString))

                ' The fixed one-second pause blocks the calling thread; afterwards up to 16 bytes
                ' are read.
                Thread.Sleep(1000) 'Wait for UDP device to respond

                Dim recBuffer(15) As Byte
                Dim byteCount As Integer = CType(_Connection, UDPConnection).Read(recBuffer, 0, 16)
                commandString = System.Text.Encoding.ASCII.GetString(recBuffer, 0, byteCount)
                If Len(commandString) >= 12 Then
                    Try
                        'In the firmware the label is stored as 'DI5XXXX'
                        Dim index As Integer = commandString.IndexOf("info 6")
                        ' The kept text starts 7 characters after the echo: the six characters of
                        ' "info 6" plus one separator.
                        commandString = commandString.Substring(index + 7, 8)
                    Catch
                        commandString = ""
                    End Try
                Else
                    commandString = ""
                End If
                Response = commandString
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                        ex.Message & vbCrLf & _
                        ex.StackTrace

                SaveToLogFile(logFileName, logText)
            End Try
            ' This runs even when the link was already open before the call, so afterwards the UDP
            ' link is closed.
            CType(_Connection, UDPConnection).Disconnect()
            Return Response
        Catch ex As Exception
            _status = 2
            Return Response
        End Try
    End Function


    ''' <summary>
    ''' Sends a command to the device
    ''' </summary>
    ''' <param name="command">Contains a valid DI5108 command.</param>
    ''' <param name="timeout">In milliseconds.</param>
    ''' <returns>A string containing an error or success message.</returns>
    ''' <remarks>Commands are keyboard strokes and are the same commands
    ''' used when the device is used in standalone (non-PC) mode.</remarks>
    Public Function SendCommandWithEcho(command As String, returnLength As Integer, timeout As Integer) As String Implements IDevice.SendCommandWithEcho
        ' It routes to the SendCommandEcho overload for the connection's runtime type. Any other
        ' connection type, or an exception, returns "", and the exception is logged.
        ' GetHardwareRev, both GetFirmwareRev overloads, GetKey and EthernetSupported all go
        ' through here.
        Dim Response As String = ""
        Try
            If TypeOf _Connection Is UDPConnection Then
                Response = SendCommandEcho(CType(_Connection, UDPConnection), command, returnLength, timeout)
            ElseIf TypeOf _Connection Is LibUSBConnection Then
                Response = SendCommandEcho(CType(_Connection, LibUSBConnection), command, returnLength, timeout)
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                ex.Message & vbCrLf & _
                ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
        Return Response
    End Function


    ''' <summary>
    ''' Sends a command to the device
    ''' </summary>
    ''' <param name="myConnection"></param>
    ''' <param name="command">Contains a valid DI5108 command.</param>
    ''' <param name="timeout">In milliseconds.</param>
    ''' <returns>A string containing the response.</returns>
    ''' <remarks>Commands are keyboard strokes and are the same commands
    ''' used when the device is used in standalone (non-PC) mode.</remarks>
    Private Function SendCommandWithEcho1(ByVal myConnection As LibUSBConnection, ByVal command As String, returnLength As Integer, timeout As Integer) As String
        ' It asks for the echoed command plus returnLength characters in one read and returns only
        ' the text after the echo and one separator. Nothing is sent while the link is closed. A
        ' short read, or one that lacks the echo, returns "".
        Dim Response As String = ""
        Dim receiveData(512) As Byte
        Dim length As Integer

        Dim Information As String = ""
        Dim commandString As String = command
        Dim stringLength As Integer = command.Length + returnLength
        Dim sendData() As Byte = (System.Text.Encoding.ASCII.GetBytes(commandString))
        Try
            If CType(_Connection, LibUSBConnection).IsConnected Then
                CType(_Connection, LibUSBConnection).Write(sendData, 0, Len(commandString))
                length = CType(_Connection, LibUSBConnection).Read(receiveData, 0, stringLength)
                Information = System.Text.Encoding.ASCII.GetString(receiveData, 0, length)
                If Len(Information) >= stringLength Then
                    ' The index points just past the echo and the character after it; for "info 3"
                    ' found at position 0 that is 7, and the rest of the reply from there becomes
                    ' the response.
                    Dim index As Integer = Information.IndexOf(commandString) + commandString.Length + 1
                    If index > 0 Then stringLength = Information.Length - index
                    If Information.IndexOf(commandString) >= 0 Then Response = Information.Substring(index, stringLength) Else Response = ""
                Else
                    Response = ""
                End If

            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                ex.Message & vbCrLf & _
                ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim Message As String = ex.Message
        End Try
        Return Response
    End Function

    ''' <summary>
    ''' It connects only if needed and sends "info 3" through SendCommandWithEcho, asking for two
    ''' reply characters within 100 ms. It trims the reply, removes null and carriage-return
    ''' characters, logs the result and closes a link it opened. Any exception returns "", and
    ''' HardwareRev also turns "timeout" into "".
    ''' </summary>
    Private Function GetHardwareRev(ByVal myConnection As LibUSBConnection) As String
        Dim receiveData(512) As Byte
        Dim length As Integer
        Dim commandString As String = "info 3"
        Dim sendData() As Byte = (System.Text.Encoding.ASCII.GetBytes(commandString))
        Dim wasConnected As Boolean = False
        Try
            If Not CType(_Connection, LibUSBConnection).IsConnected Then
                CType(_Connection, LibUSBConnection).Connect()
            Else
                wasConnected = True
            End If
            commandString = SendCommandWithEcho(commandString, 2, 100)
            commandString = commandString.Trim
            commandString = commandString.Replace(vbNullChar, "")
            commandString = commandString.Replace(vbCr, "")
            logText = "hardware revision: " & commandString
            SaveToLogFile(logFileName, logText)
            If Not wasConnected Then
                CType(_Connection, LibUSBConnection).Disconnect()
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                ex.Message & vbCrLf & _
                ex.StackTrace
            SaveToLogFile(logFileName, logText)
            commandString = ""
        End Try
        Return commandString
    End Function
    ''' <summary>
    ''' This variant exchanges directly over USB: it writes "info 3", reads up to 12 bytes and, when
    ''' at least 9 characters arrive, returns the two characters that start 7 after the echo;
    ''' otherwise it returns "".
    ''' </summary>
    Private Function GetHardwareRev3(ByVal myConnection As LibUSBConnection) As String
        Dim receiveData(512) As Byte
        Dim length As Integer
        Dim commandString As String = "info 3"
        Dim sendData() As Byte = (System.Text.Encoding.ASCII.GetBytes(commandString))
        Dim wasConnected As Boolean = False
        Try
            If Not CType(_Connection, LibUSBConnection).IsConnected Then
                CType(_Connection, LibUSBConnection).Connect()
            Else
                wasConnected = True
            End If
            CType(_Connection, LibUSBConnection).Write(sendData, 0, Len(commandString))
            length = CType(_Connection, LibUSBConnection).Read(receiveData, 0, 12)
            commandString = System.Text.Encoding.ASCII.GetString(receiveData, 0, length)
            If Len(commandString) >= 9 Then
                'In the firmware the label is stored as 'DI5XXXX'
                Try
                    Dim index As Integer = commandString.IndexOf("info 3")
                    commandString = commandString.Substring(index + 7, 2)
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                        ex.Message & vbCrLf & _
                        ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    commandString = ""
                End Try
            Else
                commandString = ""
            End If

            If Not wasConnected Then
                CType(_Connection, LibUSBConnection).Disconnect()
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                ex.Message & vbCrLf & _
                ex.StackTrace
            SaveToLogFile(logFileName, logText)
            commandString = ""
        End Try
        Return commandString
    End Function
    ''' <summary>
    ''' When not yet connected, this opens port 51235, sends the local port number as a "port"
    ''' command and drains that reply before asking "info 3". Each wait polls for up to 200 ms and
    ''' stops after the first read of at least 9 bytes, because totalMilliseconds is set to 0. It
    ''' returns "" for a short or missing reply and on failure. A connection opened here is
    ''' closed again unless a step fails.
    ''' </summary>
    Private Function GetHardwareRev(ByVal myConnection As UDPConnection) As String
        Dim receiveData(512) As Byte
        Dim length As Integer
        Dim commandString As String = "info 3"
        Dim sendData() As Byte = (System.Text.Encoding.ASCII.GetBytes(commandString))
        Dim wasConnected As Boolean = False


        Dim myPort As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)
        Dim datagram As Byte() = New [Byte](512) {}

        Try
            If Not myConnection.IsConnected Then
                wasConnected = False
                myConnection.Port = 51235                       'set the port to 51235
                myConnection.Connect()                          'connect
                ' The local port chosen for this socket is what the "port" command tells the
                ' device.
                myPort = myConnection._UDPSocket.Client.LocalEndPoint
                commandString = "port " & myPort.Port.ToString
                sendData = (System.Text.Encoding.ASCII.GetBytes(commandString))
                myConnection.Write(sendData, 0, Len(commandString)) ' send the command
            Else
                wasConnected = True
            End If


            'clear the receive buffer
            Dim totalMilliseconds As Integer = 200 '200 milliseconds
            Dim sw As New Stopwatch()
            sw.Restart()

            Dim length1 As Integer
            ' sendData still holds the last command built: the port command right after a fresh
            ' connect, or "info 3" when the link was already open.
            CType(_Connection, UDPConnection).Write(sendData, 0, Len(commandString))
            Do While sw.ElapsedMilliseconds < totalMilliseconds
                length1 = CType(_Connection, UDPConnection).Available
                If length1 >= 9 Then
                    length = CType(_Connection, UDPConnection).Read(datagram, 0, length1)
                    ' GetString decodes the whole 513-byte buffer, not only the bytes read, so the
                    ' text carries trailing null characters; only the position of the echo matters
                    ' below.
                    commandString = System.Text.Encoding.ASCII.GetString(datagram)
                    totalMilliseconds = 0
                End If
            Loop

            ' Clear the buffer

            commandString = "info 3"
            sendData = (System.Text.Encoding.ASCII.GetBytes(commandString))
            myConnection.Write(sendData, 0, Len(commandString)) ' send the command
            totalMilliseconds = 200
            sw.Restart()
            Do While sw.ElapsedMilliseconds < totalMilliseconds
                length1 = CType(_Connection, UDPConnection).Available
                If length1 >= 9 Then
                    length = CType(_Connection, UDPConnection).Read(datagram, 0, length1)
                    commandString = System.Text.Encoding.ASCII.GetString(datagram)
                    totalMilliseconds = 0
                End If
            Loop
            ' Without any reply, commandString is still "info 3", which is six characters, so this
            ' length test yields "".
            If Len(commandString) >= 9 Then
                'In the firmware the label is stored as 'DI5XXXX'

                Try
                    Dim index As Integer = commandString.IndexOf("info 3")
                    ' The two characters start 7 past the echo: the six characters of "info 3"
                    ' plus one separator.
                    commandString = commandString.Substring(index + 7, 2)
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                        ex.Message & vbCrLf & _
                        ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    commandString = ""
                End Try
            Else
                commandString = ""
            End If
            If Not wasConnected Then myConnection.Disconnect()


        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
              ex.Message & vbCrLf & _
              ex.StackTrace
            SaveToLogFile(logFileName, logText)
            commandString = ""
        End Try
        Return commandString
    End Function
    ''' <summary>
    ''' This UDP variant polls _UDPListener instead of the connection while it waits for the first
    ''' reply. It never disconnects, and when a step throws it returns the exception message instead
    ''' of "".
    ''' </summary>
    Private Function GetHardwareRev2(ByVal myConnection As UDPConnection) As String
        Dim receiveData(512) As Byte
        Dim length As Integer
        Dim commandString As String = "info 3"
        Dim sendData() As Byte = (System.Text.Encoding.ASCII.GetBytes(commandString))
        Dim wasConnected As Boolean = False


        Dim myPort As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)
        Dim datagram As Byte() = New [Byte](512) {}

        Try
            If Not myConnection.IsConnected Then
                wasConnected = False
                myConnection.Port = 51235                       'set the port to 51235
                myConnection.Connect()                          'connect
                myPort = myConnection._UDPSocket.Client.LocalEndPoint
                commandString = "port " & myPort.Port.ToString
                sendData = (System.Text.Encoding.ASCII.GetBytes(commandString))
                myConnection.Write(sendData, 0, Len(commandString)) ' send the command
            Else
                wasConnected = True
            End If


            'clear the receive buffer
            Dim totalMilliseconds As Integer = 200 '200 milliseconds
            Dim sw As New Stopwatch()
            sw.Restart()

            Dim length1 As Integer
            CType(_Connection, UDPConnection).Write(sendData, 0, Len(commandString))
            Do While sw.ElapsedMilliseconds < totalMilliseconds
                length1 = _UDPListener.Available
                If length1 >= 9 Then
                    length = CType(_Connection, UDPConnection).Read(datagram, 0, length1)
                    commandString = System.Text.Encoding.ASCII.GetString(datagram)
                    totalMilliseconds = 0
                End If
            Loop

            ' Clear the buffer

            commandString = "info 3"
            sendData = (System.Text.Encoding.ASCII.GetBytes(commandString))
            myConnection.Write(sendData, 0, Len(commandString)) ' send the command
            sw.Restart()
            Do While sw.ElapsedMilliseconds < totalMilliseconds
                length1 = CType(_Connection, UDPConnection).Available
                If length1 >= 9 Then
                    length = CType(_Connection, UDPConnection).Read(datagram, 0, length1)
                    commandString = System.Text.Encoding.ASCII.GetString(datagram)
                    totalMilliseconds = 0
                End If
            Loop

            If Len(commandString) >= 9 Then
                'In the firmware the label is stored as 'DI5XXXX'

                Try
                    Dim index As Integer = commandString.IndexOf("info 3")
                    commandString = commandString.Substring(index + 7, 2)
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                        ex.Message & vbCrLf & _
                        ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    commandString = ""
                End Try
            Else
                commandString = ""
            End If


        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
              ex.Message & vbCrLf & _
              ex.StackTrace
            SaveToLogFile(logFileName, logText)
            commandString = ex.Message
        End Try
        Return commandString
    End Function
    ''' <summary>
    ''' It connects if needed and sends "info 2" through SendCommandWithEcho for two characters
    ''' within 200 ms. The cleaned reply is read as hexadecimal hundredths: "8B" is 139 and becomes
    ''' "1.39" with the current culture's decimal separator. An empty reply becomes "0.00", which
    ''' FirmwareRev then caches.
    ''' </summary>
    Private Function GetFirmwareRev(ByVal myConnection As UDPConnection) As String
        Dim receiveData(512) As Byte
        Dim length As Integer
        Dim commandString As String = "info 2"
        Dim sendData() As Byte = (System.Text.Encoding.ASCII.GetBytes(commandString))
        Dim wasConnected As Boolean = False

        Try
            If Not CType(_Connection, UDPConnection).IsConnected Then
                CType(_Connection, UDPConnection).Connect()
            Else
                wasConnected = True
            End If
            commandString = SendCommandWithEcho(commandString, 2, 200)
            commandString = commandString.Trim
            commandString = commandString.Replace(vbNullChar, "")
            commandString = commandString.Replace(vbCr, "")
            commandString = (Val("&H" + commandString) / 100).ToString("F2")
            If Not wasConnected Then
                CType(_Connection, UDPConnection).Disconnect()
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                ex.Message & vbCrLf & _
                ex.StackTrace

            SaveToLogFile(logFileName, logText)
            commandString = ""
        End Try
        Return commandString
    End Function
    ''' <summary>
    ''' It uses the same conversion as the UDP overload, except that an empty or "timeout" reply is
    ''' returned unchanged, so FirmwareRev asks again later.
    ''' </summary>
    Private Function GetFirmwareRev(ByVal myConnection As LibUSBConnection) As String
        Dim receiveData(512) As Byte
        Dim length As Integer
        Dim commandString As String = "info 2"
        Dim sendData() As Byte = (System.Text.Encoding.ASCII.GetBytes(commandString))
        Dim wasConnected As Boolean = False

        Try
            If Not CType(_Connection, LibUSBConnection).IsConnected Then
                CType(_Connection, LibUSBConnection).Connect()
            Else
                wasConnected = True
            End If
            commandString = SendCommandWithEcho(commandString, 2, 200)
            commandString = commandString.Trim
            commandString = commandString.Replace(vbNullChar, "")
            commandString = commandString.Replace(vbCr, "")
            If commandString <> "" AndAlso commandString <> "timeout" Then commandString = (Val("&H" + commandString) / 100).ToString("F2")
            If Not wasConnected Then
                CType(_Connection, LibUSBConnection).Disconnect()
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                ex.Message & vbCrLf & _
                ex.StackTrace

            SaveToLogFile(logFileName, logText)
            commandString = ""
        End Try
        Return commandString
    End Function

    ''' <summary>
    ''' A USB link is opened only when closed and closed only if opened here; over UDP the command
    ''' is sent without touching the link. It asks "info 4" for 16 reply characters within 200 ms
    ''' and returns the reply untrimmed, exactly as SendCommandWithEcho gives it. Exceptions return
    ''' "" after logging.
    ''' </summary>
    Private Function GetKey() As String
        Dim receiveData(512) As Byte
        Dim length As Integer
        Dim commandString As String = "info 4"
        Dim sendData() As Byte = (System.Text.Encoding.ASCII.GetBytes(commandString))
        Dim wasConnected As Boolean = False
        Try
            If TypeOf _Connection Is LibUSBConnection Then
                If Not CType(_Connection, LibUSBConnection).IsConnected Then
                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    wasConnected = True
                End If
            End If


            commandString = SendCommandWithEcho(commandString, 16, 200)

            If TypeOf _Connection Is LibUSBConnection Then
                If wasConnected Then
                Else
                    CType(_Connection, LibUSBConnection).Disconnect()
                End If
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                ex.Message & vbCrLf & _
                ex.StackTrace
            SaveToLogFile(logFileName, logText)
            commandString = ""
        End Try
        Return commandString
    End Function
    ''' <summary>
    ''' This direct USB variant of GetKey parses the reply itself, taking 16 characters that start 7
    ''' after the echoed "info 4".
    ''' </summary>
    Private Function GetKey1() As String
        Dim receiveData(512) As Byte
        Dim length As Integer
        Dim commandString As String = "info 4"
        Dim sendData() As Byte = (System.Text.Encoding.ASCII.GetBytes(commandString))
        Dim wasConnected As Boolean = False
        Try
            If Not CType(_Connection, LibUSBConnection).IsConnected Then
                wasConnected = False
                CType(_Connection, LibUSBConnection).Connect()
            Else
                wasConnected = True
            End If


            CType(_Connection, LibUSBConnection).Write(sendData, 0, Len(commandString))
            length = CType(_Connection, LibUSBConnection).Read(receiveData, 0, 5)
            commandString = System.Text.Encoding.ASCII.GetString(receiveData, 0, length)
            If Len(commandString) >= 24 Then
                'In the firmware the label is stored as '16 digit HEX string'
                Try
                    Dim index As Integer = commandString.IndexOf("info 4")
                    commandString = commandString.Substring(index + 7, 16)
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                        ex.Message & vbCrLf & _
                        ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    commandString = ""
                End Try
            Else
                commandString = ""
            End If
            If wasConnected Then
            Else
                CType(_Connection, LibUSBConnection).Disconnect()
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                ex.Message & vbCrLf & _
                ex.StackTrace
            SaveToLogFile(logFileName, logText)
            commandString = ""
        End Try
        Return commandString
    End Function
#End Region

#Region "Sample Interval Methods"

    ''' <summary>
    ''' The three counters are multiplied in Double arithmetic, so large products do not overflow,
    ''' and the result is divided by the 60 MHz clock: 375 × 400 × 4 = 600,000 cycles gives 0.01 s.
    ''' It returns 0 if anything throws.
    ''' </summary>
    Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval
        Dim returnValue As Double = 0.0
        Dim interval As Double = 0.0
        Try
            interval = _burstrateDivider
            interval *= _decimationFactor
            interval *= _averagingCounter
            interval /= BASE_CLOCK_FREQUENCY
            returnValue = interval
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                ex.Message & vbCrLf & _
                ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim Message As String = ex.Message
        End Try
        Return returnValue
    End Function


    ''' <summary>
    ''' Finds the actual sample interval that is closest (but longer/slower) to the desired
    ''' </summary>
    ''' <param name="desiredInterval"></param>
    ''' <param name="srCounter"></param>
    ''' <param name="dec"></param>
    ''' <param name="deca"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FindClosestInterval(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        ' It scans each burst counter, and for each one it tries eleven averaging multipliers
        ' starting at the smallest that keeps decimation within 512, rounding the decimation to
        ' fit. The first triple with the smallest cycle-count error wins, because the comparison
        ' is strict. It returns seconds and passes the triple back ByRef: −5 beyond 1024 s, −1 on
        ' an exception, and 0 with zero counters when no triple passes.
        Dim interval As Double = 0
        Dim srCount As Long
        Dim decValue As Long = MIN_DEC_VALUE
        Dim decaValue As Long = MIN_DECA_VALUE
        Dim actualNumberOfSamples As Double
        Dim almostActualNumberOfSamples As Double = 1
        Dim SRCounter1 As Long = Nothing
        Dim decValue1 As Long = Nothing
        Dim decaValue1 As Long = Nothing
        Dim numberOfSamples As Integer
        Dim difference As Double
        Dim analogChannelCount As Integer = 0
        Dim throughput As Double = 0
        Dim freqThroughput As Double = 0
        Dim calculatedThroughput As Double
        Dim loopInterval As Double = desiredInterval
        Dim constants As New Header.Constants

        Dim burstRateMaximum As Integer
        Dim freqenabled As Boolean = False
        Dim minimumBurstRate As Integer = MIN_BURST_COUNTER
        Dim maxFreqThroughput As Integer = MAX_THROUGHPUT
        Dim maxThroughput As Integer = MAX_THROUGHPUT
        Dim channelCount As Double = 0
        Dim calcTemp As Double = 0

        ' It counts the enabled analog channels and all enabled channels. Any enabled IFrequency
        ' channel raises the first burst counter to 3000 and caps the total rate at 40000 samples
        ' per second.
        Try
            For Each channel As IChannel In _Channels
                If channel.Enabled Then
                    If TypeOf channel Is IAnalogVoltage Then analogChannelCount += 1
                    If TypeOf channel Is IFrequency Then
                        freqenabled = True
                        minimumBurstRate = MIN_BURST_COUNTER_WITH_RATE
                        maxFreqThroughput = MAX_DECA_VALUE
                    End If
                    channelCount += 1
                End If
            Next

            ' With file storage mode 0 the request is raised to at least 1 ms, and later
            ' candidates shorter than 1 ms are skipped.
            If myHeader.FileStorageMode = 0 Then
                ' the instrument will do whatever is the max speed of the USB bus (in UI/counts) and stream that
                ' the sample rate will then be determined by the file format in this case
                ' Sample interval in whc is just the time interval between records.
                If loopInterval < 0.001 Then loopInterval = 0.001 ' 0.001 second (1 ms)
            End If
            If freqenabled Then
                ' This caps the total rate while the frequency input is on: five channels at
                ' 0.0001 s would make 50,000 per second, above 40000, so the interval becomes 5 /
                ' 40000 = 0.000125 s.
                If maxFreqThroughput < ((1 / loopInterval) * channelCount) Then
                    loopInterval = channelCount / maxFreqThroughput
                End If
            End If
            ' The interval is converted to base-clock cycles, so 0.01 s becomes 600,000 cycles.
            Dim desiredSamples As Double = loopInterval * BASE_CLOCK_FREQUENCY
            ' equivalent of the array sample period in 60MHz clock cycles
            Dim maxSamples As Double = CDbl(MAX_BURST_COUNTER) * MAX_DEC_VALUE * MAX_DECA_VALUE
            ' CDbl keeps 3000 × 512 × 40000 = 61.44 billion cycles (1024 s) from overflowing
            ' Integer arithmetic; that is the longest period the counters can express. From here
            ' on maxSamples also serves as the smallest error found so far.
            If desiredSamples > maxSamples Then
                Return (-5)
            End If
            For srCount = minimumBurstRate To MAX_BURST_COUNTER
                ' This is the smallest averaging multiplier that keeps decimation at or under 512
                ' for this burst counter: for 600,000 cycles and 375 it is floor(600000 / 192000)
                ' = 3.
                burstRateMaximum = Math.Floor((desiredSamples / (MAX_DEC_VALUE * srCount)))

                If burstRateMaximum < 1 Then burstRateMaximum = 1
                numberOfSamples = Math.Ceiling(desiredSamples / (1 * srCount))
                If burstRateMaximum > MAX_DECA_VALUE Then
                    Continue For
                End If
                ' It tries that multiplier and the ten above it, because rounding can push the
                ' first one past 512: for 375 and 3, 600000 / 1125 rounds to 533, so the
                ' multiplier 4 is needed.
                For decaValue = burstRateMaximum To burstRateMaximum + 10
                    If decaValue > MAX_DECA_VALUE Or decaValue > numberOfSamples Then
                        Continue For
                    End If
                    decValue = Math.Round(desiredSamples / (srCount * decaValue))
                    If decValue > MAX_DEC_VALUE Then
                        Continue For
                    End If
                    If decValue < MIN_DEC_VALUE Then Continue For
                    calculatedThroughput = ((BASE_CLOCK_FREQUENCY / (decaValue * decValue * srCount)) * analogChannelCount)
                    ' This is the candidate period in seconds, used only for the 1 ms storage
                    ' floor.
                    calcTemp = (decaValue * decValue * srCount) / BASE_CLOCK_FREQUENCY
                    If myHeader.FileStorageMode = 0 Then
                        If calcTemp < 0.001 Then Continue For
                    End If
                    ' This is the per-second rate if every enabled analog channel is sampled once
                    ' per burst period. At 375, one channel gives exactly 160000 and passes, while
                    ' two give 320000 and are skipped, so two channels need a burst counter of at
                    ' least 750.
                    throughput = (BASE_CLOCK_FREQUENCY / srCount) * analogChannelCount
                    freqThroughput = (srCount * decValue * decaValue) / BASE_CLOCK_FREQUENCY
                    If throughput > maxThroughput Then
                        'return message "throughput exceeds maximum"
                        Continue For
                    End If

                    actualNumberOfSamples = srCount * decValue * decaValue
                    If freqenabled Then
                        ' While the frequency input is on, every enabled channel counts against
                        ' the 40000 cap at the candidate's full period.
                        freqThroughput = channelCount * BASE_CLOCK_FREQUENCY / actualNumberOfSamples
                        If freqThroughput > maxFreqThroughput Then
                            Continue For
                        End If
                    End If
                    difference = Math.Abs(actualNumberOfSamples - desiredSamples)
                    If difference < maxSamples Then
                        SRCounter1 = srCount
                        decValue1 = decValue
                        maxSamples = difference
                        almostActualNumberOfSamples = actualNumberOfSamples
                        decaValue1 = decaValue
                        ' An exact match ends only the inner loop; later burst counters cannot
                        ' replace it, because their error is never below 0.
                        If difference = 0 Then Exit For
                    End If
                Next
            Next
            ' For 0.01 s and one analog channel, the first candidate that fits is 375 × 400 × 4 =
            ' 600,000, an exact match, so 375, 400 and 4 are returned with 0.01 s.
            srCounter = SRCounter1
            dec = decValue1
            deca = decaValue1
            interval = (SRCounter1 * decValue1 * decaValue1) / BASE_CLOCK_FREQUENCY
        Catch ex As Exception
            interval = -1
            Dim Message As String = ex.Message
        End Try

        Return interval

    End Function

    ''' <summary>
    ''' This alternative search fixes decimation first, from 512 down, picks the smallest multiplier
    ''' that keeps the burst count within 3000, and rounds the burst count. For 0.01 s and one
    ''' analog channel it first records 1172 × 512 = 600,064 cycles and stops at decimation 500,
    ''' burst 1200 and multiplier 1, an exact match. In storage mode 0 it shows a message for
    ''' requests under 1 ms and skips shorter candidates.
    ''' </summary>
    Private Function FindClosestInterval4(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        Dim interval As Double = 0
        Dim decValue As Long = MIN_DEC_VALUE
        Dim decaValue As Long = MIN_DECA_VALUE
        Dim actualNumberOfSamples As Double
        Dim almostActualNumberOfSamples As Double
        Dim SRCounter1 As Long = Nothing
        Dim decValue1 As Long = Nothing
        Dim decaValue1 As Long = Nothing
        Dim numberOfSamples As Long
        Dim difference As Double
        Dim analogChannelCount As Integer = 0
        Dim calculatedInterval As Double = 0
        Dim throughput As Double = 0
        Dim freqThroughput As Double = 0
        Dim calculatedThroughput As Double

        Dim maxThroughput As Integer = 60000000
        Dim maxBurstCount As Integer = 3000
        Dim minBurstCount As Integer = MIN_BURST_COUNTER
        Dim maxDecValue As Integer = MAX_DEC_VALUE
        Dim maxDecaValue As Integer = MAX_DECA_VALUE
        Dim maxThroughputRate As Double = MAX_THROUGHPUT


        Try
            If myHeader.FileStorageMode = 0 Then
                ' the instrument will do whatever is the max speed of the USB bus (in UI/counts) and stream that
                ' the sample rate will then be determined by the file format in this case
                ' Sample interval in whc is just the time interval between records.
                If desiredInterval < 0.001 Then MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
            End If
            For Each channel As IChannel In _Channels
                If channel.Enabled Then
                    If TypeOf channel Is IAnalogVoltage Then analogChannelCount += 1
                End If
            Next
            Dim desiredSamples As Double = desiredInterval * maxThroughput
            ' equivalent of the array sample period in 60MHz clock cycles
            Dim maxSamples As Double = CDbl(maxBurstCount) * maxDecValue * maxDecaValue
            If desiredSamples > maxSamples Then
                Return (-5)
            End If
            For decValue = maxDecValue To 1 Step -1
                decaValue = Math.Ceiling(desiredSamples / (maxBurstCount * decValue)) ' rounding up
                numberOfSamples = Math.Round(desiredSamples / (decValue * decaValue)) ' rounding to the nearest
                calculatedThroughput = ((maxThroughput / (decaValue * decValue * numberOfSamples)) * analogChannelCount)
                calculatedInterval = (decaValue * decValue * numberOfSamples) / maxThroughput
                If myHeader.FileStorageMode = 0 Then
                    If calculatedInterval < 0.001 Then Continue For
                End If
                throughput = (maxThroughput / numberOfSamples) * analogChannelCount
                freqThroughput = (numberOfSamples * decValue * decaValue) / maxThroughput
                If throughput > MAX_THROUGHPUT Then
                    Continue For
                End If
                ' A burst count above 3000 ends the whole search, while one below 375 only skips
                ' this decimation value.
                If numberOfSamples > maxBurstCount Then Exit For
                If numberOfSamples < minBurstCount Then Continue For

                actualNumberOfSamples = numberOfSamples * decValue * decaValue
                difference = Math.Abs(actualNumberOfSamples - desiredSamples)
                If difference < maxSamples Then
                    SRCounter1 = numberOfSamples
                    decValue1 = decValue
                    maxSamples = difference
                    almostActualNumberOfSamples = actualNumberOfSamples
                    decaValue1 = decaValue
                    If difference = 0 Then Exit For
                End If
            Next
            srCounter = SRCounter1
            dec = decValue1
            deca = decaValue1
            interval = (SRCounter1 * decValue1 * decaValue1) / maxThroughput

        Catch ex As Exception
            interval = -1
            Dim Message As String = ex.Message
        End Try

        Return interval

    End Function


    ''' <summary>
    ''' Finds the actual sample interval that is closest (but longer/slower) to the desired
    ''' </summary>
    ''' <param name="desiredInterval"></param>
    ''' <param name="srCounter"></param>
    ''' <param name="dec"></param>
    ''' <param name="deca"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FindClosestInterval2(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        ' It runs the same decimation-first search as FindClosestInterval4 without the channel,
        ' throughput or storage-mode checks; for 0.01 s it also ends at 1200, 500 and 1.
        Dim interval As Double = 0
        Dim decValue As Long = MIN_DEC_VALUE
        Dim decaValue As Long = MIN_DECA_VALUE
        Dim actualNumberOfSamples As Double
        Dim almostActualNumberOfSamples As Double
        Dim SRCounter1 As Long = Nothing
        Dim decValue1 As Long = Nothing
        Dim decaValue1 As Long = Nothing
        Dim numberOfSamples As Long
        Dim difference As Double
        Dim analogChannelCount As Integer = 0

        Dim maxThroughput As Integer = 60000000
        Dim maxBurstCount As Integer = MAX_BURST_COUNTER
        Dim minimumBurstRate As Integer = MIN_BURST_COUNTER
        Dim maxDecValue As Integer = MAX_DEC_VALUE
        Dim maxTemperature As Integer = MAX_DECA_VALUE

        Try
            Dim desiredSamples As Double = desiredInterval * maxThroughput
            ' equivalent of the array sample period in 60MHz clock cycles
            Dim maxSamples As Double = CDbl(maxBurstCount) * maxDecValue * maxTemperature
            If desiredSamples > maxSamples Then
                Return (-5)
            End If
            For decValue = maxDecValue To 1 Step -1
                decaValue = Math.Ceiling(desiredSamples / (maxBurstCount * decValue)) ' rounding up
                numberOfSamples = Math.Round(desiredSamples / (decValue * decaValue)) ' rounding to the nearest
                If numberOfSamples > maxBurstCount Then Exit For
                If numberOfSamples < minimumBurstRate Then Continue For
                actualNumberOfSamples = numberOfSamples * decValue * decaValue
                difference = Math.Abs(actualNumberOfSamples - desiredSamples)
                If difference < maxSamples Then
                    SRCounter1 = numberOfSamples
                    decValue1 = decValue
                    maxSamples = difference
                    almostActualNumberOfSamples = actualNumberOfSamples
                    decaValue1 = decaValue
                    If difference = 0 Then Exit For
                End If
            Next
            srCounter = SRCounter1
            dec = decValue1
            deca = decaValue1
            interval = (SRCounter1 * decValue1 * decaValue1) / maxThroughput
        Catch ex As Exception
            interval = -1
            Dim Message As String = ex.Message
        End Try

        Return interval

    End Function
    ''' <summary>
    ''' Finds the actual sample interval that is closest (but longer/slower) to the desired
    ''' </summary>
    ''' <param name="desiredInterval"></param>
    ''' <param name="srCounter"></param>
    ''' <param name="dec"></param>
    ''' <param name="deca"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function FindClosestInterval1(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
        ' It fixes the averaging multiplier first, as the ceiling of the cycles over 3000 × 512.
        ' It then scans every burst counter from 375 to 3000, trying as decimation the floor of
        ' the remaining cycles over the counter, and that value plus one. For 0.01 s the
        ' multiplier is 1 and the first exact pair is 1200 × 500.
        Dim interval As Double = 0
        Dim srCount As Long = 375
        Dim decValue As Long = 1
        Dim decaValue As Long = 1
        Dim actualNumberOfSamples As Double = 1
        Dim almostActualNumberOfSamples As Double = 1
        Dim SRCounter1 As Long
        Dim decValue1 As Long
        Dim decaValue1 As Long
        Dim smallestDifference As Double

        Dim analogChannelCount As Integer = 0

        Try
            Dim desiredSamples As Double = desiredInterval * BASE_CLOCK_FREQUENCY

            decaValue = Math.Round(desiredSamples) \ (MAX_BURST_COUNTER * MAX_DEC_VALUE)
            If decaValue <> desiredSamples / (MAX_BURST_COUNTER * MAX_DEC_VALUE) Then decaValue += 1

            If decaValue > MAX_DECA_VALUE Then
                interval = -2
            Else
                decaValue1 = decaValue
                desiredSamples /= decaValue
                Dim first As Boolean = True
                For srCount = MIN_BURST_COUNTER To MAX_BURST_COUNTER
                    ' The backslash division truncates: 600000 \ 1172 = 511, and the decValue + 1
                    ' trial then checks 512.
                    decValue = Math.Round(desiredSamples) \ srCount
                    If decValue > _maxDecimationFactor Then Continue For
                    almostActualNumberOfSamples = srCount * decValue
                    Dim difference As Double = Math.Abs(almostActualNumberOfSamples - desiredSamples)
                    If difference < smallestDifference Or first Then
                        SRCounter1 = srCount
                        decValue1 = decValue
                        smallestDifference = difference
                        actualNumberOfSamples = almostActualNumberOfSamples
                        first = False
                    End If
                    decValue += 1
                    If decValue > _maxDecimationFactor Then Continue For
                    almostActualNumberOfSamples = srCount * decValue
                    difference = Math.Abs(almostActualNumberOfSamples - desiredSamples)
                    If difference < smallestDifference Or difference = -1 Then
                        SRCounter1 = srCount
                        decValue1 = decValue
                        smallestDifference = difference
                        actualNumberOfSamples = almostActualNumberOfSamples
                    End If
                Next
            End If
            srCounter = SRCounter1
            dec = decValue1
            deca = decaValue1
            interval = (SRCounter1 * decValue1 * decaValue1) / BASE_CLOCK_FREQUENCY
        Catch ex As Exception
            interval = -1
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                ex.Message & vbCrLf & _
                ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim Message As String = ex.Message
        End Try

        Return interval

    End Function

    ''' <summary>
    ''' It scans only the burst counter, with decimation and multiplier held at 1, and returns at
    ''' the first counter whose error is not smaller than the best so far, giving that counter's
    ''' cycle count. If the error keeps falling up to 3000, the result is 0.
    ''' </summary>
    Private Function FindClosestInterval3(ByVal desiredInterval As Double, srCounter As Integer, dec As Integer, deca As Integer) As Double
        Dim interval As Double = 0
        Dim srCount As Long = MIN_BURST_COUNTER
        Dim decValue As Long = MIN_DEC_VALUE
        Dim decaValue As Long
        Dim actualNumberOfSamples As Double = 1
        Dim almostActualNumberOfSamples As Double = 1
        Dim SRCounter1 As Long = Nothing
        Dim decValue1 As Long = Nothing
        Dim decaValue1 As Long = Nothing
        Dim smallestDifference As Double

        Dim analogChannelCount As Integer = 0

        Try
            Dim desiredSamples As Double = desiredInterval * BASE_CLOCK_FREQUENCY
            Dim difference As Double

            'Initialize loop values
            srCount = MIN_BURST_COUNTER
            decValue = MIN_DEC_VALUE
            decaValue = MIN_DECA_VALUE
            almostActualNumberOfSamples = srCount * decValue * decaValue
            ' The first best error is the error at 375 plus 100, so 375 itself is always recorded
            ' first.
            smallestDifference = Math.Abs(almostActualNumberOfSamples - desiredSamples) + 100
            'End Initialization

            For srCount = MIN_BURST_COUNTER To MAX_BURST_COUNTER
                almostActualNumberOfSamples = srCount * decValue * decaValue
                difference = Math.Abs(almostActualNumberOfSamples - desiredSamples)
                'Determine the lowest difference between desired and actual
                If difference < smallestDifference Then
                    'Save the values that exhibit the smallest difference
                    SRCounter1 = srCount
                    decValue1 = decValue
                    decaValue1 = decaValue
                    smallestDifference = difference
                    actualNumberOfSamples = almostActualNumberOfSamples
                Else
                    srCounter = SRCounter1
                    dec = decValue
                    deca = decaValue
                    Return almostActualNumberOfSamples
                End If
            Next

        Catch ex As Exception
            Dim Message As String = ex.Message
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                    ex.Message & vbCrLf & _
                    ex.StackTrace
            SaveToLogFile(logFileName, logText)
            interval = -1
        End Try

        Return interval

    End Function


    ''' <summary>
    ''' Sets the actual interval (but still longer/slower that the desired)
    ''' </summary>
    ''' <param name="Interval">Lets keep this but also return the minimum in the range as for all other devices.</param>
    ''' <returns>Returns the actual sample interval</returns>
    ''' <remarks></remarks>
    Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval
        ' It counts every enabled channel and returns −1 when that count divided by the interval
        ' exceeds 160000; for example, eight channels at 0.00004 s would make 200,000.
        ' FindClosestInterval then chooses the counters. Exceptions are logged and give −1.
        Dim interval1 As Double = 0
        Dim srCounter As Long
        Dim dec As Long
        Dim deca As Long
        Dim actualInterval As Double
        Dim channelCount As Double = 0
        Dim desiredInterval As Double = Interval
        Dim throughput As Double
        Dim number As Integer

        Try
            'Get the channel count so thoughput can be calculated
            For Each channel As IChannel In Channels
                If channel.Enabled Then
                    channelCount += 1
                End If
            Next
            'TEST FOR MAX THROUGHPUT
            'Max throughput constant is 160000 for analog channels. 
            If ((channelCount / Interval)) > MAX_THROUGHPUT Then
                Return -1
            End If

            ' srCounter, dec and deca are Long here while FindClosestInterval takes ByRef Integer,
            ' so VB passes them through temporary Integers and copies the results back.
            actualInterval = FindClosestInterval(Interval, srCounter, dec, deca)

            If channelCount > 0 Then
                ' This is the total rate of the chosen setting: one channel with 375 × 400 × 4
                ' gives 60,000,000 / 600,000 = 100 per second. If no triple was found the divisor
                ' is 0, the Double result is infinite, and the check below fails.
                throughput = ((BASE_CLOCK_FREQUENCY * channelCount) / (srCounter * dec * deca))
            Else
                ' With no channel enabled, a message is shown, but throughput stays 0, so a
                ' positive interval is still applied.
                MsgBox("no channels enabled")
            End If
            ' All three counters and _sampleInterval are replaced together, so GetSampleInterval
            ' afterwards reports the same period that was returned. Otherwise a message box
            ' appears, the counters are unchanged, and 0 is returned.
            If throughput <= MAX_THROUGHPUT AndAlso actualInterval > 0 Then
                _burstrateDivider = srCounter
                _decimationFactor = dec
                _averagingCounter = deca

                interval1 = actualInterval
                _sampleInterval = actualInterval
                number = _decimationFactor * _averagingCounter
            Else
                MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                    ex.Message & vbCrLf & _
                    ex.StackTrace
            SaveToLogFile(logFileName, logText)
            interval1 = -1
        End Try
        Return interval1

    End Function

    ''' <summary>
    ''' Returns the range of sample intervals for this device
    ''' </summary>
    ''' <returns>Returns the interval range</returns>
    ''' <remarks></remarks>
    Private Function GetSampleIntervalRange() As Range(Of Double)
        ' The bounds are fixed by the counter limits: the minimum is 375 / 60,000,000 = 6.25 µs
        ' and the maximum is 3000 × 512 × 40000 / 60,000,000 = 1024 s. They ignore the channel
        ' count and the frequency-input limits that FindClosestInterval applies.
        Dim range As Range(Of Double) = New Range(Of Double)

        Try
            ' CDbl makes the product Double, because in Integer arithmetic 3000 × 512 × 40000
            ' would overflow.
            range.Maximum = CDbl(MAX_BURST_COUNTER) * MAX_DEC_VALUE * MAX_DECA_VALUE / BASE_CLOCK_FREQUENCY
            range.Minimum = MIN_BURST_COUNTER * MIN_DEC_VALUE * MIN_DECA_VALUE / BASE_CLOCK_FREQUENCY
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
               ex.Message & vbCrLf & _
               ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim Message As String = ex.Message
        End Try

        Return range
    End Function



#End Region

End Class
End Namespace
