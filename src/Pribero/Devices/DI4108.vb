Imports System.Net.Sockets
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.Pribero.Storage
Imports WindowsApplication1.Pribero.Trigger

Namespace Pribero.Devices

    ''' <summary>
    ''' Model of one acquisition unit reached over USB or UDP. It owns a fixed list of eleven
    ''' channels built in its constructors, and it keeps the sample-rate dividers and the storage,
    ''' trigger and timed-recording settings.
    ''' </summary>
    Public Class DI4108
        Implements WindowsApplication1.Pribero.Devices.IDevice
        Implements WindowsApplication1.Pribero.Storage.IStorage
        Implements WindowsApplication1.Pribero.Trigger.ITrigger
        Implements WindowsApplication1.Pribero.Storage.ITimedStorage

        ''' <summary>
        ''' The USB constructors copy this into _ModelNumber, while the UDP constructor writes
        ''' "DI-4108E" instead, so ModelNumber tells the two connection kinds apart. The
        ''' parameterless constructor keeps this value through the field initializer.
        ''' </summary>
        Friend Const ModelName As String = "DI-4108"
        ''' <summary>
        ''' Every interval is a count of this 60 MHz clock: interval = burst divider × decimation ×
        ''' averaging count / 60e6.
        ''' </summary>
        Friend Const BASE_CLOCK_FREQUENCY As Double = 60000000.0
        ''' <summary>
        ''' 375 clocks is 6.25 µs, the shortest burst, and 60e6 / 375 = 160000, the same figure as
        ''' MAX_THROUGHPUT.
        ''' </summary>
        Friend Const MAX_BURST_COUNTER As Integer = 3000
        ''' <summary>
        ''' Lower end of the burst-counter loop in FindClosestInterval when the frequency input is
        ''' off, and the lower bound of _burstRateDividerRange in every device constructor. The
        ''' search never goes above MAX_BURST_COUNTER (3000), even though BurstRateDivider accepts
        ''' values up to 65535.
        ''' </summary>
        Friend Const MIN_BURST_COUNTER As Integer = 375
        ''' <summary>
        ''' Decimation bounds for the search: a candidate whose rounded decimation is above 512 or
        ''' below 1 is skipped. MIN_DEC_VALUE is also one factor of the 6.25 µs minimum that
        ''' GetSampleIntervalRange reports.
        ''' </summary>
        Friend Const MAX_DEC_VALUE As Integer = 512
        Friend Const MIN_DEC_VALUE As Integer = 1
        ''' <summary>
        ''' Upper bound on the averaging count. In FindClosestInterval a burst counter whose
        ''' smallest usable averaging count is above 40000 is skipped. Together, 3000 × 512 × 40000
        ''' clocks (1024 s) is the longest interval accepted, and longer requests return -5.
        ''' </summary>
        Friend Const MAX_DECA_VALUE As Integer = 40000
        Friend Const MIN_DECA_VALUE As Integer = 1
        ''' <summary>
        ''' Total samples per second allowed with the frequency input off. SetSampleInterval
        ''' compares it with the enabled channel count divided by the requested interval, and then
        ''' by the found interval; MaxThroughput reports it. Example: four channels at 0.0001 s is
        ''' 40000 samples/s, within the limit.
        ''' </summary>
        Friend Const MAX_THROUGHPUT As Double = 160000
        ''' <summary>
        ''' Used in place of MAX_THROUGHPUT, together with MIN_BURST_COUNTER_WITH_RATE, whenever the
        ''' frequency input is enabled.
        ''' </summary>
        Friend Const MAX_THROUGHPUT_WITH_RATE As Double = 40000
        ''' <summary>
        ''' Equal to MAX_BURST_COUNTER, so when the frequency input is enabled the burst-counter
        ''' loop in FindClosestInterval runs from 3000 to 3000, a single pass.
        ''' </summary>
        Friend Const MIN_BURST_COUNTER_WITH_RATE As Integer = 3000
        ''' <summary>
        ''' Same value as MAX_DEC_VALUE. DecimationFactor clamps against this constant, while the
        ''' interval search uses MAX_DEC_VALUE.
        ''' </summary>
        Friend Const _maxDecimationFactor As Integer = 512
        ''' <summary>
        ''' Compared with HardwareRev parsed as hex: 78 is "4E" and 80 is "50".
        ''' </summary>
        Friend Const HARDWARE_REV_STAND_ALONE_SUPPORTED As Integer = 78
        ''' <summary>
        ''' RecordOnPUSupported compares against 80, while StandaloneSupported and EthernetSupported
        ''' both compare against 78. A revision of "4F" (79) therefore passes the stand-alone and
        ''' Ethernet checks but not the record-on-power-up check.
        ''' </summary>
        Friend Const HARDWARE_REV_RECORD_ON_PU_SUPPORTED As Integer = 80
        Friend Const HARDWARE_REV_ETHERNET_SUPPORTED As Integer = 78
        ''' <summary>
        ''' Compared with FirmwareRev, a string such as "1.39" built from the device's hex reply
        ''' divided by 100.
        ''' </summary>
        Friend Const FIRMWARE_REV_UTC_SUPPORTED As Single = 1.39F
        ''' <summary>
        ''' Each device constructor replaces this with a range of 375 to 65535.
        ''' </summary>
        Friend _burstRateDividerRange As New Range(Of Integer)
        Private _Description As String
        Private _Running As Boolean

        ''' <summary>
        ''' Shared by every device query. Its runtime type picks the branch in SendCommandWithEcho,
        ''' FirmwareRev, HardwareRev and GetKey, and EthernetSupported casts it to LibUSBConnection
        ''' when it is not a UDPConnection. The parameterless constructor leaves it Nothing, so the
        ''' revision, key and command queries come back empty until Connection is set.
        ''' </summary>
        Public WithEvents _Connection As IConnection
        ''' <summary>
        ''' Created together with the device object. Of the methods here, only GetHardwareRev2 reads
        ''' it, polling its Available count during the first wait after the port command is sent.
        ''' </summary>
        Public WithEvents _UDPListener As UdpClient = New UdpClient
        Friend _commandBuffer() As Byte
        Private _acquiring As Boolean = False

        Private _DataBuffer() As Short
        Private _asciData As String = ""
        ''' <summary>
        ''' Filled by each device constructor with at least one entry. SerialNumber returns this
        ''' list itself, and its setter stores the caller's list reference, so edits made through
        ''' either side are shared.
        ''' </summary>
        Friend _serialNumber As List(Of String)
        Private _dllName As String
        ''' <summary>
        ''' The UDP constructor resets it to 0, and GetSerialNumber sets 2 when its outer handler
        ''' catches an exception. Status reads and writes it without any check.
        ''' </summary>
        Friend _status As Integer = 0
        Private _ModelNumber As String = ModelName
        ''' <summary>
        ''' Key tests this for "" to decide whether to query the device, so only a non-empty reply
        ''' from GetKey is kept here.
        ''' </summary>
        Friend _key As String = ""
        ''' <summary>
        ''' Read by the analog loop in each device constructor. Widening it would push the digital,
        ''' frequency and counter numbers up, and MaxThroughput's fixed index 9 would then point at
        ''' another channel.
        ''' </summary>
        Private _analogChannelsRange As New Range(Of Integer)
        Private _digitalChannelsRange As New Range(Of Integer)
        Private _rateChannelsRange As New Range(Of Integer)
        Private _counterChannelsRange As New Range(Of Integer)

        Private _sampleInterval As Double = 0.001
        ''' <summary>
        ''' Middle factor of the interval product. The DecimationFactor setter caps it at 512, and
        ''' SetSampleInterval writes the searched value directly; either change shows in
        ''' SampleInterval at once.
        ''' </summary>
        Private _decimationFactor As Integer = 1 'number of points to decimate like
        ''' <summary>
        ''' 60000 clocks at 60 MHz, with decimation and averaging of 1, is 1 ms, which matches the
        ''' _sampleInterval default above.
        ''' </summary>
        Private _burstrateDivider As Integer = 60000
        ''' <summary>
        ''' Third factor of the interval product, 1 by default. Raising it by a whole factor
        ''' multiplies the interval by the same factor, e.g. 2 turns the default 1 ms into 2 ms.
        ''' </summary>
        Private _averagingCounter As Integer = 1
        ''' <summary>
        ''' Upper clamp for AveragingCounter.
        ''' </summary>
        Private _maxAveragingCounter As Integer = 32767
        ''' <summary>
        ''' Cache behind HardwareRev, holding the two-character hex revision such as "4E". It stays
        ''' "" until a query returns something else, and the three support properties parse it as
        ''' hex on each read.
        ''' </summary>
        Private _HardwareRev As String = ""
        ''' <summary>
        ''' Only StandaloneSupported writes this, overwriting it on each read, so it holds the last
        ''' answer that property gave.
        ''' </summary>
        Private _StandaloneFlag As Boolean = False

        Private _connectionType As Type

        ''' <summary>
        ''' Written only by EthernetSupported, which overwrites it on every read.
        ''' </summary>
        Private _ethernetSupportedFlag As Boolean = False
        Private _fileFormat As WindowsApplication1.Pribero.Storage.FileFormat = WindowsApplication1.Pribero.Storage.FileFormat.WHC '.WHC, .CSV
        Private _fileSize As Long = 0 '0=infinite size until stopped
        Private _recordingLength As Long = 0
        Private _recordingMode As WindowsApplication1.Pribero.Storage.RecordingMode
        ''' <summary>
        ''' &amp;H600 is 1536.
        ''' </summary>
        Private _headerSize As Integer = &H600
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
        ''' Stays empty until a device constructor copies the sixteen hysteresis values in, so after
        ''' the parameterless constructor PossibleHysteresisValues returns an empty list.
        ''' </summary>
        Private _possibleHysteresisValues As New List(Of Double)
        Private _remoteStorageEnabled As Integer = 0
        Private _remoteStorageLevel As Integer = 0

        ''' <summary>
        ''' Cache behind FirmwareRev, holding the formatted revision such as "1.39". A "timeout"
        ''' from the USB reader is put back to "" so that the next read queries again.
        ''' </summary>
        Private _firwareRev As String = ""
        Private _viewerAvailable As Boolean = False
        Private _sampleIntervalMode As Integer = 0
        ''' <summary>
        ''' Written only by RecordOnPUSupported, which overwrites it on every read.
        ''' </summary>
        Private _recordOnPUSupportedFlag As Boolean = False
        ''' <summary>
        ''' True by default. Only the SyncSupported setter changes it, and no device query is
        ''' involved.
        ''' </summary>
        Private _syncSupportedFlag As Boolean = True
        ''' <summary>
        ''' Initialised when the object is created. Each device constructor assigns Now again to
        ''' both dates, so start and end begin equal.
        ''' </summary>
        Private _startDateTime As Date = Now
        Private _endDateTime As Date = Now
        Private _dailyRecordFlag As Boolean = False
        Private _timedStorageFlag As Boolean = False
        Private _UTCSupportFlag As Boolean = False
        ''' <summary>
        ''' True by default and independent of _UTCSupportFlag: UTCFlag stores whatever a caller
        ''' sets, whether or not LocaltimeSupported has reported support.
        ''' </summary>
        Private _UTCFlag As Boolean = True
        Private _recordOnPowerUpFlag As Boolean = False
        ''' <summary>
        ''' Holds eleven channels after any device constructor and none after the parameterless one.
        ''' Only the constructors add to it. MaxThroughput reads its position 9, and
        ''' FindClosestInterval walks it to count enabled channels.
        ''' </summary>
        Private _Channels As New List(Of WindowsApplication1.Pribero.Channels.IChannel)

        ''' <summary>
        ''' Sixteen entries from 0 to 4080. The constructors copy the values into
        ''' _possibleHysteresisValues as Doubles.
        ''' </summary>
        Private HYSTERESIS_VALUES As New Dictionary(Of Integer, Integer) From {{0, 0}, {1, 16}, {2, 32}, {3, 48}, {4, 64}, {5, 96}, {6, 144},
                                                                            {7, 208}, {8, 304}, {9, 448}, {10, 640}, {11, 928}, {12, 1344},
                                                                            {13, 1592}, {14, 2816}, {15, 4080}}
        ''' <summary>
        ''' Builds no connection and no channels. Members that index Channels or talk to the device
        ''' need one of the other constructors.
        ''' </summary>
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Takes a USB device with one or more serial numbers. The list must not be empty, because
        ''' the first entry goes to the connection. All entries are copied, so later changes to the
        ''' caller's list do not reach this device.
        ''' </summary>
        Public Sub New(ByVal myUSBDevice As LibUsbDotNet.Main.UsbRegistry, ByVal serialNumber As List(Of String))
            ' The connection is built before any field is set, so an empty list throws
            ' ArgumentOutOfRangeException here and no object is returned.
            _Connection = New WindowsApplication1.Pribero.Connections.LibUSBConnection(myUSBDevice, serialNumber(0))
            _Description = ""
            _Running = False
            _acquiring = False
            _serialNumber = New List(Of String)
            For Each item As String In serialNumber
                _serialNumber.Add(item)
            Next
            _ModelNumber = DI4108.ModelName
            ' Supplies the bounds of the analog loop below. The digital, rate and counter ranges
            ' set next are stored but do not drive any loop in this constructor.
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            _digitalChannelsRange = New Range(Of Integer)(0, 6)
            _rateChannelsRange = New Range(Of Integer)(1, 1)
            _counterChannelsRange = New Range(Of Integer)(1, 1)
            ' BurstRateDivider checks candidates against this range, while the interval search
            ' keeps to 375 to 3000 through its own loop bounds.
            _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)

            _startDateTime = Now
            _endDateTime = Now
            _dailyRecordFlag = False
            _timedStorageFlag = False

            Dim i As Integer
            Dim myChannel As WindowsApplication1.Pribero.Channels.IChannel

            ' Channel numbers follow list order: analog 0 to 7 sit at indexes 0 to 7. The For loop
            ' leaves i at 8, so the digital input is 8, frequency 9 and counter 10. MaxThroughput
            ' reads index 9 as the frequency input, and all three constructors must keep this
            ' order.
            For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                myChannel = New DI4108AnalogIn(i)
                _Channels.Add(myChannel)
            Next
            myChannel = New DI4108DigitalIn(i)
            _Channels.Add(myChannel)
            i += 1
            myChannel = New DI4108FrequencyIn(i)
            _Channels.Add(myChannel)
            i += 1
            myChannel = New DI4108CounterIn(i)
            _Channels.Add(myChannel)
            ' Clearing before the copy keeps the list at exactly sixteen entries, one per
            ' dictionary key, in the same order as HYSTERESIS_VALUES.
            _possibleHysteresisValues.Clear()
            For Each item In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(item.Value)
            Next
        End Sub
        ''' <summary>
        ''' Same build as the list overload, for a single serial number.
        ''' </summary>
        Public Sub New(ByVal myUSBDevice As LibUsbDotNet.Main.UsbRegistry, ByVal serialNumber As String)
            ' The single string goes both to the connection and into a new one-entry list, so
            ' SerialNumber(0) holds it.
            _Connection = New WindowsApplication1.Pribero.Connections.LibUSBConnection(myUSBDevice, serialNumber)
            _Description = ""
            _Running = False
            _acquiring = False
            _serialNumber = New List(Of String)
            _serialNumber.Add(serialNumber)
            _ModelNumber = DI4108.ModelName
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            _digitalChannelsRange = New Range(Of Integer)(0, 6)
            _rateChannelsRange = New Range(Of Integer)(1, 1)
            _counterChannelsRange = New Range(Of Integer)(1, 1)
            _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
            _startDateTime = Now
            _endDateTime = Now
            _dailyRecordFlag = False
            _timedStorageFlag = False
            Dim i As Integer
            Dim myChannel As WindowsApplication1.Pribero.Channels.IChannel

            ' As in the list overload, the value of i after this loop, 8, numbers the digital
            ' input, so the three trailing channels get 8, 9 and 10.
            For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                myChannel = New DI4108AnalogIn(i)
                _Channels.Add(myChannel)
            Next
            myChannel = New DI4108DigitalIn(i)
            _Channels.Add(myChannel)
            i += 1
            myChannel = New DI4108FrequencyIn(i)
            _Channels.Add(myChannel)
            i += 1
            myChannel = New DI4108CounterIn(i)
            _Channels.Add(myChannel)
            _possibleHysteresisValues.Clear()
            For Each item In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(item.Value)
            Next
        End Sub
        ''' <summary>
        ''' Ethernet variant with model "DI-4108E". It starts with _sampleInterval at 0.01, but
        ''' SampleInterval reads the dividers, which still give 0.001 s until SetSampleInterval
        ''' runs.
        ''' </summary>
        Public Sub New(ByVal myConnection As UDPConnection)
            ' Any exception in this block is caught and only its message is kept locally, so the
            ' object can be returned with only some of its channels built.
            Try
                ' The connection is stored first, so it is in place even if a later step in this
                ' block throws.
                _Connection = myConnection
                _Description = ""
                _Running = False
                _acquiring = False
                _ModelNumber = "DI-4108E"
                _serialNumber = New List(Of String)
                ' If myConnection is Nothing, this line throws NullReferenceException, which the
                ' Catch swallows. The object then has its model name set, but an empty serial list
                ' and no channels.
                _serialNumber.Add(myConnection._SerialNumber)
                _sampleInterval = 0.01
                _analogChannelsRange = New Range(Of Integer)(0, 7)
                _digitalChannelsRange = New Range(Of Integer)(0, 6)
                _rateChannelsRange = New Range(Of Integer)(1, 1)
                _counterChannelsRange = New Range(Of Integer)(1, 1)
                _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)

                ' Only this constructor assigns _status; the USB constructors keep the field
                ' initializer's 0.
                _status = 0
                _startDateTime = Now
                _endDateTime = Now
                _dailyRecordFlag = False
                _timedStorageFlag = False
                Dim i As Integer
                Dim myChannel As WindowsApplication1.Pribero.Channels.IChannel

                For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                    myChannel = New DI4108AnalogIn(i)
                    _Channels.Add(myChannel)
                Next
                myChannel = New DI4108DigitalIn(i)
                _Channels.Add(myChannel)
                i += 1
                myChannel = New DI4108FrequencyIn(i)
                _Channels.Add(myChannel)
                i += 1
                myChannel = New DI4108CounterIn(i)
                _Channels.Add(myChannel)
                _possibleHysteresisValues.Clear()
                For Each item In HYSTERESIS_VALUES
                    _possibleHysteresisValues.Add(item.Value)
                Next
            Catch ex As Exception
                Dim msg As String = ex.Message
            End Try
        End Sub
#Region "Channels Collection"
        ''' <summary>
        ''' One of the eight analog voltage inputs, ±10 V by default with six selectable ranges. The
        ''' range index, gain code and input range are tied together by position across two parallel
        ''' lists.
        ''' </summary>
        Private Class DI4108AnalogIn
            Implements WindowsApplication1.Pribero.Channels.IChannel
            Implements WindowsApplication1.Pribero.Channels.IAnalogVoltage
            Implements WindowsApplication1.Pribero.Channels.IIn
            Implements WindowsApplication1.Pribero.Channels.ISensor
            Implements IWelrovanChannel

            ''' <summary>
            ''' Set once by the numbered constructor and read back through Number, which has no
            ''' setter. physicalChannel starts from the same value but can later be changed on its
            ''' own.
            ''' </summary>
            Private _number As Integer
            ''' <summary>
            ''' The Int16 range, the same as the Short samples in the device's data buffer.
            ''' </summary>
            Private _dataRange As New Range(Of Double)(-32768, 32767)
            ''' <summary>
            ''' False at creation, so a new channel counts toward neither the throughput check in
            ''' SetSampleInterval nor the search limits until a caller enables it. Initialize leaves
            ''' it as it is.
            ''' </summary>
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0
            ''' <summary>
            ''' A copy of one pair from _possibleOversamplingModes, which is (0, "Average/CIC")
            ''' after the constructors and Initialize. The setter stores any pair, including one
            ''' that is not in PossibleReportingMethods.
            ''' </summary>
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1
            ''' <summary>
            ''' Holds only this class's own type; SupportedTypes hands out a copy.
            ''' </summary>
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            ''' <summary>
            ''' The InputRange getter rewrites this object's bounds in place from the current index
            ''' on every read. A caller keeping the returned Range therefore sees later index
            ''' changes, until Initialize swaps in a new object.
            ''' </summary>
            Private _inputRange As New Range(Of Double)(-10, 10)
            ''' <summary>
            ''' Filled by the constructor with six ranges. Position in this list is the range index
            ''' used by InputRangeIndex and gGainIndex. PossibleInputRanges returns the list itself,
            ''' so a caller that inserts or removes entries shifts what every index means.
            ''' </summary>
            Private _possibleInputRanges As New List(Of Range(Of Double))
            ''' <summary>
            ''' The SensorInputRange setter copies bounds into this object, and Initialize resets it
            ''' to the ±10 V input range.
            ''' </summary>
            Private _sensorInputRange As New Range(Of Double)(-10, 10)
            Private _sensorOutputRange As New Range(Of Double)(-10, 10)
            Private _sensorOutputUnits As String = "Volts"
            Private _sensorInputUnits As String = "Volts"
            Private _annotation As String = " "
            ''' <summary>
            ''' Reporting modes keyed by code. The constructors and Initialize take ElementAt(1),
            ''' which, with entries enumerated in the order added, is (0, "Average/CIC").
            ''' </summary>
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"},
                                                                                        {2, "Min"}}
            ''' <summary>
            ''' Default units. The Units setter keeps at most five characters and stores shorter
            ''' text unpadded, unlike engineeringUnits, which pads to five.
            ''' </summary>
            Private _units As String = "Volts"


            Private _m As Double = 1
            Private _b As Double = 0
            ''' <summary>
            ''' Set True by the constructors and by Initialize; only the changedFlag setter can make
            ''' it False again.
            ''' </summary>
            Private _changedFlag As Boolean = False

            ''' <summary>
            ''' Window scaling for IWelrovanChannel, with slope 1 and offset 0 by default. The
            ''' constructors and Initialize restore those values, and the setters store any Single.
            ''' </summary>
            Private _windowSlope As Single = 1
            Private _windowOffset As Single = 0
            ''' <summary>
            ''' Equals 20 / 16384, the value the constructor computes for ±10 V.
            ''' </summary>
            Private _euSlope As Double = 0.001220703125
            ''' <summary>
            ''' Zero for every symmetric range, since the offset formula adds the two bounds: (10 +
            ''' -10) / 32768 = 0.
            ''' </summary>
            Private _euOffset As Double = 0
            Private _engineeringUnits As String = "Volts"
            ''' <summary>
            ''' The 1 here is replaced by the channel number in the numbered constructor and in
            ''' Initialize, so analog input 5 reports physical channel 5.
            ''' </summary>
            Private _physicalChannel As Integer = 1
            Private _mvFullScaleIndex As Integer = 1
            Private _gainIndex As Integer = 0
            ''' <summary>
            ''' The 1 here is replaced by 0 in both constructors and in Initialize; the
            ''' acquisitionMode setter keeps any Byte.
            ''' </summary>
            Private _acquisitionMode As Integer = 1
            Private _thermocoupleIndex As Integer = 0
            ''' <summary>
            ''' Position in _possibleInputRanges, from 0 to 5, where 0 is ±10 V. InputRange and the
            ''' gGainIndex getter are both derived from it.
            ''' </summary>
            Private _inputRangeIndex As Integer = 0
            ''' <summary>
            ''' Each gain code matches the _possibleInputRanges entry at the same position: ±10 V is
            ''' 0, ±5 is 1, ±2 is 2, ±1 is 3, ±0.5 is 10, and ±0.2 is 4. A new range needs its code
            ''' added at the same index.
            ''' </summary>
            Private _possibleGainIndexes As New List(Of Integer) From {0, 1, 2, 3, 10, 4}

            ''' <summary>
            ''' DI4108 passes 0 to 7 here, one channel per analog input.
            ''' </summary>
            Public Sub New(ByVal number As Integer)
                _number = number

                ' The order here defines the range index used by InputRangeIndex and gGainIndex.
                _possibleInputRanges.Add(New Range(Of Double)(-10, 10))
                _possibleInputRanges.Add(New Range(Of Double)(-5, 5))
                _possibleInputRanges.Add(New Range(Of Double)(-2, 2))
                _possibleInputRanges.Add(New Range(Of Double)(-1, 1))
                _possibleInputRanges.Add(New Range(Of Double)(-0.5, 0.5))
                _possibleInputRanges.Add(New Range(Of Double)(-0.2, 0.2))

                _supportedTypes.Add(GetType(DI4108AnalogIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                ' ±10 V is entry 0 of the list just built, which agrees with _inputRangeIndex at
                ' its default of 0.
                _inputRange = New Range(Of Double)(-10, 10)

                _windowSlope = 1
                _windowOffset = 0
                ' ±10 V gives a slope of 20 / 16384 = 0.001220703125 V per count and an offset of
                ' 0 / 32768 = 0. These are set only here and in Initialize; choosing another range
                ' later leaves them as they are.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 '14 bit
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Volts"
                ' The physical channel starts equal to the logical number; the physicalChannel
                ' setter can change it later without changing Number.
                _physicalChannel = number
                _mvFullScaleIndex = 1
                _gainIndex = 0
                _acquisitionMode = 0
                _thermocoupleIndex = 0
            End Sub
            Public Sub New()
                ' Number returns _number, which is still 0 here, so this constructor leaves the
                ' channel number and the physical channel at 0.
                _number = Number

                _possibleInputRanges.Add(New Range(Of Double)(-10, 10))
                _possibleInputRanges.Add(New Range(Of Double)(-5, 5))
                _possibleInputRanges.Add(New Range(Of Double)(-2, 2))
                _possibleInputRanges.Add(New Range(Of Double)(-1, 1))
                _possibleInputRanges.Add(New Range(Of Double)(-0.5, 0.5))
                _possibleInputRanges.Add(New Range(Of Double)(-0.2, 0.2))

                _supportedTypes.Add(GetType(DI4108AnalogIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(-10, 10)

                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 '14 bit
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Volts"
                _physicalChannel = Number
                _mvFullScaleIndex = 1
                _gainIndex = 0
                _acquisitionMode = 0
                _thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' Restores the default settings while keeping Enabled, Annotation, Units,
            ''' OversamplingFactor and the sensor scaling m and b. Returns 0, or -1 after logging an
            ''' exception.
            ''' </summary>
            Public Function Initialize() As Integer Implements WindowsApplication1.Pribero.Channels.IChannel.Initialize
                ' The return value is set up front; only the Catch changes it to -1.
                Initialize = 0
                Try
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    ' _inputRangeIndex is reset here as well, because the InputRange getter
                    ' overwrites _inputRange from that index.
                    _inputRangeIndex = 0
                    ' A new Range object replaces the old one, so a Range returned earlier by
                    ' InputRange is no longer updated by this channel.
                    _inputRange = New Range(Of Double)(-10, 10)
                    _windowSlope = 1
                    _windowOffset = 0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 '14 bit
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                    _engineeringUnits = "Volts"
                    ' Number is the value given at construction, so this undoes any earlier
                    ' physicalChannel assignment.
                    _physicalChannel = Number
                    _mvFullScaleIndex = 1
                    _gainIndex = 0
                    _acquisitionMode = 0
                    _thermocoupleIndex = 0
                    ' The sensor ranges are reset to the ±10 V input range assigned above.
                    _sensorInputRange.Maximum = _inputRange.Maximum
                    _sensorInputRange.Minimum = _inputRange.Minimum
                    _sensorOutputRange.Maximum = _inputRange.Maximum
                    _sensorOutputRange.Minimum = _inputRange.Minimum
                Catch ex As Exception
                    Initialize = -1
                    ' The log text joins the failing method name, the message and the stack trace
                    ' with CRLF before SaveToLogFile writes it to logFileName.
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
            End Function

            ''' <summary>
            ''' The same Range instance is returned on every call, so a caller that changes its
            ''' bounds changes them for this channel as well.
            ''' </summary>
            Public ReadOnly Property DataRange() As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IChannel.DataRange
                Get
                    Return _dataRange
                End Get
            End Property

            ''' <summary>
            ''' Enabling an analog input raises two counts in FindClosestInterval: the analog count
            ''' that limits the burst counter, and the total channel count. It also raises the count
            ''' SetSampleInterval checks against 160000 samples/s.
            ''' </summary>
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

            ''' <summary>
            ''' Any pair is stored as given, even one that does not appear in
            ''' PossibleReportingMethods.
            ''' </summary>
            Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements WindowsApplication1.Pribero.Channels.IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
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
                    ' Cut to five characters. Passing Nothing throws.
                    If value.Count > 5 Then
                        Dim newValue = value.Substring(0, 5)
                        _units = newValue
                    Else
                        _units = value
                    End If
                End Set
            End Property

            ''' <summary>
            ''' A copy is returned, so Add or Remove on the result does not reach _supportedTypes.
            ''' </summary>
            Public ReadOnly Property SupportedTypes() As System.Collections.Generic.List(Of System.Type) Implements WindowsApplication1.Pribero.Channels.IChannel.SupportedTypes
                Get
                    Dim types As New List(Of Type)(_supportedTypes)
                    Return types
                End Get
            End Property

            Public ReadOnly Property Available() As Integer Implements WindowsApplication1.Pribero.Channels.IIn.Available
                Get
                    ' CInt(True) is -1 in Visual Basic, so an available channel reports -1. Test
                    ' for nonzero, not for 1.
                    Return CInt(_available)
                End Get
            End Property

            ''' <summary>
            ''' Setting the index changes InputRange on its next read and changes the code
            ''' gGainIndex reports. Example: index 2 gives ±2 V and code 2, and index 5 gives ±0.2 V
            ''' and code 4.
            ''' </summary>
            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                Get
                    Return _inputRangeIndex
                End Get
                Set(value As Integer)
                    ' An index outside 0 to 5 is ignored, and the previous index stays.
                    If value >= 0 And value < PossibleInputRanges.Count Then
                        _inputRangeIndex = value
                    End If

                End Set
            End Property

            Public Property InputRange() As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IIn.InputRange
                Get
                    ' The range always follows _inputRangeIndex. The setter discards values, so
                    ' choose a range through InputRangeIndex or gGainIndex.
                    _inputRange.Maximum = PossibleInputRanges.Item(_inputRangeIndex).Maximum
                    _inputRange.Minimum = PossibleInputRanges.Item(_inputRangeIndex).Minimum
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                End Set
            End Property

            ''' <summary>
            ''' The live list is returned, not a copy, and range indexes depend on its order.
            ''' </summary>
            Public ReadOnly Property PossibleInputRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements WindowsApplication1.Pribero.Channels.IIn.PossibleInputRanges
                Get
                    Return _possibleInputRanges
                End Get
            End Property

            ''' <summary>
            ''' The dictionary itself is returned. The constructors and Initialize choose its second
            ''' entry in enumeration order by ElementAt(1), so adding or removing entries through
            ''' this reference can change that default.
            ''' </summary>
            Public ReadOnly Property PossibleReportingMethods() As System.Collections.Generic.Dictionary(Of Integer, String) Implements WindowsApplication1.Pribero.Channels.IIn.PossibleReportingMethods
                Get
                    Return _possibleOversamplingModes
                End Get
            End Property

            ''' <summary>
            ''' The setter copies the bounds into the existing object instead of keeping the
            ''' caller's Range, so later changes to the caller's object do not reach this channel.
            ''' Passing Nothing throws NullReferenceException.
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

            ''' <summary>
            ''' Same copy-in-place rule as SensorInputRange; Initialize sets both sensor ranges back
            ''' to ±10 V.
            ''' </summary>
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
            Public Property changedFlag As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return _changedFlag
                End Get
                Set(value As Boolean)
                    _changedFlag = value
                End Set
            End Property

            ''' <summary>
            ''' The setter keeps any Byte, since the mask leaves 0 to 255 unchanged.
            ''' </summary>
            Public Property acquisitionMode As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return _acquisitionMode
                End Get
                Set(ByVal value As Byte)
                    _acquisitionMode = CInt(value) And &HFF
                End Set
            End Property

            Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    ' The getter derives the code from _inputRangeIndex through
                    ' _possibleGainIndexes, not from the stored _gainIndex. Example: index 4 (±0.5
                    ' V) returns 10.
                    Return _possibleGainIndexes(_inputRangeIndex)
                End Get
                Set(ByVal value As Byte)
                    Dim index As Integer = 0

                    ' The mask keeps the low 16 bits, and because the value arrives as a Byte, the
                    ' stored code is 0 to 255.
                    _gainIndex = CInt(value) And &HFFFF
                    ' Only the six codes in _possibleGainIndexes may be passed. Any other code
                    ' ends the loop with index 6, which is stored in _inputRangeIndex before the
                    ' Item lookup below throws; _gainIndex has already been changed by then.
                    For index = 0 To _possibleGainIndexes.Count - 1
                        If _gainIndex = _possibleGainIndexes.Item(index) Then
                            Exit For
                        End If
                    Next
                    ' Example: code 3 stops the loop at position 3, so the range becomes ±1 V;
                    ' code 10 stops at 4 and gives ±0.5 V.
                    _inputRangeIndex = index
                    ' The bounds are copied into the existing _inputRange, the same object the
                    ' InputRange getter refreshes on its next read.
                    _inputRange.Minimum = PossibleInputRanges.Item(_inputRangeIndex).Minimum
                    _inputRange.Maximum = PossibleInputRanges.Item(_inputRangeIndex).Maximum
                End Set
            End Property

            Public Property engineeringUnits() As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(ByVal value As String)
                    ' Always exactly five characters: "mV" becomes "mV   ", "" becomes five
                    ' spaces, and longer text is cut. Passing Nothing throws.
                    If value.Length > 5 Then
                        _engineeringUnits = value.Substring(0, 5)
                    ElseIf value.Length < 1 Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = value & Space(5 - value.Length)
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Only the constructors and Initialize compute this from the range; the setter stores
            ''' any value as given.
            ''' </summary>
            Public Property euOffset() As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(ByVal value As Double)
                    _euOffset = value
                End Set
            End Property

            Public Property euSlope() As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(ByVal value As Double)
                    _euSlope = value
                End Set
            End Property

            ''' <summary>
            ''' The setter keeps the low byte. The constructors and Initialize set it to 1 for
            ''' analog inputs.
            ''' </summary>
            Public Property mvFullScale() As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal value As Byte)
                    _mvFullScaleIndex = CInt(value) And &HFF
                End Set
            End Property

            ''' <summary>
            ''' The stored Integer is converted back to Byte on read. After construction it holds 0
            ''' to 7, and after the setter it holds a masked byte.
            ''' </summary>
            Public Property physicalChannel() As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return CInt(_physicalChannel)
                End Get
                Set(ByVal value As Byte)
                    _physicalChannel = CInt(value) And &HFF
                End Set
            End Property

            ''' <summary>
            ''' Stored and masked like physicalChannel; the constructors and Initialize reset it to
            ''' 0.
            ''' </summary>
            Public Property thermocoupleType() As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return CInt(_thermocoupleIndex)
                End Get
                Set(ByVal value As Byte)
                    _thermocoupleIndex = CInt(value) And &HFF
                End Set
            End Property

            Public Property windowOFfset() As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(ByVal value As Single)
                    _windowOffset = value
                End Set
            End Property

            Public Property windowSlope() As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return _windowSlope
                End Get
                Set(ByVal value As Single)
                    _windowSlope = value
                End Set
            End Property

            ''' <summary>
            ''' Always False for the analog input, whereas the counter and frequency inputs return
            ''' True. Assignments are discarded.
            ''' </summary>
            Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
                Get
                    Return False
                End Get
                Set(value As Boolean)

                End Set
            End Property

            ''' <summary>
            ''' Every channel class in this file returns False here and discards assignments.
            ''' </summary>
            Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    Return False
                End Get
                Set(value As Boolean)

                End Set
            End Property

            ''' <summary>
            ''' Always False, and assignments are discarded; every range in _possibleInputRanges is
            ''' symmetric about 0.
            ''' </summary>
            Public Property unipolarFlag As Boolean Implements WindowsApplication1.Pribero.Channels.IAnalogVoltage.unipolarFlag
                Get
                    Return False
                End Get
                Set(value As Boolean)

                End Set
            End Property
        End Class

        ''' <summary>
        ''' The digital input, channel number 8, read as a count over ±128 in "LSB  " units.
        ''' </summary>
        Private Class DI4108DigitalIn
            Implements WindowsApplication1.Pribero.Channels.IChannel
            Implements WindowsApplication1.Pribero.Channels.IDigital
            Implements WindowsApplication1.Pribero.Channels.IIn
            Implements IWelrovanChannel

            ''' <summary>
            ''' The device constructors pass 8, the loop variable's value after the analog inputs.
            ''' </summary>
            Private _number As Integer
            ''' <summary>
            ''' Returned by DataRange. It is the same signed 16-bit span as on the analog inputs.
            ''' </summary>
            Private _priberoRange As New Range(Of Double)(-32768, 32767)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            ''' <summary>
            ''' ±128 is the only entry in _possibleInputRanges, so InputRangeIndex is always 0.
            ''' </summary>
            Private _inputRange As New Range(Of Double)(-128, 128)
            ''' <summary>
            ''' Holds one ±128 entry, added by each constructor. InputRange is filled from it at
            ''' construction and by Initialize.
            ''' </summary>
            Private _possibleInputRanges As New List(Of Range(Of Double))
            ''' <summary>
            ''' 0 after the constructors and after Initialize. The Direction setter stores any
            ''' Integer without a check.
            ''' </summary>
            Private _iODirection As Integer = 0
            Private _annotation As String = " "
            ''' <summary>
            ''' Each channel builds its own copy of the four reporting modes, so changing one
            ''' channel's dictionary does not affect another.
            ''' </summary>
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"},
                                                                                            {2, "Min"}}
            ''' <summary>
            ''' The two trailing spaces pad it to five characters, the width engineeringUnits
            ''' produces.
            ''' </summary>
            Private _units As String = "LSB  "
            ''' <summary>
            ''' Covers the same 0 to 6 span as _digitalChannelsRange on the device.
            ''' </summary>
            Private _ports As New Range(Of Integer)(0, 6)

            Private _changedFlag As Boolean = False

            Private _windowSlope As Single = 1
            Private _windowOffset As Single = 0
            Private _euSlope As Double = 0.001220703125 '= (_maxValue - _minValue) / 32768 = _numberOfcounts * 2 ':source 2010 A-15
            Private _euOffset As Double = 0 '= (_maxValue + _minValue) / (_numberOfCounts * 2) '32768 = _numberOfcounts * 4 ':source 2010 A-15
            Private _engineeringUnits As String = "LSB  "
            ''' <summary>
            ''' Replaced by the channel number, 8, in the numbered constructor and in Initialize.
            ''' </summary>
            Private _physicalChannel As Integer = 9
            Private _mvFullScaleIndex As Integer = 0
            Private _gainIndex As Integer = 0
            ''' <summary>
            ''' The acquisitionMode setter on this class discards values, so this fixed code is what
            ''' the property always returns.
            ''' </summary>
            Private _acquisitionMode As Integer = &H28
            Private _thermocoupleIndex As Integer = 0

            Public Sub New(ByVal number As Integer)
                _number = number
                _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
                _supportedTypes.Add(GetType(DI4108DigitalIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                ' Copied from the only entry, so InputRange starts at ±128.
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum

                _windowSlope = 1
                _windowOffset = 0
                ' ±128 gives a slope of 256 / 16384 = 0.015625 per count and an offset of 0,
                ' replacing the 0.001220703125 initial value.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 '14 bit
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "LSB  "
                ' physicalChannel becomes 8, replacing the field default of 9.
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = &H28
                _thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' Sets no number, so _number stays 0 and Number reads 0.
            ''' </summary>
            Public Sub New()
                _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
                _supportedTypes.Add(GetType(DI4108DigitalIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum

                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 '14 bit
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "LSB  "
                ' Number still reads 0 here, so physicalChannel becomes 0 rather than the field
                ' default of 9.
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = &H28
                _thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' Restores the defaults, including Direction 0. Enabled, Annotation and Ports are
            ''' kept.
            ''' </summary>
            Public Function Initialize() As Integer Implements WindowsApplication1.Pribero.Channels.IChannel.Initialize
                ' Returns 0 unless the Catch runs, which logs the exception and sets -1.
                Initialize = 0
                Try
                    _iODirection = 0
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRange.Maximum = _possibleInputRanges(0).Maximum
                    _inputRange.Minimum = _possibleInputRanges(0).Minimum

                    _windowSlope = 1
                    _windowOffset = 0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 '14 bit
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                    _engineeringUnits = "LSB  "
                    ' physicalChannel goes back to Number, which is 8 for the device's digital
                    ' input, undoing any earlier physicalChannel assignment.
                    _physicalChannel = Number
                    _mvFullScaleIndex = 0
                    _gainIndex = 0
                    _acquisitionMode = &H28
                    _thermocoupleIndex = 0
                Catch ex As Exception
                    Initialize = -1
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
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

            Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements WindowsApplication1.Pribero.Channels.IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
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
                    ' Units is fixed at "LSB  ", and assigned values are discarded.
                    Return _units
                End Get
                Set(ByVal value As String)
                End Set
            End Property

            Public ReadOnly Property SupportedTypes() As System.Collections.Generic.List(Of System.Type) Implements WindowsApplication1.Pribero.Channels.IChannel.SupportedTypes
                Get
                    Dim types As New List(Of Type)(_supportedTypes)
                    Return types
                End Get
            End Property

            ''' <summary>
            ''' Unlike on the counter and frequency inputs, this setter stores the value it is
            ''' given.
            ''' </summary>
            Public Property Direction() As Integer Implements WindowsApplication1.Pribero.Channels.IDigital.Direction
                Get
                    Return _iODirection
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
            ''' Unlike on the analog input, the getter does not rebuild the range from an index; it
            ''' returns whatever bounds were last copied in.
            ''' </summary>
            Public Property InputRange() As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    ' The bounds are copied into the existing range, but euSlope and euOffset keep
                    ' the values computed for ±128.
                    _inputRange.Maximum = value.Maximum
                    _inputRange.Minimum = value.Minimum
                End Set
            End Property

            ''' <summary>
            ''' The setter keeps the caller's Range object itself, unlike InputRange, which copies
            ''' bounds, so later changes to that object show through here.
            ''' </summary>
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
                Set(ByVal value As Byte)
                End Set
            End Property

            ''' <summary>
            ''' Unlike on the analog input, this stores and returns _gainIndex directly with no
            ''' range lookup. It starts at 0, and the setter keeps the low 16 bits.
            ''' </summary>
            Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    Return _gainIndex
                End Get
                Set(ByVal value As Byte)
                    _gainIndex = CInt(value) And &HFFFF
                End Set
            End Property

            ''' <summary>
            ''' Always 0, the only position in the one-entry range list; assignments are discarded.
            ''' </summary>
            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                Get
                    Return 0
                End Get
                Set(value As Integer)
                End Set
            End Property

            Public Property engineeringUnits() As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(ByVal value As String)
                    If value.Length > 5 Then
                        _engineeringUnits = value.Substring(0, 5)
                    ElseIf value.Length < 1 Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = value & Space(5 - value.Length)
                    End If
                End Set
            End Property

            Public Property euOffset() As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(ByVal value As Double)
                    _euOffset = value
                End Set
            End Property

            Public Property euSlope() As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(ByVal value As Double)
                    _euSlope = value
                End Set
            End Property

            Public Property mvFullScale() As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal value As Byte)
                    _mvFullScaleIndex = CInt(value) And &HFF
                End Set
            End Property

            Public Property physicalChannel() As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal value As Byte)
                    _physicalChannel = CInt(value) And &HFF
                End Set
            End Property

            Public Property thermocoupleType() As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal value As Byte)
                    _thermocoupleIndex = CInt(value) And &HFF
                End Set
            End Property

            Public Property windowOFfset() As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(ByVal value As Single)
                    _windowOffset = value
                End Set
            End Property

            Public Property windowSlope() As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return _windowSlope
                End Get
                Set(ByVal value As Single)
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
        ''' The counter input, channel number 10, with a range of 0 to 65536 in "Cnts". Units,
        ''' Direction, InputRange, acquisitionMode and gGainIndex discard assigned values, so those
        ''' settings stay at their defaults.
        ''' </summary>
        Private Class DI4108CounterIn
            Implements WindowsApplication1.Pribero.Channels.IChannel
            Implements WindowsApplication1.Pribero.Channels.IDigital
            Implements WindowsApplication1.Pribero.Channels.IIn
            Implements WindowsApplication1.Pribero.Channels.ICounter
            Implements IWelrovanChannel

            ''' <summary>
            ''' The device constructors pass 10, after the digital and frequency inputs.
            ''' </summary>
            Private _number As Integer
            ''' <summary>
            ''' Returned by DataRange. It is the signed 16-bit span, while the input range runs from
            ''' 0 to 65536.
            ''' </summary>
            Private _dataRange As New Range(Of Double)(-32768, 32767)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            ''' <summary>
            ''' Stays 0 to 65536: the InputRange setter discards values, and the constructors and
            ''' Initialize copy the single list entry back.
            ''' </summary>
            Private _inputRange As New Range(Of Double)(0, 65536)
            Private _possibleInputRanges As New List(Of Range(Of Double))
            ''' <summary>
            ''' Has no initializer, so it starts at 0. The constructors and Initialize also set 0,
            ''' and the Direction setter discards values.
            ''' </summary>
            Private _iODirection As Integer
            ''' <summary>
            ''' The other channels start with a single space as their annotation, but this one
            ''' starts as "Cnts", while _units stays empty.
            ''' </summary>
            Private _annotation As String = "Cnts"
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
            Private _units As String = "" 'cnts
            ''' <summary>
            ''' A single-port range of 3; the Ports setter replaces the whole object with the
            ''' caller's.
            ''' </summary>
            Private _ports As New Range(Of Integer)(&H3, &H3)
            Private _changedFlag As Boolean = False

            Private _windowSlope As Single = 1
            Private _windowOffset As Single = 0
            Private _euSlope As Double = 0.001220703125 '= (_maxValue - _minValue) / 32768 = _numberOfcounts * 2 ':source 2010 A-15
            Private _euOffset As Double = 0 '= (_maxValue + _minValue) / (_numberOfCounts * 2) '32768 = _numberOfcounts * 4 ':source 2010 A-15
            ''' <summary>
            ''' Four characters long: the constructors assign the field directly, so only a value
            ''' written through engineeringUnits is padded to five.
            ''' </summary>
            Private _engineeringUnits As String = "Cnts"
            ''' <summary>
            ''' Replaced by the channel number, 10, in the numbered constructor and in Initialize.
            ''' </summary>
            Private _physicalChannel As Integer = 1
            Private _mvFullScaleIndex As Integer = 0
            ''' <summary>
            ''' This is 16. gGainIndex returns it and its setter discards values, so the counter
            ''' always reports 16.
            ''' </summary>
            Private _gainIndex As Integer = &H10
            ''' <summary>
            ''' Fixed, because the acquisitionMode setter on this class discards values.
            ''' </summary>
            Private _acquisitionMode As Integer = &H66
            Private _thermocoupleIndex As Integer = 0

            Public Sub New(ByVal number As Integer)
                _number = number
                ' The only range entry, so InputRangeIndex is always 0.
                _possibleInputRanges.Add(New Range(Of Double)(0, 65536))
                _supportedTypes.Add(GetType(DI4108CounterIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _iODirection = 0
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum

                _windowSlope = 1
                _windowOffset = 0
                ' 0 to 65536 gives a slope of 65536 / 16384 = 4 and an offset of 65536 / 32768 =
                ' 2.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Cnts"
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = &H10
                _acquisitionMode = &H66
                _thermocoupleIndex = 0

            End Sub
            ''' <summary>
            ''' Sets no number, so _number stays 0.
            ''' </summary>
            Public Sub New()
                _possibleInputRanges.Add(New Range(Of Double)(0, 65536))
                _supportedTypes.Add(GetType(DI4108CounterIn))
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
                _gainIndex = &H10
                _acquisitionMode = &H66
                _thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' Resets the same fields the constructors set. Enabled, Annotation, Ports and
            ''' OversamplingFactor keep their values. Returns 0, or -1 after logging an exception.
            ''' </summary>
            Public Function Initialize() As Integer Implements WindowsApplication1.Pribero.Channels.IChannel.Initialize
                Initialize = 0
                Try
                    _iODirection = 0
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRange.Maximum = _possibleInputRanges(0).Maximum
                    _inputRange.Minimum = _possibleInputRanges(0).Minimum

                    _windowSlope = 1
                    _windowOffset = 0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 '14 bit
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                    _engineeringUnits = "Cnts"
                    _physicalChannel = Number
                    _mvFullScaleIndex = 0
                    _gainIndex = &H10
                    _acquisitionMode = &H66
                    _thermocoupleIndex = 0
                Catch ex As Exception
                    Initialize = -1
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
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

            Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements WindowsApplication1.Pribero.Channels.IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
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
            ''' Returns _units, which is "" here, not "Cnts"; assignments are discarded.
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
                    Dim types As New List(Of Type)(_supportedTypes)
                    Return types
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
                Set(ByVal value As Byte)
                End Set
            End Property

            Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    Return _gainIndex
                End Get
                Set(ByVal value As Byte)
                End Set
            End Property

            ''' <summary>
            ''' Always 0; assignments are discarded.
            ''' </summary>
            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                Get
                    Return 0
                End Get
                Set(value As Integer)

                End Set
            End Property

            Public Property engineeringUnits() As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(ByVal value As String)
                    If value.Length > 5 Then
                        _engineeringUnits = value.Substring(0, 5)
                    ElseIf value.Length < 1 Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = value & Space(5 - value.Length)
                    End If
                End Set
            End Property
            Public Property euOffset() As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(ByVal value As Double)
                    _euOffset = value
                End Set
            End Property

            Public Property euSlope() As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(ByVal value As Double)
                    _euSlope = value
                End Set
            End Property

            Public Property mvFullScale() As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal value As Byte)
                    _mvFullScaleIndex = CInt(value) And &HFF
                End Set
            End Property

            Public Property physicalChannel() As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal value As Byte)
                    _physicalChannel = CInt(value) And &HFF
                End Set
            End Property

            Public Property thermocoupleType() As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal value As Byte)
                    _thermocoupleIndex = CInt(value) And &HFF
                End Set
            End Property

            Public Property windowOFfset() As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(ByVal value As Single)
                    _windowOffset = value
                End Set
            End Property

            Public Property windowSlope() As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return _windowSlope
                End Get
                Set(ByVal value As Single)
                    _windowSlope = value
                End Set
            End Property

            ''' <summary>
            ''' Returns True, as the frequency input does, while the analog and digital inputs
            ''' return False.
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
        ''' The frequency input, channel number 9, with ten full-scale ranges from 10000 Hz down to
        ''' 10 Hz. Enabling it switches the device to the 3000-count burst and the 40000 samples/s
        ''' limit.
        ''' </summary>
        Private Class DI4108FrequencyIn
            Implements WindowsApplication1.Pribero.Channels.IChannel
            Implements WindowsApplication1.Pribero.Channels.IIn
            Implements WindowsApplication1.Pribero.Channels.IFrequency
            Implements WindowsApplication1.Pribero.Channels.IDigital
            Implements IWelrovanChannel

            ''' <summary>
            ''' The device constructors pass 9, and MaxThroughput expects this channel at list
            ''' position 9.
            ''' </summary>
            Private _number As Integer
            Private _dataRange As New Range(Of Double)(-32768, 32767)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            ''' <summary>
            ''' The constructors and Initialize replace this with a new 0 to 10000 Range, the bounds
            ''' of range index 0.
            ''' </summary>
            Private _inputRange As New Range(Of Double)(0, 65536)
            Private _iODirection As Integer
            ''' <summary>
            ''' 10000 matches range index 0 and code 3. The Rate setter maps a new rate to
            ''' _gainIndex through _frequencyIndex.
            ''' </summary>
            Private _rate As Double = 10000
            ''' <summary>
            ''' Ten entries whose position is the range index. PossibleInputRanges and
            ''' SupportedFrequencyRanges both return this same list.
            ''' </summary>
            Private _possibleFrequencyRanges As New List(Of Range(Of Double))
            Private _annotation As String = " "
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"},
                                                                                            {2, "Min"}}
            ''' <summary>
            ''' Maps a rate in Hz to a code. Codes 3 to 12 line up with _possibleGainIndexes
            ''' position by position, e.g. 1000 Hz gives code 6, which is range index 3 (0 to 1000
            ''' Hz). The rates 50000 and 20000 map to 1 and 2, which have no range entry.
            ''' </summary>
            Private _frequencyIndex As New Dictionary(Of Integer, Integer) From {{50000, 1}, {20000, 2}, {10000, 3}, {5000, 4}, {2000, 5},
                                                                                    {1000, 6}, {500, 7}, {200, 8}, {100, 9}, {50, 10},
                                                                                    {20, 11}, {10, 12}}
            Private _units As String = "Hz"
            ''' <summary>
            ''' A single-port range of 2; the Ports setter replaces the whole object with the
            ''' caller's.
            ''' </summary>
            Private _ports As New Range(Of Integer)(&H2, &H2)

            Private _changedFlag As Boolean = False

            Private _windowSlope As Single = 1
            Private _windowOffset As Single = 0
            Private _euSlope As Double = 0.001220703125 '= (_maxValue - _minValue) / 32768 = _numberOfcounts * 2 ':source 2010 A-15
            Private _euOffset As Double = 0 '= (_maxValue + _minValue) / (_numberOfCounts * 2) '32768 = _numberOfcounts * 4 ':source 2010 A-15
            ''' <summary>
            ''' Only two characters long, because the constructors assign the field directly;
            ''' writing "Hz" through engineeringUnits would store "Hz   ".
            ''' </summary>
            Private _engineeringUnits As String = "Hz"
            Private _physicalChannel As Integer = 1
            Private _mvFullScaleIndex As Integer = 0
            ''' <summary>
            ''' Code 3 sits at position 0 of _possibleGainIndexes, so it pairs with 0 to 10000 Hz.
            ''' </summary>
            Private _gainIndex As Integer = 3
            ''' <summary>
            ''' Fixed, because the acquisitionMode setter on this class discards values.
            ''' </summary>
            Private _acquisitionMode As Integer = &H65
            Private _thermocoupleIndex As Integer = 0
            Private _newGainFlag As Boolean = False
            Private myConstants As New Header.Constants
            Private _baseFrequency As Double = 100000

            ''' <summary>
            ''' Position in _possibleFrequencyRanges, from 0 to 9. InputRangeIndex and the
            ''' gGainIndex setter write it, and the gGainIndex getter reads it.
            ''' </summary>
            Private _inputRangeIndex As Integer = 0
            ''' <summary>
            ''' Parallel to _possibleFrequencyRanges: position i holds the code for range i.
            ''' </summary>
            Private _possibleGainIndexes As New List(Of Integer) From {3, 4, 5, 6, 7, 8, 9, 10, 11, 12}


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
                _supportedTypes.Add(GetType(DI4108FrequencyIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                ' A new object with the bounds of range index 0, matching _inputRangeIndex 0 and
                ' code 3.
                _inputRange = New Range(Of Double)(0, 10000)

                _windowSlope = 1
                _windowOffset = 0
                ' 0 to 10000 Hz gives a slope of 10000 / 16384 = 0.6103515625 per count and an
                ' offset of 10000 / 32768 = 0.30517578125.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 '14 bit
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Hz"
                ' physicalChannel starts as 9 for the device's frequency input.
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = 3
                _acquisitionMode = &H65
                _thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' Sets no number, so _number stays 0.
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
                _supportedTypes.Add(GetType(DI4108FrequencyIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(0, 10000)

                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 '14 bit
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Hz"
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 3
                _acquisitionMode = &H65
                _thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' _inputRangeIndex is not reset here, so gGainIndex still reports the range chosen
            ''' before.
            ''' </summary>
            Public Function Initialize() As Integer Implements WindowsApplication1.Pribero.Channels.IChannel.Initialize
                ' Returns 0 unless the Catch runs, which logs the exception and sets -1.
                Initialize = 0
                Try
                    _iODirection = 0
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRange = New Range(Of Double)(0, 10000)

                    _windowSlope = 1
                    _windowOffset = 0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 '14 bit
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                    _engineeringUnits = "Hz"
                    _physicalChannel = Number
                    _mvFullScaleIndex = 0
                    ' Code 3 again, the code for 0 to 10000 Hz, so a rate chosen earlier through
                    ' Rate is no longer reflected in _gainIndex.
                    _gainIndex = 3
                    _acquisitionMode = &H65
                    _thermocoupleIndex = 0
                Catch ex As Exception
                    Initialize = -1
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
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

            Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements WindowsApplication1.Pribero.Channels.IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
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
            ''' Always "Hz"; assignments are discarded.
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
                    Dim types As New List(Of Type)(_supportedTypes)
                    Return types
                End Get
            End Property

            ''' <summary>
            ''' Fixed at 0; assignments are discarded.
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


            Public Property InputRange() As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IIn.InputRange
                Get
                    ' Returns _inputRange, which the gGainIndex setter and this property's setter
                    ' update. Unlike on the analog channel, InputRangeIndex does not update it.
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    ' The bounds are copied into the existing object, and neither _inputRangeIndex
                    ' nor the code gGainIndex reports changes.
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

            Public Property Rate() As Double Implements WindowsApplication1.Pribero.Channels.IFrequency.Rate
                Get
                    Return _rate
                End Get
                Set(ByVal value As Double)
                    _rate = value
                    ' Rate must be a key of _frequencyIndex, and _rate is converted to Integer for
                    ' the lookup. Any other value throws KeyNotFoundException after _rate has
                    ' already changed. Only _gainIndex follows the new rate; InputRangeIndex,
                    ' InputRange and the code gGainIndex returns stay unchanged.
                    _gainIndex = _frequencyIndex(_rate)
                End Set
            End Property

            ''' <summary>
            ''' The same list object PossibleInputRanges returns, so both views change together.
            ''' </summary>
            Public ReadOnly Property SupportedFrequencyRanges() As System.Collections.Generic.List(Of Range(Of Double)) Implements WindowsApplication1.Pribero.Channels.IFrequency.SupportedFrequencyRanges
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
                Set(ByVal value As Byte)
                End Set
            End Property

            Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    ' Derived from _inputRangeIndex, so it can differ from the code that Rate
                    ' stored in _gainIndex.
                    Return _possibleGainIndexes(_inputRangeIndex)
                End Get
                Set(ByVal value As Byte)
                    Dim foundIndex As Boolean = False
                    Dim index As Integer = 0

                    ' An unknown code falls back to range index 0 (0 to 10000 Hz) instead of
                    ' throwing. Example: code 6 selects index 3, 0 to 1000 Hz.
                    _gainIndex = CInt(value) And &HFFFF
                    For index = 0 To _possibleGainIndexes.Count - 1
                        If _gainIndex = _possibleGainIndexes.Item(index) Then
                            foundIndex = True
                            Exit For
                        End If
                    Next

                    ' foundIndex tells a match at the last position (index 9) apart from a loop
                    ' that ran out, which leaves index at 10, past the end of the list. Example:
                    ' code 12 matches at 9 and gives 0 to 10 Hz, while code 13 finds nothing and
                    ' falls back to 0.
                    If foundIndex Then

                        _inputRangeIndex = index
                    Else
                        _inputRangeIndex = 0
                    End If
                    ' The bounds are copied in place, so the InputRange getter now reports the
                    ' selected range.
                    _inputRange.Minimum = PossibleInputRanges.Item(_inputRangeIndex).Minimum
                    _inputRange.Maximum = PossibleInputRanges.Item(_inputRangeIndex).Maximum
                End Set
            End Property

            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                Get
                    Return _inputRangeIndex
                End Get
                Set(value As Integer)
                    ' Ignored outside 0 to 9. It does not move InputRange.
                    If value >= 0 And value < PossibleInputRanges.Count Then
                        _inputRangeIndex = value
                    End If

                End Set
            End Property

            Public Property engineeringUnits() As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(ByVal value As String)
                    If value.Length > 5 Then
                        _engineeringUnits = value.Substring(0, 5)
                    ElseIf value.Length < 1 Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = value & Space(5 - value.Length)
                    End If
                End Set
            End Property

            Public Property euOffset() As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(ByVal value As Double)
                    _euOffset = value
                End Set
            End Property

            Public Property euSlope() As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(ByVal value As Double)
                    _euSlope = value
                End Set
            End Property

            Public Property mvFullScale() As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal value As Byte)
                    _mvFullScaleIndex = CInt(value) And &HFF
                End Set
            End Property

            Public Property physicalChannel() As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal value As Byte)
                    _physicalChannel = CInt(value) And &HFF
                End Set
            End Property

            Public Property thermocoupleType() As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal value As Byte)
                    _thermocoupleIndex = CInt(value) And &HFF
                End Set
            End Property

            Public Property windowOFfset() As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(ByVal value As Single)
                    _windowOffset = value
                End Set
            End Property

            Public Property windowSlope() As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return _windowSlope
                End Get
                Set(ByVal value As Single)
                    _windowSlope = value
                End Set
            End Property

            ''' <summary>
            ''' Always True, as on the counter input; assignments are discarded.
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

#End Region
        ''' <summary>
        ''' Setting a new connection does not clear the cached firmware revision, hardware revision
        ''' or key, which were read through the previous one.
        ''' </summary>
        Public Property Connection() As IConnection Implements IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(ByVal value As IConnection)
                _Connection = value
            End Set
        End Property

        ''' <summary>
        ''' Although Private, it is reachable through IDevice.sampleIntervalMode because it
        ''' implements that member.
        ''' </summary>
        Private ReadOnly Property sampleIntervalMode() As Integer Implements IDevice.sampleIntervalMode
            Get
                Return _sampleIntervalMode
            End Get
        End Property

        Property SampleInterval() As Double Implements IDevice.SampleInterval
            Get
                ' The getter always recomputes from the three dividers and never returns
                ' _sampleInterval. The setter stores _sampleInterval only and leaves the dividers
                ' alone, so use SetSampleInterval to change the rate.
                Return GetSampleInterval()
            End Get
            Set(ByVal value As Double)
                _sampleInterval = value
            End Set
        End Property

        ReadOnly Property SampleIntervalRange() As Range(Of Double) Implements IDevice.SampleIntervalRange
            Get
                ' Spans 6.25 µs to 1024 s.
                Return GetSampleIntervalRange()
            End Get
        End Property

        Property DecimationFactor() As Integer Implements IDevice.DecimationFactor
            Get
                Return _decimationFactor
            End Get
            Set(ByVal value As Integer)
                ' Clamped from above only, at 512. Zero or negative values are stored as given,
                ' and zero makes the sample interval 0.
                If value <= _maxDecimationFactor Then
                    _decimationFactor = value
                Else
                    _decimationFactor = _maxDecimationFactor
                End If
            End Set
        End Property
        Property AveragingCounter() As Integer Implements IDevice.AveragingCounter
            Get
                Return _averagingCounter
            End Get
            Set(ByVal value As Integer)
                ' Clamped to 32767, which is below MAX_DECA_VALUE (40000). SetSampleInterval
                ' writes _averagingCounter directly, so values up to 40000 can still be held.
                If value <= _maxAveragingCounter Then
                    _averagingCounter = value
                Else
                    _averagingCounter = _maxAveragingCounter
                End If
            End Set
        End Property

        ''' <summary>
        ''' Not part of IDevice. It is the first factor in GetSampleInterval's product, so a new
        ''' value changes SampleInterval at once: 30000 with decimation and averaging of 1 gives
        ''' 0.0005 s.
        ''' </summary>
        Property BurstRateDivider() As Integer
            Get
                Return _burstrateDivider
            End Get
            Set(ByVal value As Integer)
                ' A value outside the range (375 to 65535 after construction) is dropped without
                ' error, and the previous divider stays.
                If _burstRateDividerRange.ContainsValue(value) Then
                    _burstrateDivider = value
                End If
            End Set
        End Property
        ReadOnly Property IsRunning() As Boolean Implements IDevice.IsRunning
            Get
            End Get
        End Property

        ReadOnly Property StandaloneSupported() As Boolean Implements IDevice.StandaloneSupported
            Get
                ' HardwareRev is parsed as hex, so "4E" is 78 and qualifies while "4D" is 77 and
                ' does not. An empty revision parses as 0 and gives False. Reading HardwareRev may
                ' query the device on first use.
                If Val("&H" & HardwareRev) >= HARDWARE_REV_STAND_ALONE_SUPPORTED Then
                    _StandaloneFlag = True
                Else
                    _StandaloneFlag = False
                End If

                Return _StandaloneFlag
            End Get
        End Property

        ''' <summary>
        ''' Recomputed on every read, and over USB every read sends a query to the device.
        ''' </summary>
        ReadOnly Property EthernetSupported() As Boolean Implements IDevice.EthernetSupported
            Get
                Dim isAlreadyConnected As Boolean = False
                Dim returnData As String
                Dim command As String

                ' Same hex rule as StandaloneSupported. A UDP connection counts as Ethernet
                ' support without asking the device.
                If Val("&H" & HardwareRev) >= HARDWARE_REV_ETHERNET_SUPPORTED Then
                    If _Connection.GetType Is GetType(UDPConnection) Then
                        _ethernetSupportedFlag = True
                    Else

                        ' Any connection that is not a UDPConnection is cast to LibUSBConnection
                        ' here, so other IConnection types throw InvalidCastException.
                        If Not CType(_Connection, LibUSBConnection).IsConnected Then
                            ' Connect is called only when the link is closed, so the query below
                            ' runs on an open USB connection.
                            CType(_Connection, LibUSBConnection).Connect()
                        Else
                            isAlreadyConnected = True
                        End If

                        command = "info E"
                        ' Expects a one-character reply. Any reply containing "1" means supported,
                        ' and an empty reply from a timeout or caught error gives False.
                        returnData = SendCommandWithEcho(command, 1, 200)

                        If returnData.Contains("1") Then
                            _ethernetSupportedFlag = True
                        Else
                            _ethernetSupportedFlag = False
                        End If

                        ' Only a connection opened by this property is closed, so the caller's
                        ' connection state is restored.
                        If Not isAlreadyConnected Then
                            CType(_Connection, LibUSBConnection).Disconnect()
                        End If
                    End If
                Else
                    ' A revision below 78, including an empty one, answers False without sending
                    ' "info E".
                    _ethernetSupportedFlag = False
                End If

                Return _ethernetSupportedFlag
            End Get
        End Property

        ''' <summary>
        ''' A stored flag, True by default. Unlike the other support properties, it never reads the
        ''' hardware revision.
        ''' </summary>
        Property SyncSupported() As Boolean
            Get
                Return _syncSupportedFlag
            End Get
            Set(ByVal value As Boolean)
                _syncSupportedFlag = value
            End Set
        End Property

        ReadOnly Property RecordOnPUSupported() As Boolean Implements IDevice.RecordOnPUSupported
            Get
                ' Needs a revision of "50" (80) or higher under the same hex rule.
                If Val("&H" & HardwareRev) >= HARDWARE_REV_RECORD_ON_PU_SUPPORTED Then
                    _recordOnPUSupportedFlag = True
                Else
                    _recordOnPUSupportedFlag = False
                End If

                Return _recordOnPUSupportedFlag
            End Get
        End Property

        ''' <summary>
        ''' Returns the live list; the setter stores the caller's list itself rather than copying
        ''' it.
        ''' </summary>
        Property SerialNumber() As List(Of String) Implements IDevice.SerialNumber
            Get
                Return _serialNumber
            End Get
            Set(ByVal value As List(Of String))
                _serialNumber = value
            End Set
        End Property

        ''' <summary>
        ''' Stored without checks; GetSerialNumber writes 2 here when its outer handler catches an
        ''' exception.
        ''' </summary>
        Property Status() As Integer Implements IDevice.Status
            Get
                Return _status
            End Get
            Set(ByVal value As Integer)
                _status = value
            End Set
        End Property

        ReadOnly Property Key() As String Implements IDevice.Key
            Get
                'If key has not yet been determined, get it.
                If _key = "" Then
                    ' Queried once and then kept. An empty result is not kept, so the next read
                    ' asks the device again.
                    _key = GetKey()
                End If
                Return _key
            End Get
        End Property

        ''' <summary>
        ''' The 60 MHz clock by which every interval in this class is divided.
        ''' </summary>
        ReadOnly Property BaseClockFrequency() As Double Implements IDevice.BaseClockFrequency
            Get
                Return BASE_CLOCK_FREQUENCY
            End Get
        End Property


        ''' <summary>
        ''' "DI-4108" for both USB constructors and the parameterless one, and "DI-4108E" for the
        ''' UDP constructor.
        ''' </summary>
        ReadOnly Property ModelNumber() As String Implements IDevice.ModelNumber
            Get
                Return _ModelNumber
            End Get
        End Property


        Property FirmwareRev() As String Implements IDevice.FirmwareRev
            Get
                Dim i As Integer = 3

                ' Cached after the first non-empty read. The setter discards assigned values.
                If _firwareRev = "" Then
                    ' The branch follows the connection's runtime type. For Nothing or any other
                    ' type no query is made, and "" is returned and not cached.
                    If TypeOf _Connection Is LibUSBConnection Then
                        _firwareRev = GetFirmwareRev(CType(_Connection, LibUSBConnection))
                        If _firwareRev = "timeout" Then
                            _firwareRev = ""
                        End If
                    ElseIf TypeOf _Connection Is UDPConnection Then
                        ' This branch has no "timeout" check: the UDP reader returns "" when it
                        ' fails, and that is not cached either.
                        _firwareRev = GetFirmwareRev(CType(_Connection, UDPConnection))
                    End If
                End If
                Return _firwareRev
            End Get
            Set(ByVal value As String)
            End Set
        End Property
        ReadOnly Property HardwareRev() As String Implements IDevice.HardwareRev
            Get
                Dim i As Integer = 3
                ' Cached after the first non-empty read. Over UDP a caught exception returns "", so
                ' the next read asks the device again.
                If _HardwareRev = "" Then
                    ' Same dispatch as FirmwareRev. A "timeout" reply is turned back to "", so it
                    ' is not cached.
                    If TypeOf _Connection Is LibUSBConnection Then
                        _HardwareRev = GetHardwareRev(CType(_Connection, LibUSBConnection))
                        If _HardwareRev = "timeout" Then
                            _HardwareRev = ""
                        End If
                    ElseIf TypeOf _Connection Is UDPConnection Then
                        _HardwareRev = GetHardwareRev(CType(_Connection, UDPConnection))
                    End If
                End If
                Return _HardwareRev
            End Get
        End Property
        ReadOnly Property Channels() As List(Of WindowsApplication1.Pribero.Channels.IChannel) Implements IDevice.Channels
            Get
                ' Returns a new list on every call, so callers cannot add or remove channels. The
                ' channel objects are the same instances, so setting Enabled on them changes this
                ' device.
                Return New List(Of WindowsApplication1.Pribero.Channels.IChannel)(_Channels)
            End Get
        End Property

        Property FileFormat() As WindowsApplication1.Pribero.Storage.FileFormat Implements IStorage.FileFormat
            Get
                Return _fileFormat
            End Get
            Set(ByVal value As WindowsApplication1.Pribero.Storage.FileFormat)
                _fileFormat = value
            End Set
        End Property
        Property FileSize() As Long Implements IStorage.FileSize
            Get
                Return _fileSize
            End Get
            Set(ByVal value As Long)
                _fileSize = value
            End Set
        End Property
        ''' <summary>
        ''' The field is Integer while the property is Long, so assigning a value above
        ''' Integer.MaxValue throws OverflowException.
        ''' </summary>
        Property HeaderSize() As Long Implements IStorage.HeaderSize
            Get
                Return _headerSize
            End Get
            Set(ByVal value As Long)
                _headerSize = value
            End Set
        End Property

        Property RecordingLength() As Long Implements WindowsApplication1.Pribero.Storage.IStorage.RecordingLength
            Get
                Return _recordingLength
            End Get
            Set(ByVal value As Long)
                _recordingLength = value
            End Set
        End Property

        Property RecordingMode() As RecordingMode Implements WindowsApplication1.Pribero.Storage.IStorage.RecordingMode
            Get
                Return _recordingMode
            End Get
            Set(ByVal value As RecordingMode)
                _recordingMode = value
            End Set
        End Property
#Region "ITriggers"
        ''' <summary>
        ''' This Enabled is the trigger switch, an Integer, and is separate from each channel's
        ''' Enabled.
        ''' </summary>
        Property Enabled() As Integer Implements ITrigger.Enabled
            Get
                Return _triggerEnabled
            End Get
            Set(ByVal value As Integer)
                _triggerEnabled = value
            End Set
        End Property
        ''' <summary>
        ''' Stored as given. Nothing here checks it against the eleven channel numbers or keeps it
        ''' in step with ChannelIndex.
        ''' </summary>
        Property ChannelNumber() As Integer Implements ITrigger.ChannelNumber
            Get
                Return _triggerChannel
            End Get
            Set(ByVal value As Integer)
                _triggerChannel = value
            End Set
        End Property
        Property ChannelIndex() As Integer Implements ITrigger.ChannelIndex
            Get
                Return _triggerIndex
            End Get
            Set(ByVal value As Integer)
                _triggerIndex = value
            End Set
        End Property
        ''' <summary>
        ''' Any Double is stored; membership in PossibleHysteresisValues is not checked.
        ''' </summary>
        Property HysteresisValue() As Double Implements ITrigger.HysteresisValue
            Get
                Return _triggerHysteresis
            End Get
            Set(ByVal value As Double)
                _triggerHysteresis = value
            End Set
        End Property
        Property Level() As Double Implements ITrigger.Level
            Get
                Return _triggerLevel
            End Get
            Set(ByVal value As Double)
                _triggerLevel = value
            End Set
        End Property
        ''' <summary>
        ''' Unsigned, so negative lengths cannot be stored, and no upper bound is applied;
        ''' PreTriggerLength follows the same rule.
        ''' </summary>
        Property PostTriggerLength() As UInteger Implements ITrigger.PostTriggerLength
            Get
                Return _postTriggerLength
            End Get
            Set(ByVal value As UInteger)
                _postTriggerLength = value
            End Set
        End Property
        Property PreTriggerLength() As UInteger Implements ITrigger.PreTriggerLength
            Get
                Return _preTriggerLength
            End Get
            Set(ByVal value As UInteger)
                _preTriggerLength = value
            End Set
        End Property
        Property ReArm() As Boolean Implements ITrigger.ReArm
            Get
                Return _triggerReArm
            End Get
            Set(ByVal value As Boolean)
                _triggerReArm = value
            End Set
        End Property
        Property Slope() As Integer Implements ITrigger.Slope
            Get
                Return _TriggerSlope
            End Get
            Set(ByVal value As Integer)

                _TriggerSlope = value
            End Set
        End Property
        ''' <summary>
        ''' Trigger units, separate from the channels' Units.
        ''' </summary>
        Property Units() As String Implements ITrigger.Units
            Get
                Return _triggerUnits
            End Get
            Set(ByVal value As String)
                _triggerUnits = value
            End Set
        End Property
        ''' <summary>
        ''' Returns the list itself, so changes made by a caller show up here.
        ''' </summary>
        ReadOnly Property PossibleHysteresisValues() As List(Of Double) Implements ITrigger.PossibleHysteresisValues
            Get
                Return _possibleHysteresisValues
            End Get
        End Property

        Property RemoteStorageEnabled() As Integer Implements IStorage.RemoteStorageEnabled
            Get
                Return _remoteStorageEnabled
            End Get
            Set(ByVal value As Integer)
                _remoteStorageEnabled = value
            End Set
        End Property

        Property RemoteStorageLevel() As Integer Implements IStorage.RemoteStorageLevel
            Get
                Return _remoteStorageLevel
            End Get
            Set(ByVal value As Integer)
                _remoteStorageLevel = value
            End Set
        End Property

        Property VeiwerAvailable() As Boolean Implements IStorage.VeiwerAvailable
            Get
                Return _viewerAvailable
            End Get
            Set(ByVal value As Boolean)
                _viewerAvailable = value
            End Set
        End Property

        ''' <summary>
        ''' Channels builds a new copy of the list on every read. After the parameterless
        ''' constructor the list is empty, so this read throws ArgumentOutOfRangeException.
        ''' </summary>
        ReadOnly Property MaxThroughput() As Double Implements IStorage.MaxThroughput
            Get
                ' Channels(9) is the frequency input, given the construction order of analog 0 to
                ' 7, then digital, frequency and counter.
                If Channels(9).Enabled Then
                    Return MAX_THROUGHPUT_WITH_RATE
                Else
                    Return MAX_THROUGHPUT
                End If
            End Get
        End Property

        ''' <summary>
        ''' Stored as given; nothing here requires the start to come before endDateTime.
        ''' </summary>
        Property StartDateTime() As Date Implements ITimedStorage.StartDateTime
            Get
                Return _startDateTime
            End Get
            Set(ByVal value As Date)
                _startDateTime = value
            End Set
        End Property

        Property endDateTime() As Date Implements ITimedStorage.endDateTime
            Get
                Return _endDateTime
            End Get
            Set(ByVal value As Date)
                _endDateTime = value
            End Set
        End Property

        Property DailyRecordFlag() As Boolean Implements ITimedStorage.DailyRecordFlag
            Get
                Return _dailyRecordFlag
            End Get
            Set(ByVal value As Boolean)
                _dailyRecordFlag = value
            End Set
        End Property

        Property TimedStorageFlag() As Boolean Implements ITimedStorage.TimedStorageFlag
            Get
                Return _timedStorageFlag
            End Get
            Set(ByVal value As Boolean)
                _timedStorageFlag = value
            End Set
        End Property

        ReadOnly Property UTCSupportFlag() As Boolean Implements ITimedStorage.UTCSupportFlag
            Get
                ' Reflects the last LocaltimeSupported read only, and is False until that property
                ' has been read.
                Return _UTCSupportFlag
            End Get
        End Property

        Property UTCFlag() As Boolean Implements ITimedStorage.UTCFlag
            Get
                Return _UTCFlag
            End Get
            Set(ByVal value As Boolean)
                _UTCFlag = value
            End Set
        End Property

        ''' <summary>
        ''' Stored regardless of RecordOnPUSupported, because the support check is not applied here.
        ''' </summary>
        Property RecordOnPowerUp() As Boolean Implements IStorage.RecordOnPowerUp
            Get
                Return _recordOnPowerUpFlag
            End Get
            Set(ByVal value As Boolean)
                _recordOnPowerUpFlag = value
            End Set
        End Property

        ReadOnly Property LocaltimeSupported() As Boolean Implements IStorage.LocaltimeSupported
            Get
                ' FirmwareRev is a string, and Visual Basic converts it to a number for this
                ' comparison, so "1.39" and above qualify. Reading FirmwareRev may query the
                ' device on first use.
                Dim rev As String = FirmwareRev
                ' AndAlso skips the numeric comparison for an empty revision, which could not be
                ' converted to a number. Example: "1.38" gives False and "1.40" gives True, while
                ' the "0.00" the UDP reader returns for an empty reply gives False.
                If rev <> "" AndAlso rev >= FIRMWARE_REV_UTC_SUPPORTED Then
                    _UTCSupportFlag = True
                Else
                    _UTCSupportFlag = False
                End If

                Return _UTCSupportFlag
            End Get

        End Property
#End Region
        ''' <summary>
        ''' Reads an eight-character serial over UDP. It connects, sends "info 6", waits one second,
        ''' reads up to 16 bytes and cuts out the eight characters after the echo and a separator. A
        ''' reply shorter than 12 characters, or one the cut cannot handle, gives "". The connection
        ''' is cast to UDPConnection throughout, so for any other type or Nothing the inner handler
        ''' logs, the Disconnect step fails and the outer handler sets _status to 2.
        ''' </summary>
        Private Function GetSerialNumber() As String
            Dim commandBuffer() As Byte
            Dim command As String = ""
            Dim tmpSerial As String = ""
            Try
                command = "info 6"
                commandBuffer = Text.Encoding.ASCII.GetBytes(command)

                Try
                    CType(_Connection, UDPConnection).Connect()
                    CType(_Connection, UDPConnection).Write(commandBuffer, 0, Len(command))
                    ' The fixed one-second pause gives the reply time to arrive before a single
                    ' Read, so each call takes at least a second.
                    System.Threading.Thread.Sleep(1000)
                    ' Declared with an upper bound of 15, so it has 16 bytes, matching the Read
                    ' count.
                    Dim recBuffer(15) As Byte
                    Dim byteCount As Integer = CType(_Connection, UDPConnection).Read(recBuffer, 0, 16)
                    command = System.Text.Encoding.ASCII.GetString(recBuffer, 0, byteCount)


                    If Len(command) >= 12 Then
                        Try
                            Dim idx As Integer = command.IndexOf("info 6")

                            ' Offset 7 skips "info 6" and one separator, so a reply "info 6
                            ' 12345678" yields "12345678".
                            command = command.Substring(idx + 7, 8)
                        Catch ex As Exception
                            command = ""
                        End Try
                    Else
                        command = ""
                    End If
                    tmpSerial = command
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try

                ' Runs after the inner block whether or not that block succeeded. If this throws,
                ' the outer handler sets _status to 2 and the serial read so far is still
                ' returned.
                CType(_Connection, UDPConnection).Disconnect()
                Return tmpSerial
            Catch ex As Exception
                _status = 2
                Return tmpSerial
            End Try
        End Function
        ''' <summary>
        ''' Routes a text command to SendCommandEcho for the connection's concrete type. It opens no
        ''' connection itself, so the callers shown connect first. Returns "" when the connection is
        ''' neither a UDPConnection nor a LibUSBConnection, and when an exception is caught and
        ''' logged.
        ''' </summary>
        Public Function SendCommandWithEcho(ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String Implements IDevice.SendCommandWithEcho
            Dim tmpResponse As String = ""
            Try
                If TypeOf _Connection Is UDPConnection Then
                    tmpResponse = SendCommandEcho(CType(_Connection, UDPConnection), command, returnLength, timeout)
                ElseIf TypeOf _Connection Is LibUSBConnection Then
                    tmpResponse = SendCommandEcho(CType(_Connection, LibUSBConnection), command, returnLength, timeout)
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return tmpResponse
        End Function
        ''' <summary>
        ''' Sends a command over USB through _Connection and reads a single reply of command length
        ''' plus returnLength bytes. It then cuts out the text after the echo and one separator.
        ''' When the link is closed, or the reply is shorter than expected or lacks the echo, it
        ''' returns ""; exceptions are logged.
        ''' </summary>
        Private Function SendCommandWithEcho1(ByVal myConnection As LibUSBConnection, ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String
            Dim tmpReturn As String = ""
            Dim commandBuffer() As Byte
            Dim returnBuffer(512) As Byte
            Dim bytesRead As Integer
            Dim resp As String = ""
            Dim strCmd As String = command
            ' The expected length is the echo plus the payload: "info 3" with two reply characters
            ' asks for 6 + 2 = 8 bytes.
            Dim responseLength As Integer = command.Length + returnLength
            commandBuffer = Text.Encoding.ASCII.GetBytes(strCmd)

            Try
                If CType(_Connection, LibUSBConnection).IsConnected Then
                    CType(_Connection, LibUSBConnection).Write(commandBuffer, 0, Len(strCmd))
                    bytesRead = CType(_Connection, LibUSBConnection).Read(returnBuffer, 0, responseLength)
                    resp = Text.Encoding.ASCII.GetString(returnBuffer, 0, bytesRead)

                    If Len(resp) >= responseLength Then
                        Dim idx As Integer = resp.IndexOf(strCmd) + strCmd.Length + 1

                        ' The length is recomputed as everything after the echo and separator, so
                        ' the substring runs to the end of what was read.
                        If idx > 0 Then responseLength = resp.Length - idx
                        If resp.IndexOf(strCmd) >= 0 Then tmpReturn = resp.Substring(idx, responseLength) Else tmpReturn = ""
                    Else
                        tmpReturn = ""
                    End If
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim msg As String = ex.Message

            End Try
            Return tmpReturn
        End Function
        ''' <summary>
        ''' Reads the two-character hardware revision with "info 3" over USB. The connection is
        ''' opened only if needed and closed only if opened here. Returns "" when an exception is
        ''' caught.
        ''' </summary>
        Private Function GetHardwareRev(ByVal myConnection As LibUSBConnection) As String
            Dim commandBuffer() As Byte
            Dim returnBuffer(512) As Byte
            Dim bytesRead As Integer
            Dim returnData As String
            Dim command As String
            Dim isAlreadyConnected As Boolean = False


            command = "info 3"
            commandBuffer = Text.Encoding.ASCII.GetBytes(command)

            Try
                If Not CType(_Connection, LibUSBConnection).IsConnected Then
                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    isAlreadyConnected = True
                End If
                ' Asks for two reply characters with a 100 ms timeout; SendCommandWithEcho does
                ' the write, the read and the echo removal.
                returnData = SendCommandWithEcho(command, 2, 100)
                ' Trim drops surrounding whitespace, including a trailing CR. The Replace calls
                ' then remove null characters and any CR left inside.
                returnData = returnData.Trim()
                returnData = returnData.Replace(vbNullChar, "")
                returnData = returnData.Replace(vbCr, "")
                ' Logged on every successful query, even when the cleaned reply is empty.
                logText = "hardware revision: " & returnData
                SaveToLogFile(logFileName, logText)
                If Not isAlreadyConnected Then
                    CType(_Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                returnData = ""
            End Try
            Return returnData
        End Function
        ''' <summary>
        ''' Reads the hardware revision over USB by writing "info 3" and reading up to 12 bytes
        ''' itself, instead of going through SendCommandWithEcho. From a reply of at least 9
        ''' characters it takes the two characters after the echo and a separator. Shorter replies
        ''' and caught exceptions give "". Only a connection opened here is closed.
        ''' </summary>
        Private Function GetHardwareRev3(ByVal myConnection As LibUSBConnection) As String
            Dim commandBuffer() As Byte
            Dim returnBuffer(512) As Byte
            Dim bytesRead As Integer
            Dim returnData As String
            Dim command As String
            Dim isAlreadyConnected As Boolean = False


            command = "info 3"
            commandBuffer = Text.Encoding.ASCII.GetBytes(command)

            Try
                If Not CType(_Connection, LibUSBConnection).IsConnected Then
                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    isAlreadyConnected = True
                End If
                CType(_Connection, LibUSBConnection).Write(commandBuffer, 0, Len(command))
                ' Twelve bytes leave room for the six-character echo, a separator, two revision
                ' characters and trailing bytes.
                bytesRead = CType(_Connection, LibUSBConnection).Read(returnBuffer, 0, 12)
                returnData = Text.Encoding.ASCII.GetString(returnBuffer, 0, bytesRead)
                If Len(returnData) >= 9 Then
                    Try
                        Dim idx As Integer = returnData.IndexOf("info 3")

                        returnData = returnData.Substring(idx + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                        SaveToLogFile(logFileName, logText)

                        returnData = ""
                    End Try
                Else
                    returnData = ""
                End If
                If Not isAlreadyConnected Then
                    CType(_Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)

                returnData = ""
            End Try
            Return returnData
        End Function
        ''' <summary>
        ''' Reads the hardware revision over UDP by polling Available and reading raw datagrams
        ''' itself. A connection opened here is closed again unless a step fails. When an
        ''' exception is caught it returns "", which HardwareRev does not cache.
        ''' </summary>
        Private Function GetHardwareRev(ByVal myConnection As UDPConnection) As String
            Dim commandBuffer() As Byte
            Dim returnBuffer(512) As Byte
            Dim bytesRead As Integer
            Dim command As String
            Dim isAlreadyConnected As Boolean = False
            ' Overwritten with the socket's local endpoint when this call opens the connection.
            Dim endPoint As New Net.IPEndPoint(Net.IPAddress.Any, 0)
            Dim returnBufferPort(512) As Byte

            command = "info 3"
            commandBuffer = Text.Encoding.ASCII.GetBytes(command)

            Try
                ' Port 51235 is set only when this call opens the connection; an already open
                ' connection keeps its port.
                If Not myConnection.IsConnected Then
                    isAlreadyConnected = False
                    myConnection.Port = 51235
                    myConnection.Connect()
                    ' The local port is read after Connect and sent as a "port" command, e.g.
                    ' "port 50000".
                    endPoint = CType(myConnection._UDPSocket.Client.LocalEndPoint, Net.IPEndPoint)

                    command = "port " & endPoint.Port.ToString()
                    commandBuffer = Text.Encoding.ASCII.GetBytes(command)
                    ' The local port number goes to the device before any query, on every call
                    ' that opens the connection itself.
                    myConnection.Write(commandBuffer, 0, Len(command))
                Else
                    isAlreadyConnected = True
                End If

                ' Each wait allows 200 ms, timed by the Stopwatch that is restarted just before
                ' the matching send.
                Dim timeout As Integer = 200
                Dim idleTimeout As New Stopwatch
                Dim bytesAvailable As Integer

                idleTimeout.Restart()

                ' If this call opened the connection, commandBuffer still holds the "port"
                ' command, so that command is sent a second time. If the connection was already
                ' open, it holds "info 3".
                CType(_Connection, UDPConnection).Write(commandBuffer, 0, Len(command))

                ' This is a busy poll without sleeping, for up to 200 ms. When fewer than 9 bytes
                ' are waiting nothing is read, so a short reply just runs the clock out.
                While idleTimeout.ElapsedMilliseconds < timeout
                    bytesAvailable = CType(_Connection, UDPConnection).Available
                    If bytesAvailable < 9 Then
                        Continue While
                    Else
                        ' Asks for exactly the count that Available reported, into
                        ' returnBufferPort, which both loops share.
                        bytesRead = CType(_Connection, UDPConnection).Read(returnBufferPort, 0, bytesAvailable)
                        ' GetString decodes all 513 bytes of returnBufferPort, not only bytesRead,
                        ' so command becomes 513 characters long with trailing nulls.
                        command = Text.Encoding.ASCII.GetString(returnBufferPort)
                        ' A timeout of 0 ends the loop right after a single read.
                        timeout = 0
                    End If
                End While
                ' The query itself is sent only after the first wait has ended, whatever that wait
                ' received.
                command = "info 3"
                commandBuffer = Text.Encoding.ASCII.GetBytes(command)
                myConnection.Write(commandBuffer, 0, Len(command))
                ' This reset is required: a read in the first loop left timeout at 0, which would
                ' skip the wait for the "info 3" reply.
                timeout = 200
                idleTimeout.Restart()

                While idleTimeout.ElapsedMilliseconds < timeout
                    bytesAvailable = CType(_Connection, UDPConnection).Available
                    If bytesAvailable < 9 Then
                        Continue While
                    Else
                        bytesRead = CType(_Connection, UDPConnection).Read(returnBufferPort, 0, bytesAvailable)
                        command = Text.Encoding.ASCII.GetString(returnBufferPort)
                        timeout = 0
                    End If
                End While

                ' Because the whole buffer is decoded, this length test only separates "no reply"
                ' (command is still the 6-character "info 3") from "some reply".
                If Len(command) >= 9 Then
                    Try
                        Dim idx As Integer = command.IndexOf("info 3")

                        ' Offset 7 skips the 6-character echo plus one separator, so a reply "info
                        ' 3 4E" yields "4E". If the echo is missing, IndexOf gives -1 and the two
                        ' characters at offset 6 are taken.
                        command = command.Substring(idx + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                        SaveToLogFile(logFileName, logText)

                        command = ""
                    End Try
                Else
                    command = ""
                End If
                If Not isAlreadyConnected Then myConnection.Disconnect()

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)

                ' An empty result lets HardwareRev ask the device again on its next read.
                command = ""
            End Try


            Return command

        End Function
        ''' <summary>
        ''' Follows the same port-then-query sequence as the UDP GetHardwareRev. Its first wait
        ''' polls _UDPListener.Available while reading through _Connection, and it leaves the
        ''' connection open. When an exception is caught, it returns the exception message instead
        ''' of "".
        ''' </summary>
        Private Function GetHardwareRev2(ByVal myConnection As UDPConnection) As String
            Dim commandBuffer() As Byte
            Dim returnBuffer(512) As Byte
            Dim bytesRead As Integer
            Dim command As String
            Dim isAlreadyConnected As Boolean = False
            Dim endPoint As New Net.IPEndPoint(Net.IPAddress.Any, 0)
            Dim returnBufferPort(512) As Byte


            command = "info 3"
            commandBuffer = Text.Encoding.ASCII.GetBytes(command)

            Try
                If Not myConnection.IsConnected Then
                    isAlreadyConnected = False
                    myConnection.Port = 51235
                    myConnection.Connect()
                    endPoint = CType(myConnection._UDPSocket.Client.LocalEndPoint, Net.IPEndPoint)

                    command = "port " & endPoint.Port.ToString()
                    commandBuffer = Text.Encoding.ASCII.GetBytes(command)
                    myConnection.Write(commandBuffer, 0, Len(command))
                Else
                    isAlreadyConnected = True
                End If

                Dim timeout As Integer = 200
                Dim idleTimeout As New Stopwatch
                Dim bytesAvailable As Integer

                idleTimeout.Restart()

                CType(_Connection, UDPConnection).Write(commandBuffer, 0, Len(command))
                While idleTimeout.ElapsedMilliseconds < timeout
                    bytesAvailable = _UDPListener.Available
                    If bytesAvailable < 9 Then
                        Continue While
                    Else
                        bytesRead = CType(_Connection, UDPConnection).Read(returnBufferPort, 0, bytesAvailable)
                        command = Text.Encoding.ASCII.GetString(returnBufferPort)
                        timeout = 0
                    End If

                End While


                command = "info 3"
                commandBuffer = Text.Encoding.ASCII.GetBytes(command)
                myConnection.Write(commandBuffer, 0, Len(command))

                idleTimeout.Restart()
                While idleTimeout.ElapsedMilliseconds < timeout
                    bytesAvailable = CType(_Connection, UDPConnection).Available
                    If bytesAvailable < 9 Then
                        Continue While
                    Else
                        bytesRead = CType(_Connection, UDPConnection).Read(returnBufferPort, 0, bytesAvailable)
                        command = Text.Encoding.ASCII.GetString(returnBufferPort)
                        timeout = 0
                    End If

                End While

                If Len(command) >= 9 Then
                    Try
                        Dim idx As Integer = command.IndexOf("info 3")

                        command = command.Substring(idx + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                        SaveToLogFile(logFileName, logText)

                        command = ""
                    End Try
                Else
                    command = ""
                End If

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)

                command = ex.Message
            End Try


            Return command

        End Function
        ''' <summary>
        ''' Sends "info 2" and turns the two-character hex reply into a revision string: the value
        ''' divided by 100 with two decimals. The connection is closed only if this call opened it.
        ''' </summary>
        Private Function GetFirmwareRev(ByVal myConnection As UDPConnection) As String
            Dim commandBuffer() As Byte
            Dim returnBuffer(512) As Byte
            Dim bytesRead As Integer
            Dim returnData As String
            Dim command As String
            Dim isAlreadyConnected As Boolean = False

            command = "info 2"
            commandBuffer = Text.Encoding.ASCII.GetBytes(command)

            Try
                If Not CType(_Connection, UDPConnection).IsConnected Then
                    CType(_Connection, UDPConnection).Connect()
                Else
                    isAlreadyConnected = True
                End If
                ' Asks for two reply characters with a 200 ms timeout.
                returnData = SendCommandWithEcho(command, 2, 200)
                returnData = returnData.Trim()
                returnData = returnData.Replace(vbNullChar, "")
                returnData = returnData.Replace(vbCr, "")
                ' Example: "8B" is 139, which becomes "1.39". An empty reply parses as 0 and gives
                ' "0.00", and FirmwareRev caches that like any other non-empty value.
                returnData = (Val("&H" & returnData) / 100).ToString("F2")
                If Not isAlreadyConnected Then
                    CType(_Connection, UDPConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)

                returnData = ""
            End Try
            Return returnData
        End Function
        ''' <summary>
        ''' Same hex conversion as the UDP overload, over a USB connection that is opened only if
        ''' needed and closed only if opened here. Unlike the UDP overload, an empty or timed-out
        ''' reply returns "timeout", which FirmwareRev does not cache.
        ''' </summary>
        Private Function GetFirmwareRev(ByVal myConnection As LibUSBConnection) As String
            Dim commandBuffer() As Byte
            Dim returnBuffer(512) As Byte
            Dim bytesRead As Integer
            Dim returnData As String
            Dim command As String
            Dim isAlreadyConnected As Boolean = False

            command = "info 2"
            commandBuffer = Text.Encoding.ASCII.GetBytes(command)

            Try
                If Not CType(_Connection, LibUSBConnection).IsConnected Then
                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    isAlreadyConnected = True
                End If

                returnData = SendCommandWithEcho(command, 2, 200)
                returnData = returnData.Trim()
                returnData = returnData.Replace(vbNullChar, "")
                returnData = returnData.Replace(vbCr, "")
                If returnData = "" OrElse returnData = "timeout" Then
                    returnData = "timeout"
                Else
                    ' Example: "8C" is 140 and becomes "1.40". "F2" always keeps two decimals, so
                    ' "64" (100) becomes "1.00".
                    returnData = (Val("&H" & returnData) / 100).ToString("F2")
                End If
                If Not isAlreadyConnected Then
                    CType(_Connection, LibUSBConnection).Disconnect()
                End If

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)

                returnData = ""
            End Try
            Return returnData
        End Function
        ''' <summary>
        ''' Sends "info 4" and returns up to 16 reply characters. Only a USB connection is opened
        ''' here; for UDP no connect step is made. Returns "" when an exception is caught, so Key
        ''' asks again on its next read.
        ''' </summary>
        Private Function GetKey() As String
            Dim commandBuffer() As Byte
            Dim returnBuffer(512) As Byte
            Dim bytesRead As Integer
            Dim returnData As String
            Dim command As String
            Dim isAlreadyConnected As Boolean = False

            command = "info 4"
            commandBuffer = Text.Encoding.ASCII.GetBytes(command)

            Try
                If TypeOf _Connection Is LibUSBConnection Then
                    If Not CType(_Connection, LibUSBConnection).IsConnected Then
                        CType(_Connection, LibUSBConnection).Connect()
                    Else
                        isAlreadyConnected = True
                    End If
                End If
                ' Asks for sixteen reply characters with a 200 ms timeout, the longest reply any
                ' query in this class requests.
                returnData = SendCommandWithEcho(command, 16, 200)

                If TypeOf _Connection Is LibUSBConnection Then
                    ' The empty Then branch keeps an already open USB connection open; only a
                    ' connection opened here is closed.
                    If isAlreadyConnected Then
                    Else
                        CType(_Connection, LibUSBConnection).Disconnect()
                    End If

                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)

                returnData = ""
            End Try
            Return returnData
        End Function
        ''' <summary>
        ''' Reads the key over USB by writing "info 4" and reading the reply itself, instead of
        ''' going through SendCommandWithEcho, then cuts 16 characters after the echo and a
        ''' separator. Short replies and caught exceptions give "", and only a connection opened
        ''' here is closed.
        ''' </summary>
        Private Function GetKey1() As String
            Dim commandBuffer() As Byte
            Dim returnBuffer(512) As Byte
            Dim bytesRead As Integer
            Dim returnData As String
            Dim command As String
            Dim isAlreadyConnected As Boolean = False

            command = "info 4"
            commandBuffer = Text.Encoding.ASCII.GetBytes(command)

            Try
                If Not CType(_Connection, LibUSBConnection).IsConnected Then
                    isAlreadyConnected = False
                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    isAlreadyConnected = True
                End If
                CType(_Connection, LibUSBConnection).Write(commandBuffer, 0, Len(command))
                bytesRead = CType(_Connection, LibUSBConnection).Read(returnBuffer, 0, 5)
                returnData = Text.Encoding.ASCII.GetString(returnBuffer, 0, bytesRead)
                If Len(returnData) >= 24 Then
                    Try
                        Dim idx As Integer = returnData.IndexOf("info 4")
                        returnData = returnData.Substring(idx + 7, 16)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        returnData = ""
                    End Try
                Else
                    returnData = ""
                End If
                If Not isAlreadyConnected Then

                    CType(_Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                returnData = ""
            End Try
            Return returnData
        End Function
        ''' <summary>
        ''' Interval in seconds = burst divider × decimation × averaging count / 60 MHz. The
        ''' defaults 60000 × 1 × 1 give 0.001 s.
        ''' </summary>
        Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval
            Dim si As Double = 0
            Dim myInterval As Double = 0

            Try

                myInterval = _burstrateDivider
                myInterval *= _decimationFactor
                myInterval *= _averagingCounter
                ' Multiplying in Double avoids Integer overflow at the largest product, 6.144e10
                ' clocks.
                myInterval /= BASE_CLOCK_FREQUENCY
                si = myInterval
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim msg As String = ex.Message
            End Try
            ' Returns 0 if the Catch runs, because si is set only after the division finishes.
            Return si
        End Function
        ''' <summary>
        ''' Searches for the burst counter, decimation and averaging count whose product in 60 MHz
        ''' clocks comes nearest the requested interval in seconds. It returns that product in
        ''' seconds and the three counts through the ByRef outputs. Example with one analog channel
        ''' at 0.001 s: the target is 60000 clocks, and the first exact hit is 375 × 160 × 1.
        ''' Returns -5 when the request exceeds 1024 s and -1 when an exception is caught; in both
        ''' cases the outputs are not written.
        ''' </summary>
        Private Function FindClosestInterval(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double

            Dim srCount As Long
            Dim decimate As Long
            Dim daccount As Long
            Dim tmpRecalculatedInterval As Double
            Dim bestsrCount As Long
            Dim bestDecimationFactor As Long
            Dim bestReadCounter As Long
            Dim recalculatedInterval As Double
            Dim maxThroughput_clocks As Double
            Dim groupThroughput As Double
            Dim enabledAnalogCount As Integer = 0
            Dim tmpDifference As Double
            Dim desiredInverval_clocks As Double
            Dim tmpGroupThroughput As Double = 0
            Dim throughput As Double = 0
            Dim tmpInterval As Double = 0

            ' testInterval starts as the request and is only ever raised, by the 1 ms floor and by
            ' the frequency-input limit, never lowered.
            Dim testInterval As Double = desiredInterval
            Dim myConstants As New Header.Constants
            Dim readcount As Integer
            Dim maxThroughputWithRate As Boolean = False
            ' Both start at the normal limits, and the channel scan below tightens them when it
            ' finds an enabled frequency input.
            Dim minBurstCounter As Integer = MIN_BURST_COUNTER
            Dim maxThroughput As Integer = 160000
            Dim maxAnalogThroughput As Integer = 160000
            Dim enabledChannels As Double = 0

            Try

                'determine enabled analog voltage channels
                For Each channel In _Channels
                    ' Only enabled channels count. enabledChannels counts every enabled channel,
                    ' while enabledAnalogCount counts only analog voltage inputs. Any enabled
                    ' IFrequency channel switches the search to the tighter limits: a burst
                    ' counter of 3000 only, and 40000 samples/s across all enabled channels.
                    If channel.Enabled Then
                        If TypeOf channel Is IAnalogVoltage Then
                            enabledAnalogCount += 1
                        End If
                        If TypeOf channel Is WindowsApplication1.Pribero.Channels.IFrequency Then
                            maxThroughputWithRate = True
                            minBurstCounter = MIN_BURST_COUNTER_WITH_RATE
                            maxThroughput = MAX_THROUGHPUT_WITH_RATE
                        End If
                        enabledChannels += 1
                    End If
                Next


                'adjust desired sample interval to throughput limitation
                If myHeader.FileStorageMode = FileFormat.WHC Then
                    ' The 1 ms floor depends on myHeader.FileStorageMode, not on this device's
                    ' FileFormat property. The header mode must therefore be set before a rate is
                    ' chosen.
                    If testInterval < 0.001 Then
                        testInterval = 0.001
                    End If
                End If
                If maxThroughputWithRate Then
                    ' With the frequency input enabled, the interval is raised until all enabled
                    ' channels together stay at or below 40000 samples/s. Example: five enabled
                    ' channels at 0.0001 s would be 50000/s, so the interval becomes 5 / 40000 =
                    ' 0.000125 s.
                    If maxThroughput < 1 / testInterval * enabledChannels Then
                        testInterval = (enabledChannels / maxThroughput)
                    End If
                End If

                ' choose total number of loops
                desiredInverval_clocks = testInterval * BASE_CLOCK_FREQUENCY
                ' CDbl forces Double arithmetic, because 3000 × 512 × 40000 = 6.144e10 overflows
                ' Integer. This value (6.144e10 clocks, or 1024 s) is both the upper limit and the
                ' starting "best difference". The first candidate that passes every test is
                ' therefore always taken.
                maxThroughput_clocks = CDbl(MAX_BURST_COUNTER) * MAX_DEC_VALUE * MAX_DECA_VALUE
                If desiredInverval_clocks > maxThroughput_clocks Then
                    ' Example: 2000 s is 1.2e11 clocks, above 6.144e10, so -5 comes back;
                    ' SetSampleInterval then shows its throughput message and returns 0.
                    Return -5
                End If

                ' With the frequency input enabled, minBurstCounter is 3000 and this loop runs
                ' once. Example: 0.001 s then becomes 3000 × 20 × 1.
                For srCount = minBurstCounter To MAX_BURST_COUNTER
                    ' readcount is the smallest averaging count that keeps decimation within 512
                    ' for this srCount, floored at 1. Example: 0.01 s (600000 clocks) at srCount
                    ' 375 gives floor(600000 / 192000) = 3.
                    readcount = Math.Floor(desiredInverval_clocks / (512 * srCount))
                    If readcount < 1 Then
                        readcount = 1
                    End If
                    ' Any averaging count above maxLoops would need a decimation below 1.
                    Dim maxLoops As Integer = Math.Ceiling(desiredInverval_clocks / (1 * srCount))
                    ' A long interval with a small srCount would need more than 40000 averaging
                    ' passes, so that srCount is skipped. As a result, 1024 s is reachable only
                    ' with srCount 3000.
                    If readcount > MAX_DECA_VALUE Then
                        Continue For
                    End If
                    ' Eleven averaging counts from readcount upward are tried, since rounding the
                    ' decimation at a slightly larger count can land closer to the target.
                    For daccount = readcount To readcount + 10
                        If daccount > 40000 Or daccount > maxLoops Then
                            Continue For
                        End If
                        ' The decimation is rounded, not floored, so the product can end up just
                        ' above or just below the target.
                        decimate = Math.Round(desiredInverval_clocks / (srCount * daccount))
                        ' Example at 0.01 s with srCount 375: an averaging count of 3 gives
                        ' decimation 533, which is over 512 and skipped, while 4 gives 400. That
                        ' is an exact 600000-clock product, which ends the averaging loop for this
                        ' srCount.
                        If decimate > 512 Then
                            Continue For
                        End If
                        If decimate < 1 Then
                            Continue For
                        End If
                        groupThroughput = BASE_CLOCK_FREQUENCY / (daccount * decimate * srCount) * enabledAnalogCount
                        ' The achieved interval in seconds, used only by the 1 ms floor check
                        ' below.
                        tmpInterval = (daccount * decimate * srCount) / BASE_CLOCK_FREQUENCY
                        ' The 1 ms floor is checked again on the achieved interval, because
                        ' rounding the decimation can take it below the raised target.
                        If myHeader.FileStorageMode = FileFormat.WHC Then
                            If tmpInterval < 0.001 Then
                                Continue For
                            End If
                        End If
                        ' The burst rate per analog channel is 60 MHz / srCount, and times the
                        ' analog count it must stay at or below 160000. At srCount 375 one analog
                        ' channel already reaches 160000, two need srCount 750 or more, and all
                        ' eight need 3000. This check uses maxAnalogThroughput, which stays 160000
                        ' even when the frequency input is enabled.
                        throughput = BASE_CLOCK_FREQUENCY / (srCount) * enabledAnalogCount
                        tmpGroupThroughput = (srCount * decimate * daccount) / BASE_CLOCK_FREQUENCY
                        ' Example: with two analog inputs enabled at 0.001 s, every srCount from
                        ' 375 to 749 fails here, and the first exact hit is 750 × 80 × 1.
                        If throughput > maxAnalogThroughput Then
                            Continue For
                        End If
                        ' The candidate's product in clocks, e.g. 375 × 160 × 1 = 60000 for a 1 ms
                        ' target.
                        tmpRecalculatedInterval = srCount * decimate * daccount
                        If maxThroughputWithRate Then
                            ' With the frequency input enabled, every enabled channel at the
                            ' achieved interval is counted against 40000 samples/s.
                            tmpGroupThroughput = enabledChannels * BASE_CLOCK_FREQUENCY / tmpRecalculatedInterval
                            ' Example outside WHC mode: the frequency input plus three analog
                            ' inputs at 0.0001 s give 3000 × 2 × 1 = 6000 clocks. Then 4 × 60e6 /
                            ' 6000 = 40000 samples/s, exactly at the limit, so the candidate
                            ' passes.
                            If tmpGroupThroughput > maxThroughput Then
                                Continue For
                            End If
                        End If
                        ' Distance from the target in clocks; 0 means the product equals the
                        ' request exactly.
                        tmpDifference = Math.Abs(tmpRecalculatedInterval - desiredInverval_clocks)

                        ' maxThroughput_clocks now holds the smallest difference found so far. A
                        ' later candidate wins only when it is strictly closer, so ties keep the
                        ' earliest one: the smallest srCount, then the smallest averaging count.
                        If tmpDifference < maxThroughput_clocks Then
                            bestsrCount = srCount
                            bestDecimationFactor = decimate
                            maxThroughput_clocks = tmpDifference
                            recalculatedInterval = tmpRecalculatedInterval
                            bestReadCounter = daccount
                            ' Exit For leaves only the averaging loop and the srCount loop goes
                            ' on. With the strict "<" above, nothing can replace an exact match.
                            If tmpDifference = 0 Then
                                Exit For
                            End If
                        End If
                    Next
                Next
                ' If no combination passed every test, the three outputs are 0 and the return
                ' value is 0.
                srCounter = bestsrCount
                dec = bestDecimationFactor
                deca = bestReadCounter
                ' Long counts keep the product exact up to 6.144e10 clocks before the division.
                FindClosestInterval = bestsrCount * bestDecimationFactor * bestReadCounter / BASE_CLOCK_FREQUENCY
            Catch ex As Exception
                ' In this case the ByRef outputs keep their incoming values.
                FindClosestInterval = -1
                Dim msg As String = ex.Message
            End Try
            Return FindClosestInterval
        End Function
        ''' <summary>
        ''' Walks the decimation from 512 down to 1. For each value it takes the smallest averaging
        ''' count that keeps the burst counter at or below 3000, rounds the burst counter from that,
        ''' and keeps the product nearest the target. It skips candidates under 1 ms in WHC mode,
        ''' over 160000 analog samples/s, or with a burst counter under 375. In WHC mode a request
        ''' under 1 ms also raises a message box but is not changed. Returns -5 above 1024 s and -1
        ''' when an exception is caught.
        ''' </summary>
        Private Function FindClosestInterval4(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double

            Dim srCount As Long
            Dim decimate As Long
            Dim readcount As Long
            Dim tmpRecalculatedInterval As Double
            Dim bestsrCount As Long
            Dim bestDecimationFactor As Long
            Dim bestReadCounter As Long
            Dim recalculatedInterval As Double
            Dim maxThroughput_clocks As Double
            Dim groupThroughput As Double
            Dim enabledAnalogCount As Integer = 0
            Dim tmpDifference As Double
            Dim desiredInverval_clocks As Double
            Dim tmpGroupInterval As Double = 0
            Dim throughput As Double = 0
            Dim tmpInterval As Double = 0
            Dim clockFrequency As Integer = 60000000
            Dim maxBurstCounter As Integer = MAX_BURST_COUNTER
            Dim minBurstCounter As Integer = MIN_BURST_COUNTER
            Dim maxDecValue As Integer = MAX_DEC_VALUE
            Dim maxDecaValue As Integer = MAX_DECA_VALUE
            Dim maxThroughput As Double = MAX_THROUGHPUT

            Try

                If myHeader.FileStorageMode = FileFormat.WHC Then
                    If desiredInterval < 0.001 Then
                        MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
                    End If
                End If
                'determine enabled analog voltage channels
                For Each channel In _Channels
                    If channel.Enabled Then
                        If TypeOf channel Is IAnalogVoltage Then
                            enabledAnalogCount += 1
                        End If
                    End If
                Next


                ' choose total number of loops
                desiredInverval_clocks = desiredInterval * clockFrequency
                maxThroughput_clocks = CDbl(maxBurstCounter) * maxDecValue * maxDecaValue
                If desiredInverval_clocks > maxThroughput_clocks Then
                    Return -5
                End If

                For decimate = maxDecValue To 1 Step -1

                    ' Example at 0.001 s with one analog input: decimations 512 down to 161 give
                    ' burst counters under 375 that fail the throughput test, and decimation 160
                    ' gives 375 × 160 × 1 exactly.
                    readcount = Math.Ceiling(desiredInverval_clocks / (maxBurstCounter * decimate))
                    srCount = Math.Round(desiredInverval_clocks / (decimate * readcount))

                    groupThroughput = clockFrequency / (readcount * decimate * srCount) * enabledAnalogCount


                    tmpInterval = (readcount * decimate * srCount) / clockFrequency

                    If myHeader.FileStorageMode = FileFormat.WHC Then
                        If tmpInterval < 0.001 Then
                            Continue For
                        End If
                    End If
                    throughput = clockFrequency / srCount * enabledAnalogCount
                    tmpGroupInterval = (srCount * decimate * readcount) / clockFrequency
                    If throughput > MAX_THROUGHPUT Then
                        Continue For
                    End If
                    If srCount > maxBurstCounter Then
                        Exit For
                    End If
                    If srCount < minBurstCounter Then
                        Continue For
                    End If

                    tmpRecalculatedInterval = srCount * decimate * readcount
                    tmpDifference = Math.Abs(tmpRecalculatedInterval - desiredInverval_clocks)

                    If tmpDifference < maxThroughput_clocks Then

                        bestsrCount = srCount
                        bestDecimationFactor = decimate
                        maxThroughput_clocks = tmpDifference
                        recalculatedInterval = tmpRecalculatedInterval
                        bestReadCounter = readcount
                        If tmpDifference = 0 Then
                            Exit For
                        End If

                    End If
                Next
                srCounter = bestsrCount
                dec = bestDecimationFactor
                deca = bestReadCounter
                FindClosestInterval4 = bestsrCount * bestDecimationFactor * bestReadCounter / CDbl(clockFrequency)
            Catch ex As Exception
                FindClosestInterval4 = -1
                Dim msg As String = ex.Message
            End Try
            Return FindClosestInterval4
        End Function
        ''' <summary>
        ''' Walks the decimation from 512 down to 1. For each value it takes the smallest averaging
        ''' count that keeps the burst counter at or below 3000, rounds the burst counter from that,
        ''' skips it below 375, and keeps the product nearest the target, stopping on an exact
        ''' match. No channel, throughput or 1 ms checks apply. Returns -5 above 1024 s and -1 when
        ''' an exception is caught. For 0.001 s the result is 375 × 160 × 1.
        ''' </summary>
        Private Function FindClosestInterval2(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double

            Dim srCount As Long
            Dim decimate As Long
            Dim readcount As Long
            Dim tmpRecalculatedInterval As Double
            Dim bestsrCount As Long
            Dim bestDecimationFactor As Long
            Dim bestReadCounter As Long
            Dim recalculatedInterval As Double
            Dim maxThroughput_clocks As Double
            Dim enabledAnalogCount As Integer = 0
            Dim tmpDifference As Double
            Dim desiredInverval_clocks As Double
            Dim clockFrequency As Integer = 60000000
            Dim maxBurstCounter As Integer = MAX_BURST_COUNTER
            Dim minBurstCounter As Integer = MIN_BURST_COUNTER
            Dim maxDecValue As Integer = MAX_DEC_VALUE
            Dim maxDecaValue As Integer = MAX_DECA_VALUE

            Try

                'chosse total number of cycles
                desiredInverval_clocks = desiredInterval * clockFrequency
                maxThroughput_clocks = CDbl(maxBurstCounter) * maxDecValue * maxDecaValue
                If desiredInverval_clocks > maxThroughput_clocks Then
                    Return -5
                End If

                'choose number of csrCount, DecimationFactor, decaCounter
                For decimate = maxDecValue To 1 Step -1

                    readcount = Math.Ceiling(desiredInverval_clocks / (maxBurstCounter * decimate))
                    srCount = Math.Round(desiredInverval_clocks / (decimate * readcount))

                    If srCount > maxBurstCounter Then
                        Exit For
                    End If
                    If srCount < minBurstCounter Then
                        Continue For
                    End If

                    tmpRecalculatedInterval = srCount * decimate * readcount
                    tmpDifference = Math.Abs(tmpRecalculatedInterval - desiredInverval_clocks)

                    If tmpDifference < maxThroughput_clocks Then

                        bestsrCount = srCount
                        bestDecimationFactor = decimate
                        maxThroughput_clocks = tmpDifference
                        recalculatedInterval = tmpRecalculatedInterval
                        bestReadCounter = readcount
                        If tmpDifference = 0 Then
                            Exit For
                        End If

                    End If
                Next

                'calulate the actual interval
                srCounter = bestsrCount
                dec = bestDecimationFactor
                deca = bestReadCounter
                FindClosestInterval2 = bestsrCount * bestDecimationFactor * bestReadCounter / CDbl(clockFrequency)
            Catch ex As Exception
                FindClosestInterval2 = -1
                Dim msg As String = ex.Message
            End Try
            Return FindClosestInterval2
        End Function
        ''' <summary>
        ''' Fixes the averaging count first, as the smallest whole number of 3000 × 512-clock passes
        ''' that covers the target, and divides the target by it. Then, for each burst counter from
        ''' 375 to 3000, it tries the floored decimation and the next one up, keeping the product
        ''' nearest the divided target. The outputs receive the chosen counts and the result is
        ''' their product over 60 MHz. A caught exception is logged and gives -1.
        ''' </summary>
        Private Function FindClosestInterval1(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double

            Dim recalculatedInterval As Double
            Dim bestsrCount As Long, bestDecimationFactor As Long, bestReadCounter As Long
            Dim difference As Double

            Dim enabledAnalogCount As Integer = 0
            Dim FindClosestInterval As Double = 0

            Try
                Dim testInterval As Double = desiredInterval
                Dim tmpIntervalDifference As Double
                Dim srCount, decimateFactor, readCount As Long
                Dim interval As Double

                testInterval *= BASE_CLOCK_FREQUENCY
                ' \ is integer division, and the equality test below rounds the result up.
                ' Example: a 0.01 s target is 600000 clocks, and 600000 \ 1536000 gives 0, which
                ' becomes 1.
                readCount = testInterval \ (MAX_BURST_COUNTER * MAX_DEC_VALUE)
                If readCount = testInterval / (MAX_BURST_COUNTER * MAX_DEC_VALUE) Then
                Else
                    readCount += 1
                End If
                If readCount > MAX_DECA_VALUE Then
                    FindClosestInterval = -2
                Else
                    bestReadCounter = readCount
                    testInterval /= readCount
                    Dim firstPass As Boolean = True
                    For srCount = MIN_BURST_COUNTER To MAX_BURST_COUNTER
                        ' The floored decimation for this burst counter. The steps below also try
                        ' one more, since the nearest product can lie just above the target.
                        decimateFactor = testInterval \ srCount
                        If decimateFactor > MAX_DEC_VALUE Then
                            Continue For
                        End If
                        interval = srCount * decimateFactor
                        tmpIntervalDifference = Math.Abs(interval - testInterval)
                        ' firstPass makes the first candidate win, because difference starts at 0.
                        If tmpIntervalDifference < difference Or firstPass Then
                            bestsrCount = srCount
                            bestDecimationFactor = decimateFactor
                            difference = tmpIntervalDifference
                            recalculatedInterval = interval
                            firstPass = False
                        End If

                        decimateFactor += 1
                        If decimateFactor > MAX_DEC_VALUE Then
                            Continue For
                        End If
                        interval = srCount * decimateFactor
                        tmpIntervalDifference = Math.Abs(interval - testInterval)
                        If tmpIntervalDifference < difference Or tmpIntervalDifference = -1 Then
                            bestsrCount = srCount
                            bestDecimationFactor = decimateFactor
                            difference = tmpIntervalDifference
                            recalculatedInterval = interval
                        End If
                    Next
                End If
                srCounter = bestsrCount
                dec = bestDecimationFactor
                deca = bestReadCounter
                FindClosestInterval = bestsrCount * bestDecimationFactor * bestReadCounter / BASE_CLOCK_FREQUENCY
            Catch ex As Exception
                FindClosestInterval = -1
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim msg As String = ex.Message
            End Try
            Return FindClosestInterval
        End Function
        ''' <summary>
        ''' Takes its three counts ByVal, so the caller never sees the values written to them. It
        ''' holds decimation and averaging at 1 and walks the burst counter up from 375. As soon as
        ''' the distance from the target stops shrinking, it returns that candidate's product in
        ''' clocks; if the distance shrinks all the way to 3000, the loop ends and 0 is returned.
        ''' Exceptions are logged and give -1.
        ''' </summary>
        Private Function FindClosestInterval3(ByVal desiredInterval As Double, ByVal srCounter As Integer, ByVal dec As Integer, ByVal deca As Integer) As Double

            Dim recalculatedInterval As Double
            Dim bestsrCount As Long, bestDecimationFactor As Long, bestReadCounter As Long
            Dim difference As Double

            Dim enabledAnalogCount As Integer = 0
            Dim FindClosestInterval As Double = 0

            Try
                Dim testInterval As Double = desiredInterval
                Dim tmpIntervalDifference As Double
                Dim srCount, decimateFactor, readCount As Long
                Dim interval As Double

                testInterval *= BASE_CLOCK_FREQUENCY
                srCount = MIN_BURST_COUNTER
                decimateFactor = 1
                readCount = 1
                interval = srCount * decimateFactor * readCount
                ' The added 100 makes the first burst counter, 375, always count as an
                ' improvement.
                difference = Math.Abs(interval - testInterval) + 100
                For srCount = MIN_BURST_COUNTER To MAX_BURST_COUNTER
                    interval = srCount * decimateFactor * readCount

                    tmpIntervalDifference = Math.Abs(interval - testInterval)
                    If tmpIntervalDifference < difference Then
                        bestsrCount = srCount
                        bestDecimationFactor = decimateFactor
                        bestReadCounter = readCount
                        difference = tmpIntervalDifference
                        recalculatedInterval = interval
                    Else
                        srCounter = bestsrCount
                        dec = decimateFactor
                        deca = readCount
                        Return interval
                    End If
                Next


            Catch ex As Exception
                Dim msg As String = ex.Message
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                FindClosestInterval = -1
            End Try
            Return FindClosestInterval

        End Function
        ''' <summary>
        ''' Chooses and applies the hardware dividers for the requested interval in seconds. Enable
        ''' channels first, because both the throughput check and the divider search depend on which
        ''' channels are enabled. Returns the achieved interval on success. Returns -1 when the
        ''' request is over 160000 samples/s or an exception is caught, and 0 when the found
        ''' combination is refused.
        ''' </summary>
        Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval
            Dim burstCounter, decimate, deca As Long
            Dim closestInterval As Double
            Dim groupThroughput As Double
            Dim channelCount As Double = 0
            Dim desiredInterval As Double = Interval

            Try

                For Each item As IChannel In Channels
                    If item.Enabled = True Then
                        channelCount += 1
                    End If
                Next

                ' This early check counts every enabled channel, not only the analog ones.
                ' Example: eight channels at 0.00004 s is 200000 samples/s, over 160000, so -1 is
                ' returned and nothing changes.
                If channelCount / Interval > MAX_THROUGHPUT Then
                    ' An Interval of 0 with any channel enabled divides to positive infinity and
                    ' also returns here.
                    Return -1
                End If

                ' A -5 or -1 from the search leaves burstCounter, decimate and deca at 0.
                closestInterval = FindClosestInterval(Interval, burstCounter, decimate, deca)

                ' With no channels enabled the message box is shown, but groupThroughput stays 0,
                ' so the dividers below are still applied.
                If channelCount > 0 Then
                    ' When the counts are 0 this Double division gives positive infinity rather
                    ' than an exception, so the apply branch is skipped. Normal case: two channels
                    ' at 375 × 160 × 1 clocks give 60e6 × 2 / 60000 = 2000 samples/s.
                    groupThroughput = BASE_CLOCK_FREQUENCY * channelCount / (burstCounter * decimate * deca)
                Else
                    MsgBox("no channels enabled")
                End If

                ' closestInterval > 0 screens out the -5 and -1 search failures, as well as a
                ' search that found no candidate and returned 0.
                If groupThroughput <= MAX_THROUGHPUT AndAlso closestInterval > 0 Then
                    ' The three fields are written together. GetSampleInterval recomputes the
                    ' interval from them, so SampleInterval then reads back closestInterval.
                    _burstrateDivider = burstCounter
                    _decimationFactor = decimate
                    _averagingCounter = deca
                    SetSampleInterval = closestInterval
                    _sampleInterval = closestInterval
                    Dim overallDivider As Integer = _decimationFactor * _averagingCounter
                Else
                    ' In this branch no field changes and the function returns 0.
                    MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                SetSampleInterval = -1
            End Try
            Return SetSampleInterval
        End Function
        ''' <summary>
        ''' Builds a new Range on each call from the constant limits only, so it does not reflect
        ''' the 1 ms WHC floor or the frequency-input limits that FindClosestInterval applies.
        ''' </summary>
        Private Function GetSampleIntervalRange() As Range(Of Double)
            Dim countRange As New Range(Of Double)
            Dim myValue As Double

            Try
                ' CDbl first avoids Integer overflow: 3000 × 512 × 40000 / 60e6 = 1024 s.
                myValue = CDbl(MAX_BURST_COUNTER) * MAX_DEC_VALUE * MAX_DECA_VALUE / BASE_CLOCK_FREQUENCY
                countRange.Maximum = myValue
                ' This product (375) fits in Integer: 375 / 60e6 = 6.25 µs.
                myValue = MIN_BURST_COUNTER * MIN_DEC_VALUE * MIN_DECA_VALUE / BASE_CLOCK_FREQUENCY
                countRange.Minimum = myValue
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim msg As String = ex.Message
            End Try
            Return countRange
        End Function
    End Class
End Namespace
