Imports LibUsbDotNet
Imports LibUsbDotNet.Main
Imports System.Text
Imports LibUsbDotNet.DeviceNotify
Imports System.Threading
Imports System.Math
Imports System.Net.Sockets
Imports System.Net


Namespace Pribero.Devices
    Public Class DI4785
        Implements IDevice, Storage.IStorage, Trigger.ITrigger, Storage.ITimedStorage
        'we are going to need a lot of constructors for this class
        Friend Const ModelName As String = "DI-4785"
        ''' <summary>
        ''' Divisor that turns a counter product in clock counts into seconds. For example, 375 x
        ''' 160 x 1 = 60000 counts gives 60000 / 60000000 = 0.001 s, and the searches multiply a
        ''' requested interval by this value to work in counts.
        ''' </summary>
        Friend Const BASE_CLOCK_FREQUENCY As Double = 60000000
        ''' <summary>
        ''' Bounds of the first timing stage in the searches. With both decimation stages at 1, the
        ''' 375 lower bound gives the shortest interval, 375 / 60000000 = 6.25 microseconds, which
        ''' is the minimum GetSampleIntervalRange reports.
        ''' </summary>
        Friend Const MAX_BURST_COUNTER As Integer = 3000
        Friend Const MIN_BURST_COUNTER As Integer = 375
        ''' <summary>
        ''' Bounds of the second and third timing stages. At all three maxima the product is 3000 x
        ''' 512 x 40000 = 6.144e10 counts, or 1024 s, which is both the -5 cutoff in the searches
        ''' and the maximum GetSampleIntervalRange reports.
        ''' </summary>
        Friend Const MAX_DEC_VALUE As Integer = 512
        Friend Const MIN_DEC_VALUE As Integer = 1
        Friend Const MAX_DECA_VALUE As Integer = 40000
        Friend Const MIN_DECA_VALUE As Integer = 1
        ''' <summary>
        ''' Samples-per-second ceilings. MaxThroughput reports the lower one whenever the channel at
        ''' index 9, the frequency input, is enabled; SetSampleInterval and the burst-counter test
        ''' in FindClosestInterval use 160000.
        ''' </summary>
        Friend Const MAX_THROUGHPUT As Double = 160000
        Friend Const MAX_THROUGHPUT_WITH_RATE As Double = 40000
        ''' <summary>
        ''' With any frequency channel enabled, FindClosestInterval starts its burst-counter loop
        ''' here instead of at 375, and since this equals MAX_BURST_COUNTER only a burst count of
        ''' exactly 3000 is tried.
        ''' </summary>
        Friend Const MIN_BURST_COUNTER_WITH_RATE As Integer = 3000
        ''' <summary>
        ''' Every device constructor sets this to 375..65535; the BurstRateDivider setter drops
        ''' values outside it without an error.
        ''' </summary>
        Friend _burstRateDividerRange As New Range(Of Integer)
        Private _Description As String
        Private _Running As Boolean
        ''' <summary>
        ''' Upper clamp for the DecimationFactor setter; it has the same value as MAX_DEC_VALUE.
        ''' </summary>
        Friend Const _maxDecimationFactor As Integer = 512

        ''' <summary>
        ''' These are compared with the hardware revision parsed as hexadecimal through Val("&amp;H"
        ''' + ...). 78 is &amp;H4E, and 255 is &amp;HFF, so a two-digit revision must be "FF" to
        ''' pass the standalone and record-on-power-up checks.
        ''' </summary>
        Friend Const HARDWARE_REV_STAND_ALONE_SUPPORTED As Integer = 255
        Friend Const HARDWARE_REV_RECORD_ON_PU_SUPPORTED As Integer = 255
        Friend Const HARDWARE_REV_ETHERNET_SUPPORTED As Integer = 78
        ''' <summary>
        ''' LocaltimeSupported compares the firmware text, converted with CDbl, against this value.
        ''' </summary>
        Friend Const FIRMWARE_REV_UTC_SUPPORTED As Single = 1.39


        ''' <summary>
        ''' Holds either a LibUSBConnection or a UDPConnection. Most query helpers test its runtime
        ''' type to choose a transport, while the USB-only helpers cast it directly.
        ''' </summary>
        Public WithEvents _Connection As Connections.IConnection

        ''' <summary>
        ''' A UdpClient created with each instance; GetHardwareRev2 reads its Available count while
        ''' waiting for a reply.
        ''' </summary>
        Public WithEvents _UDPListener As New System.Net.Sockets.UdpClient

        Friend _commandBuffer() As Byte
        Private _acquiring As Boolean = False
        Private _DataBuffer() As Short

        Private _asciData As String = ""

        ''' <summary>
        ''' Every device constructor stores a new list here, so later edits to the caller's list do
        ''' not reach it; the parameterless constructor leaves it Nothing.
        ''' </summary>
        Friend _serialNumber As List(Of String)
        Private _dllName As String
        ''' <summary>
        ''' GetSerialNumber sets this to 2 when its outer handler catches an exception. The Status
        ''' property reads and writes it directly, and the Ethernet constructor resets it to 0.
        ''' </summary>
        Friend _status As Integer = 0
        Private _ModelNumber As String = ModelName
        ''' <summary>
        ''' Cache behind the Key property. An empty value means nothing has been fetched yet, so a
        ''' failed fetch, which yields an empty string, is retried on the next read.
        ''' </summary>
        Friend _key As String = ""
        ''' <summary>
        ''' Each device constructor replaces these four ranges. The analog range 0..7 drives the
        ''' channel-building loop there; the other three are stored as given.
        ''' </summary>
        Private _analogChannelsRange As New Range(Of Integer)
        Private _digitalChannelsRange As New Range(Of Integer)
        Private _rateChannelsRange As New Range(Of Integer)
        Private _counterChannelsRange As New Range(Of Integer)
        ''' <summary>
        ''' The interval actually reported is _burstrateDivider x _decimationFactor x
        ''' _averagingCounter / BASE_CLOCK_FREQUENCY. With these defaults that is 60000 x 1 x 1 /
        ''' 60000000 = 0.001 s, which matches _sampleInterval's initial value.
        ''' </summary>
        Private _sampleInterval As Double = 0.001
        Private _decimationFactor As Integer = 1
        Private _burstrateDivider As Integer = 60000
        Private _averagingCounter As Integer = 1
        Private _maxAveragingCounter As Integer = 32767
        ''' <summary>
        ''' Cache behind HardwareRev; it stays empty until a query returns nonempty text.
        ''' </summary>
        Private _HardwareRev As String = ""
        Private _StandaloneFlag As Boolean = False
        Private _connectionType As Type
        Private _ethernetSupportedFlag As Boolean = False


        ''' <summary>
        ''' Backing values for the IStorage properties; the setters below store them without any
        ''' checks.
        ''' </summary>
        Private _fileFormat As Storage.FileFormat = Storage.FileFormat.WHC
        Private _fileSize As Long = 0
        Private _recordingLength As Long = 0
        Private _recordingMode As Storage.RecordingMode

        ''' <summary>
        ''' Held as Integer although HeaderSize exposes Long, so the setter narrows the value with
        ''' CInt.
        ''' </summary>
        Private _headerSize As Integer = 1536

        ''' <summary>
        ''' Backing values for the ITrigger properties, stored as given with no range checks. The
        ''' trigger starts software-enabled with a positive slope.
        ''' </summary>
        Private _triggerChannel As Integer = 0
        Private _triggerIndex As Integer = 0
        Private _triggerHysteresis As Double = 0.0
        Private _triggerLevel As Double = 0.0
        Private _postTriggerLength As UInt32 = 0
        Private _preTriggerLength As UInt32 = 0
        Private _triggerReArm As Boolean = False
        Private _TriggerSlope As Integer = Trigger.TriggerSlope.SLOPE_POS
        Private _triggerUnits As String = ""
        Private _triggerEnabled As Integer = Trigger.TriggerEnabled.SW_Trigger
        ''' <summary>
        ''' Filled from HYSTERESIS_VALUES by each device constructor and returned by reference from
        ''' PossibleHysteresisValues.
        ''' </summary>
        Private _possibleHysteresisValues As New List(Of Double)
        Private _remoteStorageEnabled As Integer = 0
        Private _remoteStorageLevel As Integer = 0
        Private _firwareRev As String = ""
        Private _viewerAvailable As Boolean = False

        Private _sampleIntervalMode As Integer = 0
        Private _recordOnPUSupportedFlag As Boolean = False
        Private _syncSupportedFlag As Boolean = True


        ''' <summary>
        ''' Start and end default to construction time, and each device constructor sets them to Now
        ''' again. _UTCSupportFlag is recomputed whenever LocaltimeSupported is read.
        ''' </summary>
        Private _startDateTime As DateTime = Now
        Private _endDateTime As DateTime = Now
        Private _dailyRecordFlag As Boolean = False
        Private _timedStorageFlag As Boolean = False
        Private _UTCSupportFlag As Boolean = False
        Private _UTCFlag As Boolean = True
        Private _recordOnPowerUpFlag As Boolean = False

        ''' <summary>
        ''' Filled in a fixed order by the device constructors: indices 0 to 7 hold analog inputs
        ''' numbered 0 to 7, index 8 the digital input, 9 the frequency input and 10 the counter.
        ''' MaxThroughput relies on index 9 being the frequency input.
        ''' </summary>
        Private _Channels As New List(Of Channels.IChannel)

        ''' <summary>
        ''' Sixteen entries keyed 0 through 15. The constructors copy only the values, widened to
        ''' Double, into the list that PossibleHysteresisValues exposes.
        ''' </summary>
        Private HYSTERESIS_VALUES As New Dictionary(Of Integer, Integer) From {{0, 0}, {1, 16}, {2, 32}, {3, 48}, {4, 64}, _
                                                                                {5, 96}, {6, 144}, {7, 208}, {8, 304}, {9, 448}, _
                                                                                {10, 640}, {11, 928}, {12, 1344}, {13, 1592}, {14, 2816}, _
                                                                                {15, 4080}}


        ''' <summary>
        ''' Leaves _Connection and _serialNumber as Nothing and creates no channels. Members that
        ''' index Channels, such as MaxThroughput, therefore need an instance built by one of the
        ''' other constructors.
        ''' </summary>
        Public Sub New()
            'this contructor will get called from the factory method when we are first enumerating
            'the possible connections.

        End Sub
        ''' <summary>
        ''' Builds a LibUSBConnection from the registry entry and the first serial number, then
        ''' copies every serial number into a private list and builds the standard channel set.
        ''' </summary>
        Public Sub New(ByVal myUSBDevice As UsbRegistry,
                       ByVal serialNumber As List(Of String))
            'this constructor will get called when working with a DI-4785 connected via USB

            MyBase.New()

            ' serialNumber(0) throws ArgumentOutOfRangeException on an empty list, before any
            ' other field is set.
            _Connection = New Connections.LibUSBConnection(myUSBDevice, serialNumber(0))
            _Description = ""
            _Running = False


            _acquiring = False
            _serialNumber = New List(Of String)
            ' Each entry is copied, so later edits to the caller's list do not change this
            ' device's SerialNumber.
            For Each tmpSerialNumber In serialNumber
                _serialNumber.Add(tmpSerialNumber)
            Next

            _ModelNumber = ModelName
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            _digitalChannelsRange = New Range(Of Integer)(0, 6)
            _rateChannelsRange = New Range(Of Integer)(1, 1)
            _counterChannelsRange = New Range(Of Integer)(1, 1)
            _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, UInt16.MaxValue)

            _startDateTime = Now
            _endDateTime = Now
            _dailyRecordFlag = False
            _timedStorageFlag = False

            Dim i As Integer

            ' When this loop ends, i is Maximum + 1, which is 8. The next three channels are
            ' therefore numbered 8, 9 and 10, and those numbers also equal their list indices.
            For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                Dim iChannel As Channels.IChannel
                iChannel = New DI4785AnalogIn(i)
                _Channels.Add(iChannel)
            Next
            Dim iiChannel As Channels.IChannel
            iiChannel = New DI4785DigitalIn(i)
            _Channels.Add(iiChannel)
            i = i + 1
            iiChannel = New DI4785FrequencyIn(i)
            _Channels.Add(iiChannel)
            i = i + 1
            iiChannel = New DI4785CounterIn(i)
            _Channels.Add(iiChannel)

            _possibleHysteresisValues.Clear()
            ' Values are converted from Integer to Double as they are added, and the keys are
            ' dropped.
            For Each pair In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(pair.Value)
            Next

        End Sub
        ''' <summary>
        ''' Same setup as the list overload, but for a single serial number, which becomes the only
        ''' entry of SerialNumber.
        ''' </summary>
        Public Sub New(ByVal myUSBDevice As UsbRegistry,
               ByVal serialNumber As String)
            'this constructor will get called when working with a DI-4785 connected via USB

            MyBase.New()
            _Connection = New Connections.LibUSBConnection(myUSBDevice, serialNumber)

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
            _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, UInt16.MaxValue)

            _startDateTime = Now
            _endDateTime = Now
            _dailyRecordFlag = False
            _timedStorageFlag = False

            Dim i As Integer
            Dim iChannel As Channels.IChannel

            ' Same numbering as the list overload: i leaves the loop at 8, giving digital 8,
            ' frequency 9 and counter 10.
            For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                iChannel = New DI4785AnalogIn(i)
                _Channels.Add(iChannel)
            Next

            iChannel = New DI4785DigitalIn(i)
            _Channels.Add(iChannel)
            i = i + 1
            iChannel = New DI4785FrequencyIn(i)
            _Channels.Add(iChannel)
            i = i + 1
            iChannel = New DI4785CounterIn(i)
            _Channels.Add(iChannel)

            _possibleHysteresisValues.Clear()
            For Each pair In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(pair.Value)
            Next

        End Sub
        ''' <summary>
        ''' Takes an existing UDPConnection as it is and reads the serial number from its
        ''' _SerialNumber field. The model string differs from ModelName, and _sampleInterval starts
        ''' at 0.01.
        ''' </summary>
        Public Sub New(ByVal myConnection As Connections.UDPConnection)
            'this constructor is used when we work with a DI-4785 that is connected via Ethernet
            'We need a connection object. The property of that object will tell us what to do.


            MyBase.New()
            ' Any exception during setup is caught and only its message is kept in a local, so
            ' construction does not fail here. Fields not yet reached keep their declared
            ' defaults.
            Try

                _Connection = myConnection

                _Description = ""
                _Running = False

                _acquiring = False
                _ModelNumber = "DI-4785E"
                _serialNumber = New List(Of String)
                _serialNumber.Add(myConnection._SerialNumber)

                ' SampleInterval does not return this field; its getter recomputes from the three
                ' counters, which still hold their defaults here.
                _sampleInterval = 0.01

                _analogChannelsRange = New Range(Of Integer)(0, 7)
                _digitalChannelsRange = New Range(Of Integer)(0, 6)
                _rateChannelsRange = New Range(Of Integer)(1, 1)
                _counterChannelsRange = New Range(Of Integer)(1, 1)
                _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, UInt16.MaxValue)
                _status = 0


                _startDateTime = Now
                _endDateTime = Now
                _dailyRecordFlag = False
                _timedStorageFlag = False

                Dim i As Integer
                Dim iChannel As Channels.IChannel

                For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                    iChannel = New DI4785AnalogIn(i)
                    _Channels.Add(iChannel)
                Next
                iChannel = New DI4785DigitalIn(i)
                _Channels.Add(iChannel)
                i = i + 1
                iChannel = New DI4785FrequencyIn(i)
                _Channels.Add(iChannel)
                i = i + 1
                iChannel = New DI4785CounterIn(i)
                _Channels.Add(iChannel)

                _possibleHysteresisValues.Clear()
                For Each pair In HYSTERESIS_VALUES
                    _possibleHysteresisValues.Add(pair.Value)
                Next

            Catch ex As Exception
                Dim msg As String = ex.Message
            End Try

        End Sub
        ''' <summary>
        ''' Replacing the connection does not clear the cached _HardwareRev or _key, so both keep
        ''' the values read through the previous connection.
        ''' </summary>
        Public Property Connection As Connections.IConnection Implements IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(value As Connections.IConnection)
                _Connection = value
            End Set
        End Property


        Private ReadOnly Property sampleIntervalMode() As Integer Implements IDevice.sampleIntervalMode
            Get
                Return _sampleIntervalMode
            End Get
        End Property

        ''' <summary>
        ''' Reads are computed by GetSampleInterval from the counters, while writes go to
        ''' _sampleInterval, which that getter does not read. SetSampleInterval is what changes the
        ''' counters.
        ''' </summary>
        Public Property SampleInterval() As Double Implements IDevice.SampleInterval
            Get
                Return GetSampleInterval()
            End Get
            Set(ByVal value As Double)
                _sampleInterval = value
            End Set
        End Property
        Public ReadOnly Property SampleIntervalRange() As Range(Of Double) Implements IDevice.SampleIntervalRange
            Get
                Return GetSampleIntervalRange()
            End Get
        End Property
        ''' <summary>
        ''' Values above 512 become 512, so 600 is stored as 512; values below 1 are stored
        ''' unchanged. SetSampleInterval writes the field directly and does not go through this
        ''' clamp.
        ''' </summary>
        Public Property DecimationFactor() As Integer Implements IDevice.DecimationFactor
            Get
                Return _decimationFactor
            End Get
            Set(ByVal value As Integer)
                If (value > _maxDecimationFactor) Then
                    _decimationFactor = _maxDecimationFactor
                Else
                    _decimationFactor = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Clamped from above at 32767. SetSampleInterval writes the third search stage straight
        ''' into _averagingCounter, and that stage can reach 40000, which is above this clamp.
        ''' </summary>
        Public Property AveragingCounter() As Integer Implements IDevice.AveragingCounter
            Get
                Return _averagingCounter
            End Get
            Set(ByVal value As Integer)
                If value > _maxAveragingCounter Then
                    _averagingCounter = _maxAveragingCounter
                Else
                    _averagingCounter = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Accepts only values inside _burstRateDividerRange and keeps the old value otherwise: 100
        ''' is ignored, 3000 is stored. This property is not part of an interface.
        ''' </summary>
        Public Property BurstRateDivider() As Integer
            Get
                Return _burstrateDivider
            End Get
            Set(ByVal value As Integer)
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
        ''' The first read may query the unit through HardwareRev. An empty revision makes
        ''' Val("&amp;H") return 0, so the answer is False; "FF" parses to 255 and passes.
        ''' </summary>
        Public ReadOnly Property StandaloneSupported() As Boolean Implements IDevice.StandaloneSupported
            Get
                If Val("&H" + HardwareRev) >= HARDWARE_REV_STAND_ALONE_SUPPORTED Then
                    _StandaloneFlag = True
                Else
                    _StandaloneFlag = False
                End If

                Return _StandaloneFlag
            End Get
        End Property
        ''' <summary>
        ''' A revision of at least &amp;H4E (78) is a precondition only. A UDP connection then
        ''' counts as support by itself, while a USB connection is asked with "info E". The USB link
        ''' is opened for that query if needed and closed again only if this property opened it.
        ''' </summary>
        Public ReadOnly Property EthernetSupported() As Boolean Implements IDevice.EthernetSupported
            Get
                'to determine if we support Ethernet we need to check the hardware revision
                Dim wasConnected As Boolean = False

                If Val("&H" + HardwareRev) >= HARDWARE_REV_ETHERNET_SUPPORTED Then
                    'now we need to check if the device is connected, if not connect to it and check its 'info' E response
                    If _Connection.GetType Is GetType(Connections.UDPConnection) Then
                        _ethernetSupportedFlag = True
                    Else
                        If Not CType(_Connection, Connections.LibUSBConnection).IsConnected Then
                            CType(_Connection, Connections.LibUSBConnection).Connect()
                        Else
                            wasConnected = True
                        End If
                        ' Asks for one reply character with a 200 ms timeout. SendCommandWithEcho
                        ' takes its USB path because the connection here is a LibUSBConnection.
                        Dim cmd As String = "info E"
                        Dim response As String
                        response = SendCommandWithEcho(cmd, 1, 200)

                        ' Contains is used rather than equality, so a "1" anywhere in the reply
                        ' counts as supported. An empty reply from a failed query counts as not
                        ' supported.
                        If response.Contains("1") Then
                            _ethernetSupportedFlag = True
                        Else
                            _ethernetSupportedFlag = False
                        End If

                        ' Restores the earlier state, so a link the caller already had open stays
                        ' open.
                        If Not wasConnected Then
                            CType(_Connection, Connections.LibUSBConnection).Disconnect()
                        End If
                    End If
                Else
                    _ethernetSupportedFlag = False
                End If

                Return _ethernetSupportedFlag
            End Get
        End Property
        ''' <summary>
        ''' Not tied to an interface. It starts True, and nothing here derives it from the unit.
        ''' </summary>
        Public Property SyncSupported As Boolean
            Get
                'can sync be supported is different with DaqCard and others

                Return _syncSupportedFlag
            End Get
            Set(value As Boolean)
                _syncSupportedFlag = value
            End Set
        End Property
        ''' <summary>
        ''' Uses the same 255 threshold as StandaloneSupported, so it also needs a revision of "FF"
        ''' or a higher hexadecimal value. It may trigger the first revision query.
        ''' </summary>
        Public ReadOnly Property RecordOnPUSupported() As Boolean Implements IDevice.RecordOnPUSupported
            Get
                If Val("&H" + HardwareRev) >= HARDWARE_REV_RECORD_ON_PU_SUPPORTED Then
                    _recordOnPUSupportedFlag = True
                Else
                    _recordOnPUSupportedFlag = False
                End If
                Return _recordOnPUSupportedFlag
            End Get
        End Property
        ''' <summary>
        ''' Returns the internal list itself, so a caller's edits change this device's serial
        ''' numbers. The setter keeps the caller's list rather than a copy.
        ''' </summary>
        Public Property SerialNumber As List(Of String) Implements Devices.IDevice.SerialNumber
            Get
                Return _serialNumber
            End Get
            Set(value As List(Of String))
                _serialNumber = value
            End Set
        End Property
        Public Property Status() As Integer Implements IDevice.Status
            Get
                Return _status
            End Get
            Set(ByVal value As Integer)
                _status = value
            End Set
        End Property
        ''' <summary>
        ''' GetKey runs on the first read and on every later read while the cached value is still
        ''' empty; that is how a failed fetch gets retried.
        ''' </summary>
        Public ReadOnly Property Key() As String Implements IDevice.Key
            Get
                If _key = "" Then
                    _key = GetKey()
                End If
                Return _key
            End Get
        End Property
        Public ReadOnly Property BaseClockFrequency() As Double Implements Devices.IDevice.BaseClockFrequency
            Get
                Return BASE_CLOCK_FREQUENCY
            End Get
        End Property

        Public ReadOnly Property ModelNumber() As String Implements Devices.IDevice.ModelNumber
            Get
                Return _ModelNumber
            End Get
        End Property

        ''' <summary>
        ''' Stores whatever text it is given. LocaltimeSupported converts that text with CDbl.
        ''' </summary>
        Public Property FirmwareRev() As String Implements IDevice.FirmwareRev
            Get
                Return _firwareRev
            End Get
            Set(ByVal value As String)
                _firwareRev = value
            End Set
        End Property
        ''' <summary>
        ''' Caches the first nonempty answer. With a connection of any other type, or none, no query
        ''' is made and the result stays empty.
        ''' </summary>
        Public ReadOnly Property HardwareRev() As String Implements IDevice.HardwareRev
            Get
                Const HARDWARE_VERSION_SUPPORT As Integer = 3
                Dim returnLength As Integer

                If _HardwareRev = "" Then
                    If TypeOf _Connection Is Connections.LibUSBConnection Then
                        _HardwareRev = GetHardwareRev(CType(_Connection, Connections.LibUSBConnection))
                        ' Turning "timeout" into an empty string keeps it from being cached and
                        ' from reaching Val("&H" + ...) in the capability checks.
                        If _HardwareRev = "timeout" Then
                            _HardwareRev = ""
                        End If
                    ElseIf TypeOf _Connection Is Connections.UDPConnection Then
                        ' On an exception the UDP reader returns an empty string, so the next read
                        ' retries.
                        _HardwareRev = GetHardwareRev(CType(_Connection, Connections.UDPConnection))

                    End If
                End If

                Return _HardwareRev
            End Get
        End Property
        ''' <summary>
        ''' Returns a new list on each read, so adding or removing items does not affect the device.
        ''' The channel objects themselves are shared, so changing their Enabled flag does.
        ''' </summary>
        Public ReadOnly Property Channels() As List(Of Channels.IChannel) Implements Devices.IDevice.Channels
            Get
                Return New List(Of Channels.IChannel)(_Channels)
            End Get
        End Property
        Public Property FileFormat() As Storage.FileFormat Implements Storage.IStorage.FileFormat
            Get
                Return _fileFormat
            End Get
            Set(ByVal value As Storage.FileFormat)
                _fileFormat = value
            End Set
        End Property
        Public Property FileSize() As Long Implements Storage.IStorage.FileSize
            Get
                Return _fileSize
            End Get
            Set(ByVal value As Long)
                _fileSize = value
            End Set
        End Property
        ''' <summary>
        ''' The setter narrows the value with CInt, which throws OverflowException for values
        ''' outside the Integer range.
        ''' </summary>
        Public Property HeaderSize() As Long Implements Storage.IStorage.HeaderSize
            Get
                Return _headerSize
            End Get
            Set(ByVal value As Long)
                _headerSize = CInt(value)
            End Set
        End Property
        Public Property RecordingLength() As Long Implements Storage.IStorage.RecordingLength
            Get
                Return _recordingLength
            End Get
            Set(ByVal value As Long)
                _recordingLength = value
            End Set
        End Property
        Public Property RecordingMode() As Storage.RecordingMode Implements Storage.IStorage.RecordingMode
            Get
                Return _recordingMode
            End Get
            Set(ByVal value As Storage.RecordingMode)
                _recordingMode = value
            End Set
        End Property
        ''' <summary>
        ''' This property and the trigger properties after it store values as given, with no check
        ''' against the channel count, the level range or the hysteresis list.
        ''' </summary>
        Public Property Enabled() As Integer Implements Trigger.ITrigger.Enabled
            Get
                Return _triggerEnabled
            End Get
            Set(ByVal value As Integer)
                _triggerEnabled = value
            End Set
        End Property
        Public Property ChannelNumber() As Integer Implements Trigger.ITrigger.ChannelNumber
            Get
                Return _triggerChannel
            End Get
            Set(ByVal value As Integer)
                _triggerChannel = value
            End Set
        End Property
        Public Property ChannelIndex() As Integer Implements Trigger.ITrigger.ChannelIndex
            Get
                Return _triggerIndex
            End Get
            Set(ByVal value As Integer)
                _triggerIndex = value
            End Set
        End Property
        Public Property HysteresisValue() As Double Implements Trigger.ITrigger.HysteresisValue
            Get
                Return _triggerHysteresis
            End Get
            Set(ByVal value As Double)
                _triggerHysteresis = value
            End Set
        End Property
        Public Property Level() As Double Implements Trigger.ITrigger.Level
            Get
                Return _triggerLevel
            End Get
            Set(ByVal value As Double)
                _triggerLevel = value
            End Set
        End Property
        Public Property PostTriggerLength() As UInt32 Implements Trigger.ITrigger.PostTriggerLength
            Get
                Return _postTriggerLength
            End Get
            Set(ByVal value As UInt32)
                _postTriggerLength = value
            End Set
        End Property
        Public Property PreTriggerLength() As UInt32 Implements Trigger.ITrigger.PreTriggerLength
            Get
                Return _preTriggerLength
            End Get
            Set(ByVal value As UInt32)
                _preTriggerLength = value
            End Set
        End Property
        Public Property ReArm() As Boolean Implements Trigger.ITrigger.ReArm
            Get
                Return _triggerReArm
            End Get
            Set(ByVal value As Boolean)
                _triggerReArm = value
            End Set
        End Property
        Public Property Slope() As Integer Implements Trigger.ITrigger.Slope
            Get
                Return _TriggerSlope
            End Get
            Set(ByVal value As Integer)
                _TriggerSlope = value
            End Set
        End Property
        Public Property Units() As String Implements Trigger.ITrigger.Units
            Get
                Return _triggerUnits
            End Get
            Set(ByVal value As String)
                _triggerUnits = value
            End Set
        End Property
        ''' <summary>
        ''' Returns the internal list, not a copy, so a caller who edits it changes what every later
        ''' caller sees.
        ''' </summary>
        Public ReadOnly Property PossibleHysteresisValues() As List(Of Double) Implements Trigger.ITrigger.PossibleHysteresisValues
            Get
                Return _possibleHysteresisValues
            End Get
        End Property
        Public Property RemoteStorageEnabled() As Integer Implements Storage.IStorage.RemoteStorageEnabled
            Get
                Return _remoteStorageEnabled
            End Get
            Set(ByVal value As Integer)
                _remoteStorageEnabled = value
            End Set
        End Property
        Public Property RemoteStorageLevel() As Integer Implements Storage.IStorage.RemoteStorageLevel
            Get
                Return _remoteStorageLevel
            End Get
            Set(ByVal value As Integer)
                _remoteStorageLevel = value
            End Set
        End Property
        Public Property VeiwerAvailable() As Boolean Implements Storage.IStorage.VeiwerAvailable
            Get
                Return _viewerAvailable
            End Get
            Set(ByVal value As Boolean)
                _viewerAvailable = value
            End Set
        End Property
        ''' <summary>
        ''' Index 9 is the frequency input in the order the constructors build, so enabling it
        ''' lowers the limit from 160000 to 40000. An instance with fewer than ten channels throws
        ''' ArgumentOutOfRangeException here.
        ''' </summary>
        Public ReadOnly Property MaxThroughput() As Double Implements Storage.IStorage.MaxThroughput
            Get
                If Me.Channels(9).Enabled Then
                    Return MAX_THROUGHPUT_WITH_RATE
                Else
                    Return MAX_THROUGHPUT
                End If
            End Get
        End Property
        ''' <summary>
        ''' This and the three properties after it hold timed-recording settings as given, with no
        ''' check that the start time comes before the end time.
        ''' </summary>
        Public Property StartDateTime() As DateTime Implements Storage.ITimedStorage.StartDateTime
            Get
                Return _startDateTime
            End Get
            Set(ByVal value As DateTime)
                _startDateTime = value
            End Set
        End Property
        Public Property endDateTime() As DateTime Implements Storage.ITimedStorage.endDateTime
            Get
                Return _endDateTime
            End Get
            Set(ByVal value As DateTime)
                _endDateTime = value
            End Set
        End Property
        Public Property DailyRecordFlag() As Boolean Implements Storage.ITimedStorage.DailyRecordFlag
            Get
                Return _dailyRecordFlag
            End Get
            Set(ByVal value As Boolean)
                _dailyRecordFlag = value
            End Set
        End Property
        Public Property TimedStorageFlag() As Boolean Implements Storage.ITimedStorage.TimedStorageFlag
            Get
                Return _timedStorageFlag
            End Get
            Set(ByVal value As Boolean)
                _timedStorageFlag = value
            End Set
        End Property
        Public ReadOnly Property UTCSupportFlag() As Boolean Implements Storage.ITimedStorage.UTCSupportFlag
            Get
                Return _UTCSupportFlag
            End Get
        End Property
        Public Property UTCFlag() As Boolean Implements Storage.ITimedStorage.UTCFlag
            Get
                Return _UTCFlag
            End Get
            Set(ByVal value As Boolean)
                _UTCFlag = value
            End Set
        End Property
        Public Property RecordOnPowerUp() As Boolean Implements Storage.IStorage.RecordOnPowerUp
            Get
                Return _recordOnPowerUpFlag
            End Get
            Set(ByVal value As Boolean)
                _recordOnPowerUpFlag = value
            End Set
        End Property
        ''' <summary>
        ''' An empty FirmwareRev, the default, counts as not supported; any other value must be
        ''' numeric, because CDbl throws on other text. The result is also stored in
        ''' _UTCSupportFlag, so UTCSupportFlag reports what the last call here found, and False
        ''' before the first call.
        ''' </summary>
        Public ReadOnly Property LocaltimeSupported() As Boolean Implements Storage.IStorage.LocaltimeSupported
            Get
                If FirmwareRev <> "" AndAlso CDbl(FirmwareRev) >= FIRMWARE_REV_UTC_SUPPORTED Then
                    _UTCSupportFlag = True
                Else
                    _UTCSupportFlag = False
                End If
                Return _UTCSupportFlag
            End Get
        End Property
        ''' <summary>
        ''' Works only over UDP: a USB connection makes the casts throw InvalidCastException, which
        ''' the outer handler turns into _status = 2 and an empty result. Disconnect runs after the
        ''' inner handler, so it also happens when an inner step fails.
        ''' </summary>
        Private Function GetSerialNumber() As String
            Dim response As String = ""
            Dim returnValue As String = ""

            Try
                response = "info 6"
                Dim returnLength As Integer

                Dim myCmd() As Byte = Text.Encoding.ASCII.GetBytes(response)
                Try
                    CType(_Connection, Connections.UDPConnection).Connect()
                    CType(_Connection, Connections.UDPConnection).Write(myCmd, 0, Len(response))
                    Thread.Sleep(1000)
                    CType(_Connection, Connections.UDPConnection).Read(myCmd, 0, 16)
                    If Len(response) >= 12 Then
                        Try
                            Dim index As Integer = response.IndexOf("info 6")
                            response = response.Substring(index + 2, 8)
                        Catch ex As Exception
                            response = ""
                        End Try
                    Else
                        response = ""
                    End If

                    returnValue = response

                Catch ex As Exception
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                CType(_Connection, Connections.UDPConnection).Disconnect()
                Return returnValue
            Catch ex As Exception
                _status = 2
                Return returnValue
            End Try
        End Function
        ''' <summary>
        ''' Chooses the SendCommandEcho overload by the runtime type of _Connection; with no
        ''' connection or another type, the result is empty. Exceptions are logged and also yield an
        ''' empty string, so callers cannot tell a failure from an empty reply.
        ''' </summary>
        Public Function SendCommandWithEcho(command As String, returnLength As Integer, timeout As Integer) As String Implements IDevice.SendCommandWithEcho
            Dim returnValue As String = ""
            Try
                If TypeOf _Connection Is Connections.UDPConnection Then
                    returnValue = SendCommandEcho(CType(_Connection, Connections.UDPConnection), command, returnLength, timeout)
                ElseIf TypeOf _Connection Is Connections.LibUSBConnection Then
                    returnValue = SendCommandEcho(CType(_Connection, Connections.LibUSBConnection), command, returnLength, timeout)
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return returnValue
        End Function

        ''' <summary>
        ''' Uses _Connection and returns an empty string unless that link is already open; it never
        ''' opens or closes the link itself.
        ''' </summary>
        Private Function SendCommandWithEcho1(myConnection As Connections.LibUSBConnection, command As String, returnLength As Integer, timeout As Integer) As String

            Dim returnValue As String = ""
            Dim myBuffer(512) As Byte
            Dim numberBytesRead As Integer
            Dim response As String = ""
            Dim strippedResponse As String
            Dim myCmd As String = command
            ' Number of bytes requested: the echoed command plus the expected reply. For example,
            ' "info 3" with a two-character reply asks for 6 + 2 = 8 bytes.
            Dim nbytes As Integer = command.Length + returnLength
            Dim myCmdbytes As Byte() = Text.Encoding.ASCII.GetBytes(myCmd)

            Try

                If CType(_Connection, Connections.LibUSBConnection).IsConnected Then
                    CType(_Connection, Connections.LibUSBConnection).Write(myCmdbytes, 0, Len(myCmd))
                    numberBytesRead = CType(_Connection, Connections.LibUSBConnection).Read(myBuffer, 0, nbytes)
                    response = Text.Encoding.ASCII.GetString(myBuffer, 0, numberBytesRead)
                    ' A reply shorter than the requested count is treated as a failure and gives
                    ' an empty string. Otherwise the echo is located, and start1 skips past it and
                    ' one separator character.
                    If Len(response) >= nbytes Then
                        'strip off the echoed command
                        Dim start1 As Integer = response.IndexOf(myCmd) + (myCmd.Length + 1)
                        If start1 > 0 Then
                            nbytes = response.Length - start1
                        End If
                        If response.IndexOf(myCmd) >= 0 Then strippedResponse = response.Substring(start1, nbytes) Else strippedResponse = ""
                        returnValue = strippedResponse
                    Else
                        returnValue = ""
                    End If
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim msg As String = ex.Message
            End Try
            Return returnValue

        End Function
        ''' <summary>
        ''' Sends "info 3" through SendCommandWithEcho, asking for two reply characters with a 100
        ''' ms timeout. The reply is trimmed, stripped of null and carriage-return characters, and
        ''' logged. If an exception occurs before the disconnect step, a link opened here stays open
        ''' and the result is empty.
        ''' </summary>
        Private Function GetHardwareRev(ByVal myConnection As Connections.LibUSBConnection) As String

            Dim response As String
            Dim myBuffer(512) As Byte
            Dim actual As Integer
            Dim strippedresponse As String ' response stripped of command, CR and /0
            response = "info 3"
            Dim returnLength As Integer
            Dim myCmdBytes() As Byte = Text.Encoding.ASCII.GetBytes(response)
            Dim previouslyConnectedFlag As Boolean = False

            Try
                ' The link is opened only when closed, and previouslyConnectedFlag records this so
                ' that only a link opened here is closed again.
                If Not CType(_Connection, Connections.LibUSBConnection).IsConnected Then
                    CType(_Connection, Connections.LibUSBConnection).Connect()
                Else
                    previouslyConnectedFlag = True
                End If


                ' Goes through SendCommandWithEcho, whose type test routes the query to the USB
                ' SendCommandEcho overload.
                response = SendCommandWithEcho(response, 2, 100)
                response = response.Trim
                response = response.Replace(vbNullChar, "")
                response = response.Replace(vbCr, "")
                logText = "hardware revision: " + response
                SaveToLogFile(logFileName, logText)

                If Not previouslyConnectedFlag Then
                    CType(_Connection, Connections.LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                response = ""
            End Try


            Return response

        End Function
        ''' <summary>
        ''' Raw form of the USB revision query. It writes "info 3" itself, reads up to 12 bytes, and
        ''' keeps the two characters after the echo and one separator; "info 3 4E", for example,
        ''' gives "4E".
        ''' </summary>
        Private Function GetHardwareRev3(ByVal myConnection As Connections.LibUSBConnection) As String

            Dim response As String
            Dim myBuffer(512) As Byte
            Dim actual As Integer
            Dim strippedresponse As String ' response stripped of command, CR and /0
            response = "info 3"
            Dim returnLength As Integer
            Dim myCmdBytes() As Byte = Text.Encoding.ASCII.GetBytes(response)
            Dim previouslyConnectedFlag As Boolean = False

            Try
                If Not CType(_Connection, Connections.LibUSBConnection).IsConnected Then
                    CType(_Connection, Connections.LibUSBConnection).Connect()
                Else
                    previouslyConnectedFlag = True
                End If


                CType(_Connection, Connections.LibUSBConnection).Write(myCmdBytes, 0, Len(response))
                actual = CType(_Connection, Connections.LibUSBConnection).Read(myBuffer, 0, 12)
                response = Text.Encoding.ASCII.GetString(myBuffer, 0, actual)

                ' Nine characters is the shortest reply that can hold the six-character echo, one
                ' separator and two revision characters; anything shorter yields an empty string.
                If Len(response) >= 9 Then
                    Try
                        Dim index As Integer = response.IndexOf("info 3")
                        response = response.Substring(index + 7, 2)

                    Catch ex As Exception
                        logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        response = ""
                    End Try
                Else
                    response = ""
                End If

                ' Closes the link only if this function opened it, so a caller's open session is
                ' preserved.
                If Not previouslyConnectedFlag Then
                    CType(_Connection, Connections.LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                response = ""
            End Try


            Return response

        End Function
        ''' <summary>
        ''' UDP path. If the connection is closed, it connects to port 51235 and sends the local
        ''' port in a "port" command. It then sends a command and waits, sends "info 3" and waits
        ''' again. The second reply is cut to the two characters that follow the echoed command and
        ''' one separator. A connection opened here is closed again unless a step fails.
        ''' </summary>
        Private Function GetHardwareRev(ByVal myConnection As Connections.UDPConnection) As String
            Dim response As String
            Dim myBuffer(512) As Byte
            Dim actual As Integer
            Dim strippedresponse As String ' response stripped of command, CR and /0
            response = "info 3"
            Dim returnLength As Integer
            Dim myCmdBytes() As Byte = Text.Encoding.ASCII.GetBytes(response)
            Dim previouslyConnectedFlag As Boolean = False
            Dim sourceEndPoint As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)
            Dim dataBuffer(512) As Byte

            Try
                If Not myConnection.IsConnected Then
                    previouslyConnectedFlag = False
                    myConnection.Port = 51235
                    myConnection.Connect()
                    ' The local port is only known once the socket is bound, which is why
                    ' LocalEndPoint is read after Connect.
                    sourceEndPoint = CType(myConnection._UDPSocket.Client.LocalEndPoint, Net.IPEndPoint)

                    response = "port " + sourceEndPoint.Port.ToString
                    myCmdBytes = Text.Encoding.ASCII.GetBytes(response)
                    myConnection.Write(myCmdBytes, 0, Len(response))
                Else
                    previouslyConnectedFlag = True
                End If


                ' Each wait busy-polls Available for up to 200 ms. Once at least nine bytes are
                ' waiting, they are read in one call and timeout is set to 0, which ends the loop.
                Dim timeout As Integer = 200
                Dim sw As Stopwatch = New Stopwatch

                sw.Restart()

                ' Writes myCmdBytes again. It holds the "port" command when the link was opened
                ' above and "info 3" when the link was already open; Len(response) matches
                ' whichever text it holds.
                CType(_Connection, Connections.UDPConnection).Write(myCmdBytes, 0, Len(response))
                Dim nb As Integer

                While (sw.ElapsedMilliseconds < timeout)
                    nb = CType(_Connection, Connections.UDPConnection).Available

                    If (nb < 9) Then
                        Continue While
                    End If

                    actual = CType(_Connection, Connections.UDPConnection).Read(dataBuffer, 0, nb)
                    ' GetString decodes the whole 513-byte buffer, not just the bytes read. After
                    ' any read the text is therefore 513 characters long, positions past the reply
                    ' decode as null characters, and bytes from an earlier, longer reply remain in
                    ' it.
                    response = Text.Encoding.ASCII.GetString(dataBuffer)

                    timeout = 0
                End While

                response = "info 3"

                myCmdBytes = Text.Encoding.ASCII.GetBytes(response)

                myConnection.Write(myCmdBytes, 0, Len(response))

                timeout = 200
                sw.Restart()
                While (sw.ElapsedMilliseconds < timeout)
                    nb = CType(_Connection, Connections.UDPConnection).Available

                    If (nb < 9) Then
                        Continue While
                    End If
                    actual = CType(_Connection, Connections.UDPConnection).Read(dataBuffer, 0, nb)
                    response = Text.Encoding.ASCII.GetString(dataBuffer)

                    timeout = 0
                End While
                ' If no read happened, the text is still the six-character command, fails the
                ' nine-character test and yields an empty string. If the echo is absent, IndexOf
                ' returns -1 and the cut starts at position 6.
                If Len(response) >= 9 Then
                    Try
                        Dim index As Integer = response.IndexOf("info 3")
                        response = response.Substring(index + 7, 2)

                    Catch ex As Exception
                        logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        response = ""
                    End Try
                Else
                    response = ""
                End If
                If Not previouslyConnectedFlag Then myConnection.Disconnect()


            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                ' Like the USB path, this returns an empty string on an exception.
                response = ""
            End Try
            Return response
        End Function
        ''' <summary>
        ''' Alternative UDP revision query with the same port setup and two waits. Its first wait
        ''' polls _UDPListener's Available count. It has no disconnect step, and on an exception it
        ''' returns the exception message instead of an empty string.
        ''' </summary>
        Private Function GetHardwareRev2(ByVal myConnection As Connections.UDPConnection) As String
            Dim response As String
            Dim myBuffer(512) As Byte
            Dim actual As Integer
            Dim strippedresponse As String ' response stripped of command, CR and /0
            response = "info 3"
            Dim returnLength As Integer
            Dim myCmdBytes() As Byte = Text.Encoding.ASCII.GetBytes(response)
            Dim previouslyConnectedFlag As Boolean = False
            Dim sourceEndPoint As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)
            Dim dataBuffer(512) As Byte

            Try
                If Not myConnection.IsConnected Then
                    previouslyConnectedFlag = False
                    myConnection.Port = 51235
                    myConnection.Connect()
                    sourceEndPoint = CType(myConnection._UDPSocket.Client.LocalEndPoint, Net.IPEndPoint)

                    response = "port " + sourceEndPoint.Port.ToString
                    myCmdBytes = Text.Encoding.ASCII.GetBytes(response)
                    myConnection.Write(myCmdBytes, 0, Len(response))
                Else
                    previouslyConnectedFlag = True
                End If

                Dim timeout As Integer = 200
                Dim sw As Stopwatch = New Stopwatch

                sw.Restart()

                CType(_Connection, Connections.UDPConnection).Write(myCmdBytes, 0, Len(response))


                While (sw.ElapsedMilliseconds < timeout)
                    actual = _UDPListener.Available

                    If (actual < 9) Then
                        Continue While
                    End If

                    actual = CType(_Connection, Connections.UDPConnection).Read(dataBuffer, 0, actual)
                    response = Text.Encoding.ASCII.GetString(dataBuffer)

                    timeout = 0
                End While

                response = "info 3"

                myCmdBytes = Text.Encoding.ASCII.GetBytes(response)

                myConnection.Write(myCmdBytes, 0, Len(response))

                sw.Restart()

                While (sw.ElapsedMilliseconds < timeout)
                    actual = CType(_Connection, Connections.UDPConnection).Available

                    If (actual < 9) Then
                        Continue While
                    End If

                    actual = CType(_Connection, Connections.UDPConnection).Read(dataBuffer, 0, actual)
                    response = Text.Encoding.ASCII.GetString(dataBuffer)

                    timeout = 0
                End While

                If Len(response) >= 9 Then
                    Try
                        Dim index As Integer = response.IndexOf("info 3")
                        response = response.Substring(index + 7, 2)

                    Catch ex As Exception
                        logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        response = ""
                    End Try
                Else
                    response = ""
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                response = ex.Message
            End Try
            Return response
        End Function
        ''' <summary>
        ''' Sends "info 4" asking for 16 reply characters with a 200 ms timeout, and returns the
        ''' reply as SendCommandWithEcho gives it, untrimmed. Only a USB link is opened and closed
        ''' here; a UDP connection is used in whatever state it is in.
        ''' </summary>
        Private Function GetKey() As String
            Dim response As String
            Dim myBuffer(512) As Byte
            Dim actual As Integer
            Dim strippedresponse As String ' response stripped of command, CR and /0
            response = "info 4"
            Dim returnLength As Integer
            Dim myCmdBytes() As Byte = Text.Encoding.ASCII.GetBytes(response)
            Dim wasConnected As Boolean = False
            Try
                If TypeOf _Connection Is Connections.LibUSBConnection Then

                    If Not CType(_Connection, Connections.LibUSBConnection).IsConnected Then
                        CType(_Connection, Connections.LibUSBConnection).Connect()
                    Else
                        wasConnected = True
                    End If


                End If
                response = SendCommandWithEcho(response, 16, 200)


                If TypeOf _Connection Is Connections.LibUSBConnection Then
                    ' A link that was already open is left open for the caller.
                    If wasConnected Then

                    Else
                        CType(_Connection, Connections.LibUSBConnection).Disconnect()
                    End If
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                response = ""
            End Try
            Return response
        End Function
        ''' <summary>
        ''' Raw USB form of the key query. It writes "info 4" directly and cuts 16 characters
        ''' starting after the echo and one separator. A cut that runs past the end of the text
        ''' throws, and the inner handler turns that into an empty string.
        ''' </summary>
        Private Function GetKey1() As String
            Dim response As String
            Dim myBuffer(512) As Byte
            Dim actual As Integer
            Dim strippedresponse As String ' response stripped of command, CR and /0
            response = "info 4"
            Dim returnLength As Integer
            Dim myCmdBytes() As Byte = Text.Encoding.ASCII.GetBytes(response)
            Dim previouslyConnectedFlag As Boolean = False
            Try
                If Not CType(_Connection, Connections.LibUSBConnection).IsConnected Then
                    previouslyConnectedFlag = False
                    CType(_Connection, Connections.LibUSBConnection).Connect()
                Else
                    previouslyConnectedFlag = True
                End If


                CType(_Connection, Connections.LibUSBConnection).Write(myCmdBytes, 0, Len(response))
                actual = CType(_Connection, Connections.LibUSBConnection).Read(myBuffer, 0, 5)
                response = Text.Encoding.ASCII.GetString(myBuffer, 0, actual)
                If Len(response) >= 24 Then

                    Try
                        Dim index As Integer = response.IndexOf("info 4")
                        response = response.Substring(index + 7, 16)

                    Catch ex As Exception
                        logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        response = ""
                    End Try
                Else
                    response = ""
                End If

                If Not previouslyConnectedFlag Then
                    CType(_Connection, Connections.LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                response = ""
            End Try
            Return response
        End Function
        ''' <summary>
        ''' Computes in Double from the first step, so the counter product cannot overflow Integer;
        ''' 60000 x 512 x 32767 is far outside the Integer range. Example: 375 x 160 x 1 / 60000000
        ''' = 0.001 s.
        ''' </summary>
        Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval
            'returns actual sample interval given the input parameters
            'that are already in place
            Dim interval As Double = 0.0
            Dim tempInt As Double = 0.0
            Try
                tempInt = _burstrateDivider
                tempInt = tempInt * _decimationFactor
                tempInt = tempInt * _averagingCounter
                tempInt = tempInt / BASE_CLOCK_FREQUENCY
                interval = tempInt

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim msg As String = ex.Message


            End Try
            Return interval
        End Function
        ''' <summary>
        ''' Brute-force search for the triple closest to the request in clock counts: burst counter
        ''' i from 375 to 3000 (only 3000 when a frequency channel is enabled), a third stage decA
        ''' near requested / (512 x i), and decimation j rounded from the remainder. It minimizes |i
        ''' x j x decA - requested|. The best triple goes to the ByRef outputs, and the return value
        ''' is its interval in seconds; -5 means the request exceeds 1024 s and -1 means an
        ''' exception.
        ''' </summary>
        Private Function FindClosestInterval(desiredInterval As Double,
                                            ByRef srCounter As Integer,
                                            ByRef dec As Integer,
                                            ByRef deca As Integer) As Double
            'Attempt to break into three parts
            'returns the value of the closest interval possible, given the user's requested sampling interval.
            'the closest interval possible is made using a combination of the variables, burstratecounter(sr),
            'decimation(dec), decimation2(deca), Averageing counter, and mux counter. After the function has
            'found the closest possible interval it will return the combination of these variables, required to achieve it.
            'level 0 Averaging counter is not supported by any configuration at lower settings, so the default value is always used 
            'level 1 the mux counter is only supported by particular configurations and must be adjusted to value needed. 
            'level 2 this function is for adjusting to the closest value using the remaining variables burstrate, dec and deca.

            'the initial throughput will be 160K so there is a simple initial check that can filter out those numbers that
            '      FCP           160 kHz       1
            ' ----------------- = ------- = -------- * #channels
            'FSR * Dec * Deca    FSR * i *j      STI

            ' many of the DI-4718 applications use the term 'BurstrateCounter' instead of 'Fastclocks per Subscan' (FCP).
            'this is an random factor that gets multiplied by the desired interval and checked with each multiple of the decimation values


            Dim tempInterval As Double = 0.0
            Dim tempi As Long
            Dim tempj As Long
            Dim bestI As Long
            Dim bestJ As Long
            Dim tempInt As Double
            Dim requestedInterval As Double
            Dim tempdecA As Long
            Dim bestDecA As Long
            Dim closestInterval As Double
            Dim bestDistance As Double
            Dim distanceFromSI As Double
            Dim i As Long
            Dim j As Long
            Dim vi As Integer = 0
            Dim newInterval As Double
            Dim FCP As Double
            Dim k As Long
            Dim fcp2 As Long
            Dim distanceFromTC As Double
            Dim bestFCP As Double
            Dim bestK As Long
            Dim nbytes As Integer
            Dim CC As Double
            Dim throughputI As Double
            Dim throughputJ As Double
            Dim Throughput As Double
            Dim constants As New Header.Constants()
            Dim closestDecAvg As Integer
            Dim closestDecMax As Integer
            Dim closestDecMin As Integer
            Dim bestAverage As Integer
            Dim bestMin As Integer
            Dim bestMax As Integer
            Dim distanceFromMax As Double
            Dim closestAvgInterval As Double
            Dim closestMaxInterval As Double
            Dim closestMinInterval As Double
            Dim distanceFromMin As Double
            Dim result As Double
            Dim cutoffFrequency As Double
            Dim analogInputCounter As Integer = 0
            Dim requiredBurstCounter As Integer
            Dim requiredStorageThroughput As Double
            Dim experimentalInterval As Double
            Dim maximumInterval As Double
            Dim frequencyActive As Boolean = False
            Dim initialMinBurstRateCounter As Integer = MIN_BURST_COUNTER
            Dim initialMaxDecA As Integer = 160000
            Dim maxThroughput As Integer = 160000
            Dim numSampledChannels As Double = 0

            Try
                ' Counts the enabled analog channels and all enabled channels. Any enabled
                ' frequency channel narrows the burst counter to 3000 and caps the total samples
                ' per second at MAX_DECA_VALUE, which is 40000.
                For Each iChannel As Channels.IChannel In _Channels
                    If iChannel.Enabled = True Then
                        If TypeOf iChannel Is Channels.IAnalogVoltage Then
                            analogInputCounter += 1
                        End If
                        If TypeOf iChannel Is Channels.IFrequency Then
                            frequencyActive = True
                            initialMinBurstRateCounter = MIN_BURST_COUNTER_WITH_RATE
                            initialMaxDecA = MAX_DECA_VALUE
                        End If
                        numSampledChannels = numSampledChannels + 1

                    End If
                Next

                'Change the sample interval if its length will cause problems
                If myHeader.FileStorageMode = Header.StorageModes.HighThroughput Then
                    If (desiredInterval < 0.001) Then
                        desiredInterval = 0.001
                    End If
                End If
                ' With a frequency channel enabled, the requested rate is capped. For example, 4
                ' channels at 0.00005 s would need 80000 samples per second, above 40000, so the
                ' request becomes 4 / 40000 = 0.0001 s.
                If frequencyActive Then
                    If initialMaxDecA < (1 / desiredInterval * numSampledChannels) Then
                        desiredInterval = numSampledChannels / initialMaxDecA
                    End If
                End If

                ' From here on the work is in clock counts: 0.001 s becomes 60000 counts, and the
                ' counter product must approximate that number.
                requestedInterval = desiredInterval * BASE_CLOCK_FREQUENCY

                ' distanceFromTC first holds the largest reachable product, 3000 x 512 x 40000 =
                ' 6.144e10 counts (1024 s). After the range check it serves as the best distance
                ' found so far.
                distanceFromTC = CDbl(MAX_BURST_COUNTER) * MAX_DEC_VALUE * MAX_DECA_VALUE


                If requestedInterval > distanceFromTC Then
                    Return -5
                End If

                'change i to a low precision integer also rounding values of i, j, k
                For tempi = initialMinBurstRateCounter To MAX_BURST_COUNTER

                    ' closestDecAvg is the smallest third stage that could work with j at its
                    ' maximum of 512; for example, 60000 / (512 x 375) floors to 0 and is raised
                    ' to 1. closestDecMax is the largest useful third stage, reached with j at 1,
                    ' which is 160 in that example.
                    closestDecAvg = Math.Floor(requestedInterval / (MAX_DEC_VALUE * tempi))


                    If closestDecAvg < 1 Then
                        closestDecAvg = 1
                    End If

                    closestDecMax = Math.Ceiling(requestedInterval / (MIN_DEC_VALUE * tempi))

                    'we don't fit into the decimation window
                    If (closestDecAvg > MAX_DECA_VALUE) Then
                        Continue For
                    End If

                    ' Tries eleven consecutive third-stage values starting at the lower bound,
                    ' skipping any above 40000 or above closestDecMax.
                    For tempdecA = closestDecAvg To (closestDecAvg + 10)
                        If (tempdecA > MAX_DECA_VALUE) Or (tempdecA > closestDecMax) Then
                            Continue For
                        End If
                        ' j is rounded rather than floored, so products on both sides of the
                        ' request are tried. For example, i = 375 and decA = 1 give j =
                        ' round(60000 / 375) = 160, an exact product of 60000.
                        tempj = Math.Round(requestedInterval / (tempi * tempdecA))

                        If (tempj > MAX_DEC_VALUE) Then
                            Continue For
                        End If
                        If (tempj < MIN_DEC_VALUE) Then
                            Continue For
                        End If

                        'MTI Calculation
                        cutoffFrequency = BaseClockFrequency / (tempdecA * tempj * tempi) * analogInputCounter

                        'documented throughput calculation
                        experimentalInterval = (tempdecA * tempi * tempj) / BaseClockFrequency

                        ' In high-throughput storage mode, a candidate shorter than 1 ms is
                        ' skipped, so the search never returns an interval under 1 ms in that
                        ' mode.
                        If myHeader.FileStorageMode = Header.StorageModes.HighThroughput Then
                            If (experimentalInterval < 0.001) Then
                                Continue For
                            End If

                        End If

                        ' Throughput is judged from the burst counter alone. At i = 375 with one
                        ' analog channel it is 60000000 / 375 = 160000, exactly the limit, so the
                        ' candidate is kept; two analog channels would need i of at least 750.
                        requiredStorageThroughput = BaseClockFrequency / tempi * analogInputCounter
                        maximumInterval = (tempi * tempdecA * tempj) / BaseClockFrequency

                        If requiredStorageThroughput > maxThroughput Then
                            Continue For
                        End If
                        newInterval = (tempi * tempj * tempdecA)

                        ' maximumInterval is reused here as samples per second across all enabled
                        ' channels; for example, 2 channels at 0.001 s give 2000, which is
                        ' compared with the 40000 cap.
                        If frequencyActive Then
                            'calculate total storage throughput
                            maximumInterval = numSampledChannels * BaseClockFrequency / newInterval

                            If maximumInterval > initialMaxDecA Then
                                Continue For
                            End If
                        End If

                        'How far away is the calculated interval from the desired interval?
                        distanceFromSI = Math.Abs(newInterval - requestedInterval)

                        ' Only a strictly smaller distance replaces the best, so ties keep the
                        ' earliest candidate, the one with the smallest burst counter. Exit For
                        ' leaves only the decA loop; the outer loop keeps running, but nothing can
                        ' beat a distance of 0.
                        If distanceFromSI < distanceFromTC Then
                            bestI = tempi
                            bestJ = tempj
                            distanceFromTC = distanceFromSI
                            closestInterval = newInterval
                            bestDecA = tempdecA
                            If distanceFromSI = 0.0 Then
                                'we are done looking. This is as good as it gets
                                Exit For
                            End If
                        End If
                    Next

                Next
                ' If no candidate passed the filters, the outputs are 0 and the return value is 0,
                ' so SetSampleInterval then sees a zero product.
                srCounter = bestI
                dec = bestJ
                deca = bestDecA
                Return (bestI * bestJ * bestDecA) / BASE_CLOCK_FREQUENCY
            Catch ex As Exception
                Dim msg As String = ex.Message
                Return -1
            End Try

        End Function
        ''' <summary>
        ''' Variant that walks decimation j from 512 down to 1 and derives the other two stages for
        ''' each j, so it tries at most 512 triples. It shares the 1024 s cutoff, the
        ''' high-throughput 1 ms skip and the 160000 burst-counter test with FindClosestInterval,
        ''' but has no frequency-channel rules.
        ''' </summary>
        Private Function FindClosestInterval4(desiredInterval As Double,
                                            ByRef srCounter As Integer,
                                            ByRef dec As Integer,
                                            ByRef deca As Integer) As Double
            'high yield
            Const MIN_BURST_COUNTER_TPUT_CALC As Integer = 3000
            Const MIN_BURST_COUNTER_NO_CTR_CHAN As Integer = 375

            'returns the value of the closest interval possible, given the user's requested sampling interval.
            'the closest interval possible is made using a combination of the variables, burstratecounter(sr),
            'decimation(dec), decimation2(deca), Averageing counter, and mux counter. After the function has
            'found the closest possible interval it will return the combination of these variables, required to achieve it.
            'level 0 Averaging counter is not supported by any configuration at lower settings, so the default value is always used 
            'level 1 the mux counter is only supported by particular configurations and must be adjusted to value needed. 
            'level 2 this function is for adjusting to the closest value using the remaining variables burstrate, dec and deca.

            'the initial throughput will be 160K so there is a simple initial check that can filter out those numbers that
            '      FCP           160 kHz       1
            ' ----------------- = ------- = -------- * #channels
            'FSR * Dec * Deca    FSR * i *j      STI

            ' many of the DI-4718 applications use the term 'BurstrateCounter' instead of 'Fastclocks per Subscan' (FCP).
            'this is an random factor that gets multiplied by the desired interval and checked with each multiple of the decimation values


            Dim tempInterval As Double = 0.0
            Dim tempi As Long
            Dim tempj As Long
            Dim bestI As Long
            Dim bestJ As Long
            Dim tempInt As Double
            Dim requestedInterval As Double
            Dim tempdecA As Long
            Dim bestDecA As Long
            Dim closestInterval As Double
            Dim bestDistance As Double
            Dim distanceFromSI As Double
            Dim i As Long
            Dim j As Long
            Dim vi As Integer = 0
            Dim newInterval As Double
            Dim FCP As Double
            Dim k As Long
            Dim fcp2 As Long
            Dim distanceFromTC As Double
            Dim bestFCP As Double
            Dim bestK As Long
            Dim nbytes As Integer
            Dim CC As Double
            Dim throughputI As Double
            Dim throughputJ As Double
            Dim Throughput As Double
            Dim closestDecAvg As Integer
            Dim closestDecMax As Integer
            Dim closestDecMin As Integer
            Dim bestAverage As Integer
            Dim bestMin As Integer
            Dim bestMax As Integer
            Dim distanceFromMax As Double
            Dim closestAvgInterval As Double
            Dim closestMaxInterval As Double
            Dim closestMinInterval As Double
            Dim distanceFromMin As Double
            Dim result As Double
            Dim cutoffFrequency As Double
            Dim analogInputCounter As Integer = 0
            Dim requiredStorageThroughput As Double
            Dim experimentalInterval As Double
            Dim maximumInterval As Double
            Dim CTR_FREQ_MAX_DEC_A As Integer = 60000000
            Dim CTR_FREQ_MAX_BURST_CTR As Integer = 3000
            Dim CTR_FREQ_MIN_BURST_CTR As Integer = MIN_BURST_COUNTER
            Dim CTR_FREQ_MAX_DEC As Integer = 512
            Dim CTR_FREQ_MAX_DECA As Integer = MAX_DECA_VALUE
            Dim CTR_FREQ_MAX_THROUGHPUT As Double = MAX_THROUGHPUT


            Try
                'Change the sample interval if its length will cause problems
                If myHeader.FileStorageMode = Header.StorageModes.HighThroughput Then
                    If (desiredInterval < 0.001) Then
                        MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
                    End If
                End If

                For Each iChannel As Channels.IChannel In _Channels
                    If iChannel.Enabled = True Then
                        If TypeOf iChannel Is Channels.IAnalogVoltage Then
                            analogInputCounter += 1
                        End If
                    End If
                Next

                'Coerce more precision into the number to be used in the calculations
                requestedInterval = desiredInterval * CTR_FREQ_MAX_DEC_A

                'Can I use the interval?
                distanceFromTC = CDbl(CTR_FREQ_MAX_BURST_CTR) * CTR_FREQ_MAX_DEC * CTR_FREQ_MAX_DECA
                If requestedInterval > distanceFromTC Then
                    Return -5
                End If

                For j = CTR_FREQ_MAX_DEC To 1 Step -1
                    tempj = j
                    ' decA is the smallest third stage that keeps i at or below 3000, because j x
                    ' decA is then at least requested / 3000. For 0.001 s (60000 counts), j = 512
                    ' gives decA = 1 and i = round(117.2) = 117, which is below 375 and skipped.
                    ' Every j down to 161 is skipped the same way, and j = 160 gives i = 375, an
                    ' exact match.
                    tempdecA = Math.Ceiling(requestedInterval / (CTR_FREQ_MAX_BURST_CTR * tempj))
                    tempi = Math.Round(requestedInterval / (tempj * tempdecA))

                    cutoffFrequency = (CTR_FREQ_MAX_DEC_A / (tempdecA * tempj * tempi)) * analogInputCounter
                    experimentalInterval = (tempdecA * tempi * tempj) / CTR_FREQ_MAX_DEC_A

                    If myHeader.FileStorageMode = Header.StorageModes.HighThroughput Then
                        If (experimentalInterval < 0.001) Then
                            Continue For
                        End If
                    End If

                    requiredStorageThroughput = CTR_FREQ_MAX_DEC_A / tempi * analogInputCounter
                    maximumInterval = (tempi * tempj * tempdecA) / CTR_FREQ_MAX_DEC_A

                    If requiredStorageThroughput > MAX_THROUGHPUT Then
                        Continue For
                    End If

                    If tempi > CTR_FREQ_MAX_BURST_CTR Then
                        Exit For
                    End If

                    If tempi < CTR_FREQ_MIN_BURST_CTR Then
                        Continue For
                    End If
                    'How big is the interval now?
                    newInterval = (tempi * tempj * tempdecA)

                    'How far away is the calculated interval from the desired interval?
                    distanceFromSI = Math.Abs(newInterval - requestedInterval)

                    ' Same tie rule as FindClosestInterval: the first exact or nearest triple is
                    ' kept, which here is the one with the largest j.
                    If distanceFromSI < distanceFromTC Then
                        'this is the closest numbers so far
                        bestI = tempi
                        bestJ = tempj
                        distanceFromTC = distanceFromSI
                        closestInterval = newInterval
                        bestDecA = tempdecA
                        If distanceFromSI = 0.0 Then
                            'we are done looking. This is as good as it gets
                            Exit For
                        End If
                    End If
                Next
                srCounter = bestI
                dec = bestJ
                deca = bestDecA
                Return (bestI * bestJ * bestDecA) / CTR_FREQ_MAX_DEC_A
            Catch ex As Exception
                Dim msg As String = ex.Message
                Return -1
            End Try

        End Function
        ''' <summary>
        ''' The same descending-j search as FindClosestInterval4, but without the channel count,
        ''' storage-mode or throughput checks, so its result depends only on the requested interval.
        ''' </summary>
        Private Function FindClosestInterval2(desiredInterval As Double,
                                            ByRef srCounter As Integer,
                                            ByRef dec As Integer,
                                            ByRef deca As Integer) As Double
            'returns the value of the closest interval possible, given the user's requested sampling interval.
            'the closest interval possible is made using a combination of the variables, burstratecounter(sr),
            'decimation(dec), decimation2(deca), Averageing counter, and mux counter. After the function has
            'found the closest possible interval it will return the combination of these variables, required to achieve it.
            'level 0 Averaging counter is not supported by any configuration at lower settings, so the default value is always used 
            'level 1 the mux counter is only supported by particular configurations and must be adjusted to value needed. 
            'level 2 this function is for adjusting to the closest value using the remaining variables burstrate, dec and deca.

            'the initial throughput will be 160K so there is a simple initial check that can filter out those numbers that
            '      FCP           160 kHz       1
            ' ----------------- = ------- = -------- * #channels
            'FSR * Dec * Deca    FSR * i *j      STI

            ' many of the DI-4718 applications use the term 'BurstrateCounter' instead of 'Fastclocks per Subscan' (FCP).
            'this is an random factor that gets multiplied by the desired interval and checked with each multiple of the decimation values


            Dim tempInterval As Double = 0.0
            Dim tempi As Long
            Dim tempj As Long
            Dim bestI As Long
            Dim bestJ As Long
            Dim requestedInterval As Double
            Dim tempdecA As Long
            Dim bestDecA As Long
            Dim closestInterval As Double
            Dim bestDistance As Double
            Dim distanceFromSI As Double
            Dim i As Long
            Dim j As Long
            Dim newInterval As Double
            Dim distanceFromTC As Double
            Dim closestDecAvg As Integer
            Dim closestDecMax As Integer
            Dim closestDecMin As Integer
            Dim bestAverage As Integer
            Dim bestMin As Integer
            Dim bestMax As Integer
            Dim distanceFromMax As Double
            Dim closestAvgInterval As Double
            Dim closestMaxInterval As Double
            Dim closestMinInterval As Double
            Dim distanceFromMin As Double
            Dim analogInputCounter As Integer = 0
            Dim CTR_FREQ_MAX_DEC_A As Integer = 60000000
            Dim CTR_FREQ_MAX_BURST_CTR As Integer = 3000
            Dim CTR_FREQ_MIN_BURST_CTR As Integer = MIN_BURST_COUNTER
            Dim CTR_FREQ_MAX_DEC As Integer = 512
            Dim CTR_FREQ_MAX_DECA As Integer = MAX_DECA_VALUE

            Try
                'Coerce more precision into the number to be used in the calculations
                requestedInterval = desiredInterval * CTR_FREQ_MAX_DEC_A

                'Can I use the specified interval?
                distanceFromTC = CDbl(CTR_FREQ_MAX_BURST_CTR) * CTR_FREQ_MAX_DEC * CTR_FREQ_MAX_DECA

                If requestedInterval > distanceFromTC Then
                    Return -5
                End If

                For j = CTR_FREQ_MAX_DEC To 1 Step -1
                    tempj = j

                    ' For 0.5 s (30000000 counts), j = 512 gives decA = ceiling(30000000 /
                    ' 1536000) = 20 and i = round(30000000 / 10240) = 2930, a product of 30003200,
                    ' which is 3200 counts too long. Descending to j = 500 gives decA = 20 and i =
                    ' 3000, an exact product, which ends the loop.
                    tempdecA = Math.Ceiling(requestedInterval / (CTR_FREQ_MAX_BURST_CTR * tempj))

                    tempi = Math.Round(requestedInterval / (tempj * tempdecA))
                    If tempi > CTR_FREQ_MAX_BURST_CTR Then
                        Exit For
                    End If

                    If tempi < CTR_FREQ_MIN_BURST_CTR Then
                        Continue For
                    End If
                    'How big is the interval now?
                    newInterval = (tempi * tempj * tempdecA)

                    'How far away is the calculated interval from the desired interval?
                    distanceFromSI = Math.Abs(newInterval - requestedInterval)

                    If distanceFromSI < distanceFromTC Then
                        'this is the closest numbers so far
                        bestI = tempi
                        bestJ = tempj
                        distanceFromTC = distanceFromSI
                        closestInterval = newInterval
                        bestDecA = tempdecA
                        If distanceFromSI = 0.0 Then
                            'we are done looking. This is as good as it gets
                            Exit For
                        End If
                    End If
                Next
                srCounter = bestI
                dec = bestJ
                deca = bestDecA
                Return (bestI * bestJ * bestDecA) / CTR_FREQ_MAX_DEC_A
            Catch ex As Exception
                Dim msg As String = ex.Message
                Return -1
            End Try

        End Function
        ''' <summary>
        ''' Two-level variant. It first fixes the third stage as the smallest count that lets 3000 x
        ''' 512 cover the request. Then, for every burst counter k from 375 to 3000, it tries the
        ''' floor of the remaining quotient and the next integer as the decimation, keeping the
        ''' closest product. For 0.001 s the third stage is 1, and k = 375 with decimation 160 gives
        ''' exactly 60000 counts.
        ''' </summary>
        Private Function FindClosestInterval1(desiredInterval As Double,
                                            ByRef srCounter As Integer,
                                            ByRef dec As Integer,
                                            ByRef deca As Integer) As Double
            'returns the value of the closest interval possible, given the user's requested sampling interval.
            'the closest interval possible is made using a combination of the variables, burstratecounter(sr),
            'decimation(dec), decimation2(deca), Averageing counter, and mux counter. After the function has
            'found the closest possible interval it will return the combination of these variables, required to achieve it.
            'level 0 Averaging counter is not supported by any configuration at lower settings, so the default value is always used 
            'level 1 the mux counter is only supported by particular configurations and must be adjusted to value needed. 
            'level 2 this function is for adjusting to the closest value using the remaining variables burstrate, dec and deca.
            'the initial throughput will be 160K so there is a simple initial check that can filter out those numbers that
            '      FCP           160 kHz       1
            ' ----------------- = ------- = -------- * #channels
            'FSR * Dec * Deca    FSR * i *j      STI
            ' many of the DI-4718 applications use the term 'BurstrateCounter' instead of 'Fastclocks per Subscan' (FCP).
            'this is an random factor that gets multiplied by the desired interval and checked with each multiple of the decimation values
            Dim tempInterval As Double = 0.0
            Dim tempi As Long
            Dim tempj As Long
            Dim bestI As Long
            Dim bestJ As Long
            Dim bestK As Long
            Dim requestedInterval As Double
            Dim tempdecA As Long
            Dim bestDecA As Long
            Dim bestDistance As Double
            Dim distanceFromSI As Double
            Dim i As Long
            Dim j As Long
            Dim k As Long
            Dim tempk As Long
            Dim newInterval As Double
            Dim closestInterval As Double
            Dim distanceFromTC As Double
            Dim closestDecAvg As Integer
            Dim closestDecMax As Integer
            Dim closestDecMin As Integer
            Dim bestAverage As Integer
            Dim bestMin As Integer
            Dim bestMax As Integer
            Dim distanceFromMax As Double
            Dim closestAvgInterval As Double
            Dim closestMaxInterval As Double
            Dim closestMinInterval As Double
            Dim distanceFromMin As Double
            Dim analogInputCounter As Integer = 0
            Try
                Dim tempClosestInterval As Double
                Dim idealInterval As Double = desiredInterval * BaseClockFrequency

                ' Integer division followed by a step to the next integer, unless the division was
                ' exact, gives a ceiling: 60000 \ 1536000 = 0, which is not exact, so j becomes 1.
                j = Round(idealInterval) \ ((MAX_BURST_COUNTER * MAX_DEC_VALUE))
                If (j = idealInterval / (((MAX_BURST_COUNTER * MAX_DEC_VALUE)))) Then

                Else
                    j = j + 1
                End If

                If j > MAX_DECA_VALUE Then
                    FindClosestInterval1 = -2
                Else
                    bestDecA = j
                    idealInterval = idealInterval / j

                    Dim boj As Boolean = True


                    For k = MIN_BURST_COUNTER To MAX_BURST_COUNTER

                        ' The floor quotient is tried first and the next integer after it, so the
                        ' pair brackets the remaining interval from below and above.
                        tempk = Round(idealInterval) \ k

                        If tempk > MAX_DEC_VALUE Then

                        Else
                            tempClosestInterval = (k * tempk)
                            distanceFromSI = Abs(tempClosestInterval - idealInterval)
                            ' boj admits the first in-range candidate unconditionally, because
                            ' bestDistance starts at 0 and no distance could be strictly smaller
                            ' than that.
                            If (distanceFromSI < bestDistance) Or boj = True Then
                                bestK = k
                                bestJ = tempk
                                bestDistance = distanceFromSI
                                closestInterval = tempClosestInterval
                                boj = False
                            Else

                            End If

                            tempk = tempk + 1

                            If tempk > MAX_DEC_VALUE Then

                            Else
                                tempClosestInterval = (k * tempk)

                                distanceFromSI = Abs(tempClosestInterval - idealInterval)
                                If distanceFromSI < bestDistance Or distanceFromSI = -1 Then
                                    bestK = k
                                    bestJ = tempk
                                    bestDistance = distanceFromSI
                                    closestInterval = tempClosestInterval
                                Else

                                End If
                            End If

                        End If
                    Next
                End If
                srCounter = bestK
                dec = bestJ
                deca = bestDecA
                Return (bestK * bestJ * bestDecA) / BaseClockFrequency
            Catch ex As Exception
                FindClosestInterval1 = -1
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim msg As String = ex.Message


            End Try

        End Function
        ''' <summary>
        ''' Searches only the burst counter, with both decimation stages fixed at 1, walking k
        ''' upward from 375 while the distance to the request keeps shrinking, and returning at the
        ''' first k that is no closer. For 0.00001 s (600 counts), distances fall to 0 at k = 600,
        ''' and k = 601 is the first that is not closer.
        ''' </summary>
        Private Function FindClosestInterval3(desiredInterval As Double,
                                             srCounter As Integer,
                                             dec As Integer,
                                             deca As Integer) As Double

            Dim tempInterval As Double = 0.0
            Dim tempi As Long
            Dim tempj As Long
            Dim bestI As Long
            Dim bestJ As Long
            Dim bestK As Long
            Dim requestedInterval As Double
            Dim tempdecA As Long
            Dim bestDecA As Long
            Dim bestDistance As Double
            Dim distanceFromSI As Double
            Dim i As Long
            Dim j As Long
            Dim tempy As Double
            Dim tempk As Long
            Dim FSR As Double
            Dim tempFSR As Double
            Dim newInterval As Double
            Dim k As Long
            Dim distanceFromTC As Double
            Dim closestDecAvg As Integer
            Dim closestDecMax As Integer
            Dim closestDecMin As Integer
            Dim bestAverage As Integer
            Dim bestMin As Integer
            Dim bestMax As Integer
            Dim distanceFromMax As Double
            Dim closestAvgInterval As Double
            Dim closestMaxInterval As Double
            Dim closestMinInterval As Double
            Dim distanceFromMin As Double
            Dim analogInputCounter As Integer = 0
            Try
                Dim newK As Long

                Dim tempClosestInterval As Double
                Dim remainder As Double
                Dim boj As Boolean = True
                Dim idealK As Double = 0
                Dim idealJ As Long = 0
                Dim idealDecA As Long = 0
                Dim minimumBurstCounterValue As Long = 0
                Dim startInterval As Double
                Dim idealInterval As Double = desiredInterval * BaseClockFrequency

                idealK = 375
                idealJ = 1
                idealDecA = 1
                newInterval = (idealK * idealJ * idealDecA)
                'What is the minimum burst counter needed to achieve the required scan rate?
                distanceFromMax = Abs(newInterval - idealInterval) + 100
                For k = 375 To MAX_BURST_COUNTER
                    newInterval = (k * idealJ * idealDecA)
                    distanceFromSI = Abs(newInterval - idealInterval)
                    If distanceFromSI < distanceFromMax Then
                        'set the current best value
                        bestK = k
                        bestJ = idealJ
                        bestDecA = idealDecA
                        distanceFromMax = distanceFromSI
                        tempClosestInterval = newInterval
                    Else
                        'use the set
                        srCounter = bestK
                        dec = idealJ
                        deca = idealDecA
                        Return newInterval
                    End If
                Next
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim msg As String = ex.Message
                Return -1

            End Try
        End Function
        ''' <summary>
        ''' Rejects with -1 any request whose total rate across enabled channels exceeds 160000 per
        ''' second; for example, 8 channels at 0.00004 s would need 200000. Otherwise it runs
        ''' FindClosestInterval and recomputes throughput from the chosen triple. On success the
        ''' triple is written straight into the three counter fields and the achieved interval is
        ''' returned; otherwise a message box appears and 0 is returned. Exceptions return -1.
        ''' </summary>
        Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval
            'this is complicated stuff
            'based on what channels are enabled
            'based on what reporting mode and oversampling is active

            'Sets an approximate scan rate. Not totally configured based on enabled channels or current reporting method
            'assumes only one channel was active.

            Dim winOpenSamp As Long
            Dim winDec As Long
            Dim winDeca As Long
            Dim winRate As Double
            Dim tempScanRate As Double = 0.0
            Dim scanRateI As Double = Interval
            Dim storageThroughput As Double = 0
            Dim numEnabledChannels As Integer
            Try

                For Each iChannel As Channels.IChannel In Me.Channels
                    If iChannel.Enabled = True Then
                        numEnabledChannels += 1
                    End If
                Next
                If numEnabledChannels / Interval > 160000 Then
                    Return -1
                End If

                ' A -5 or -1 from the search leaves the outputs at 0, because they are not written
                ' on those paths. The throughput below then becomes infinite and the failure
                ' branch runs.
                winRate = FindClosestInterval(Interval, winOpenSamp, winDec, winDeca)
                If numEnabledChannels > 0 Then
                    ' A Double divided by the Long product 0 gives positive infinity rather than
                    ' throwing, and infinity fails the <= test below.
                    storageThroughput = (BaseClockFrequency * numEnabledChannels) / (winOpenSamp * winDec * winDeca)
                Else
                    ' With no channels enabled, the throughput stays 0, so after this message the
                    ' found settings are still applied.
                    MsgBox("no channels enabled")
                End If

                If storageThroughput <= MAX_THROUGHPUT Then
                    ' The fields are written directly, bypassing the BurstRateDivider,
                    ' DecimationFactor and AveragingCounter setters, so their range checks and
                    ' clamps do not apply. GetSampleInterval then reproduces winRate from these
                    ' three values.
                    _burstrateDivider = winOpenSamp
                    _decimationFactor = winDec
                    _averagingCounter = winDeca
                    SetSampleInterval = winRate
                    _sampleInterval = winRate
                    tempScanRate = _decimationFactor * _averagingCounter
                Else
                    MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Return -1
            End Try

        End Function
        ''' <summary>
        ''' Fixed limits that do not depend on the channel setup. 1024 s is 3000 x 512 x 40000 /
        ''' 60000000, and 6.25 microseconds is 375 / 60000000, the smallest burst counter with both
        ''' decimation stages at 1.
        ''' </summary>
        Private Function GetSampleIntervalRange() As Range(Of Double)
            Dim returnVal As New Range(Of Double)
            Try

                Dim limit As Double
                limit = 1024
                returnVal.Maximum = limit
                limit = 6.25 / 1000000 'microseconds = interval * 10-6 seconds
                returnVal.Minimum = CDbl(limit)
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim msg As String = ex.Message
            End Try

            Return returnVal
        End Function
#Region "channel classes"
        ''' <summary>
        ''' One of the eight analog voltage inputs. The selected range is held as an index into six
        ''' bipolar ranges, from +/-10 V down to +/-0.2 V. InputRange, gGainIndex and Initialize all
        ''' read or set through that index, and the engineering-unit slope and offset are derived
        ''' from the range span.
        ''' </summary>
        Private Class DI4785AnalogIn
            Implements Channels.IChannel
            Implements Channels.IAnalogVoltage
            Implements Channels.IIn
            Implements Channels.ISensor
            Implements IWelrovanChannel

            Private _number As Integer
            ''' <summary>
            ''' Raw sample limits of a signed 16-bit value.
            ''' </summary>
            Private _dataRange As New Range(Of Double)(-32768, 32767)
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
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"},
                                                                                           {0, "Average/CIC"},
                                                                                           {1, "Max"},
                                                                                           {2, "Min"}}
            Private _units As String = "Volts"
            Private _m As Double = 1.0
            Private _b As Double = 0.0
            Private _changedFlag As Boolean = False
            Private _windowSlope As Single = 1
            Private _windowOffset As Single = 0

            ''' <summary>
            ''' This default equals what the constructors compute for the +/-10 range: 20 / 16384 =
            ''' 0.001220703125.
            ''' </summary>
            Private _euSlope As Double = 0.001220703125#
            Private _euOffset As Double = 0.000000000
            Private _engineeringUnits As String = "Volts"
            Private _physicalChannel As Integer = 1
            Private _mvFullScaleIndex As Integer = 1
            Private _gainIndex As Integer = 0
            Private _acquisitionMode As Integer = &H1
            Private _thermocoupleIndex As Integer = 0
            Private _inputRangeIndex As Integer = 0
            ''' <summary>
            ''' Gain codes parallel to _possibleInputRanges, one per range index: index 4 (+/-0.5 V)
            ''' maps to code 10 and index 5 (+/-0.2 V) to code 4. gGainIndex translates between the
            ''' two lists, so their orders must stay aligned.
            ''' </summary>
            Private _possibleGainIndexes As New List(Of Integer)(New Integer() {0, 1, 2, 3, 10, 4})

            ''' <summary>
            ''' The channel number also becomes the physical channel. Ranges are added in the order
            ''' the gain-code list expects, so their positions must keep matching
            ''' _possibleGainIndexes.
            ''' </summary>
            Public Sub New(ByVal number As Integer)
                _number = number

                _possibleInputRanges.Add(New Range(Of Double)(-10, 10))
                _possibleInputRanges.Add(New Range(Of Double)(-5, 5))
                _possibleInputRanges.Add(New Range(Of Double)(-2, 2))
                _possibleInputRanges.Add(New Range(Of Double)(-1, 1))
                _possibleInputRanges.Add(New Range(Of Double)(-0.5, 0.5))
                _possibleInputRanges.Add(New Range(Of Double)(-0.2, 0.2))

                _supportedTypes.Add(GetType(DI4785AnalogIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(-10, 10)

                _windowSlope = 1
                _windowOffset = 0
                ' Slope is the span over 16384, and offset is the sum of the bounds over 32768.
                ' For +/-10 V that gives 20 / 16384 = 0.001220703125 and 0 / 32768 = 0.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (16384)
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (32768)

                _engineeringUnits = "Volts"
                _physicalChannel = number
                _mvFullScaleIndex = 1
                _gainIndex = 0
                _acquisitionMode = 0
                _thermocoupleIndex = 0


            End Sub
            Public Sub New()
                'standard constructor with no parameters
                Const HARDWARE_VERSION_SUPPORT As Integer = 3
                Const FIRMWARE_VERSION_SUPPORT As Double = 1.41

                Dim hardwareVersion As Integer
                Dim firmwareVesion As Double

                ' _number is assigned from its own Number property, which returns _number itself,
                ' so it stays 0 and the physical channel is also 0.
                _number = Number

                _possibleInputRanges.Add(New Range(Of Double)(-10, 10))
                _possibleInputRanges.Add(New Range(Of Double)(-5, 5))
                _possibleInputRanges.Add(New Range(Of Double)(-2, 2))
                _possibleInputRanges.Add(New Range(Of Double)(-1, 1))
                _possibleInputRanges.Add(New Range(Of Double)(-0.5, 0.5))
                _possibleInputRanges.Add(New Range(Of Double)(-0.2, 0.2))

                _supportedTypes.Add(GetType(DI4785AnalogIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(-10, 10)

                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (16384)
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (32768)

                _engineeringUnits = "Volts"
                _physicalChannel = Number
                _mvFullScaleIndex = 1
                _gainIndex = 0
                _acquisitionMode = 0
                _thermocoupleIndex = 0

            End Sub
            ''' <summary>
            ''' Restores the defaults, including range index 0 (+/-10 V), and copies that range into
            ''' both sensor ranges in place, so Range objects handed out earlier by the sensor
            ''' properties see the reset. _inputRange is replaced by a new object, so a reference
            ''' taken earlier from InputRange does not. Returns 0, or -1 after logging an exception.
            ''' </summary>
            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize
                'override these values
                'and anyother settings that are common to all channels but differ from what is set in the 
                'default constructor

                Dim returnValue As Integer = 0
                Try

                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRangeIndex = 0
                    _inputRange = New Range(Of Double)(-10, 10)

                    _windowSlope = 1
                    _windowOffset = 0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (16384)
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (32768)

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
                    returnValue = -1
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try

                Return returnValue
            End Function
            Public ReadOnly Property DataRange() As Range(Of Double) Implements Channels.IChannel.DataRange
                Get
                    Return _dataRange
                End Get
            End Property
            ''' <summary>
            ''' FindClosestInterval and SetSampleInterval count channels by this flag, so enabling
            ''' an input changes the search limits and the throughput check.
            ''' </summary>
            Public Property Enabled() As Boolean Implements Channels.IChannel.Enabled
                Get
                    Return _enabled
                End Get
                Set(ByVal value As Boolean)
                    _enabled = value
                End Set
            End Property
            Public ReadOnly Property Number() As Integer Implements Channels.IChannel.Number
                Get
                    Return _number
                End Get
            End Property
            Public Property OversamplingFactor() As Double Implements Channels.IChannel.OversamplingFactor
                Get
                    Return _oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    _oversamplingFactor = value
                End Set
            End Property
            Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements Channels.IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = value
                End Set
            End Property
            Public Property Annotation() As String Implements Channels.IChannel.Annotation
                Get
                    Return _annotation
                End Get
                Set(ByVal value As String)
                    _annotation = value
                End Set
            End Property


            Public Property Units() As String Implements Channels.IChannel.Units
                Get
                    Return _units
                End Get
                Set(ByVal value As String)
                    ' Text longer than five characters is cut to its first five, so "Millivolts"
                    ' becomes "Milli". Shorter text is kept without padding, unlike
                    ' engineeringUnits.
                    If value.Count > 5 Then
                        Dim tempUnits As String
                        tempUnits = value.Substring(0, 5)
                        _units = tempUnits
                    Else
                        _units = value
                    End If
                End Set
            End Property
            Public ReadOnly Property SupportedTypes() As List(Of Type) Implements Channels.IChannel.SupportedTypes
                Get

                    Dim returnval As New List(Of Type)(_supportedTypes)

                    Return returnval
                End Get
            End Property
            ''' <summary>
            ''' Converts the Boolean field to Integer, so True is reported as -1 under VB conversion
            ''' rules.
            ''' </summary>
            Public ReadOnly Property Available() As Integer Implements Channels.IIn.Available
                Get
                    Return _available
                End Get
            End Property
            Public Property InputRangeIndex() As Integer Implements Channels.IIn.InputRangeIndex
                Get
                    Return _inputRangeIndex
                End Get
                Set(ByVal Val As Integer)
                    ' Indexes outside 0..5 are ignored, and the previous index is kept.
                    If (Val >= 0 And Val < PossibleInputRanges.Count) Then
                        _inputRangeIndex = Val
                    End If
                End Set
            End Property
            ''' <summary>
            ''' The getter refreshes the held Range from the selected index on every read and
            ''' returns that same object, so earlier references stay current until Initialize
            ''' replaces it. The setter discards its value, so ranges are chosen through
            ''' InputRangeIndex or gGainIndex.
            ''' </summary>
            Public Property InputRange() As Range(Of Double) Implements Channels.IIn.InputRange
                Get
                    _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
                    _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))

                End Set
            End Property
            Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements Channels.IIn.PossibleInputRanges
                Get
                    Return _possibleInputRanges
                End Get
            End Property
            Public ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String) Implements Channels.IIn.PossibleReportingMethods
                Get
                    Return _possibleOversamplingModes
                End Get
            End Property
            Public Property SensorInputRange() As Range(Of Double) Implements Channels.ISensor.SensorInputRange
                Get
                    Return _sensorInputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    ' Copies the bounds into the held object instead of keeping the caller's
                    ' Range, so Initialize can later reset them in place.
                    _sensorInputRange.Maximum = value.Maximum
                    _sensorInputRange.Minimum = value.Minimum
                End Set
            End Property
            Public Property SensorOutputRange() As Range(Of Double) Implements Channels.ISensor.SensorOutputRange
                Get
                    Return _sensorOutputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _sensorOutputRange.Maximum = value.Maximum
                    _sensorOutputRange.Minimum = value.Minimum
                End Set
            End Property

            Public Property SensorOutputUnits() As String Implements Channels.ISensor.SensorOutputUnits
                Get
                    Return _sensorOutputUnits
                End Get
                Set(ByVal value As String)
                    _sensorOutputUnits = value
                End Set
            End Property

            Public Property SensorUnits() As String Implements Channels.ISensor.SensorUnits
                Get
                    Return _sensorInputUnits
                End Get
                Set(ByVal value As String)
                    _sensorInputUnits = value
                End Set
            End Property


            Public Property m As Double Implements Channels.ISensor.m
                Get
                    Return _m
                End Get
                Set(ByVal value As Double)
                    _m = value
                End Set
            End Property
            Public Property b As Double Implements Channels.ISensor.b
                Get
                    Return _b
                End Get
                Set(ByVal value As Double)
                    _b = value
                End Set
            End Property
            ''' <summary>
            ''' this flags indicates when a gain/aquisition mode for a given channel has changed.
            ''' this will be user to determine which of the commands will be sent
            ''' to the hardware during the first packet send
            ''' </summary>
            ''' <value>Boolean</value>
            ''' <returns>Boolean</returns>
            ''' <remarks>used to determine which commands to send during initial packet send</remarks>
            Public Property changedFlag() As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return _changedFlag
                End Get
                Set(ByVal value As Boolean)
                    _changedFlag = value
                End Set
            End Property
            Public Property acquisitionMode() As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return _acquisitionMode
                End Get
                Set(ByVal MODE As Byte)
                    ' Masking a Byte with &HFF changes nothing, so the value is stored as given.
                    _acquisitionMode = MODE And &HFF
                End Set
            End Property
            ''' <summary>
            ''' The getter maps the range index to its gain code; index 4, for example, gives 10.
            ''' The setter searches the code list and, on a match, moves the range index there and
            ''' refreshes _inputRange, so a code of 10 selects +/-0.5 V.
            ''' </summary>
            Public Property gGainIndex() As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    Return _possibleGainIndexes(_inputRangeIndex)
                End Get
                Set(ByVal gain As Byte)
                    Dim i As Integer = 0
                    _gainIndex = gain And &HFFFF
                    ' The gain should be one of the listed codes. If none matches, i ends at 6 and
                    ' the range index is left as it was.
                    For i = 0 To _possibleGainIndexes.Count - 1
                        If _gainIndex = _possibleGainIndexes(i) Then
                            Exit For
                        End If
                    Next
                    If i < _possibleGainIndexes.Count Then
                        _inputRangeIndex = i
                    End If
                    _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                    _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
                End Set
            End Property
            Public Property engineeringUnits() As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(ByVal units As String)
                    ' Always stored as exactly five characters: longer text is cut, shorter text
                    ' is padded with spaces. "V" becomes "V" plus four spaces, an empty string
                    ' becomes five spaces, and Nothing throws NullReferenceException at Length.
                    If (units.Length > 5) Then
                        _engineeringUnits = units.Substring(0, 5)
                    ElseIf (units.Length < 1) Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = units & Space(5 - units.Length)
                    End If
                End Set
            End Property
            Public Property euOffset() As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(ByVal eu As Double)
                    _euOffset = eu
                End Set
            End Property
            Public Property euSlope() As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(ByVal slope As Double)
                    _euSlope = slope
                End Set
            End Property
            Public Property mvFullScale() As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal scale As Byte)
                    ' The mask keeps the low byte; on a Byte argument it leaves the value
                    ' unchanged.
                    _mvFullScaleIndex = scale And &HFF
                End Set
            End Property
            Public Property physicalChannel() As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal myPhysicalChannel As Byte)
                    _physicalChannel = myPhysicalChannel And &HFF
                End Set
            End Property
            Public Property thermocoupleType() As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal type As Byte)
                    _thermocoupleIndex = type And &HFF
                End Set
            End Property
            Public Property windowOFfset() As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(ByVal Offset As Single)
                    _windowOffset = Offset
                End Set
            End Property
            Public Property windowSlope() As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return _windowSlope
                End Get
                Set(ByVal slope As Single)
                    _windowSlope = slope
                End Set
            End Property
            ''' <summary>
            ''' Fixed at False for analog inputs, and writes are ignored; the counter and frequency
            ''' classes return True instead.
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
                    Return False 'the encodeHeader subroutine should be using the gGainIndex code for this class
                End Get
                Set(value As Boolean)

                End Set

            End Property
            ''' <summary>
            ''' Analog inputs always report bipolar operation, and writes are ignored.
            ''' </summary>
            Public Property unipolarFlag As Boolean Implements Channels.IAnalogVoltage.unipolarFlag
                Get
                    Return False
                End Get
                Set(value As Boolean)

                End Set
            End Property

        End Class
        ''' <summary>
        ''' The single digital input, created with number 8. It has one fixed range of -128..128.
        ''' Its Units, acquisitionMode and InputRangeIndex setters ignore their values, so those
        ''' settings are fixed by the constructors and Initialize.
        ''' </summary>
        Private Class DI4785DigitalIn
            Implements Channels.IChannel
            Implements Channels.IDigital
            Implements Channels.IIn
            Implements IWelrovanChannel


            Private _number As Integer
            Private _priberoRange As New Range(Of Double)(-32768, 32767)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0.0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            Private _inputRange As New Range(Of Double)(-128, 128)
            Private _possibleInputRanges As New List(Of Range(Of Double))
            Private _iODirection As Integer = 0
            Private _annotation As String = " "
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"},
                                                                                           {0, "Average/CIC"},
                                                                                           {1, "Max"},
                                                                                           {2, "Min"}}
            Private _units As String = "LSB  "
            Private _ports As New Range(Of Integer)(0, 6)
            Private _changedFlag As Boolean = False
            Private _windowSlope As Single = 1
            Private _windowOffset As Single = 0

            Private _euSlope As Double = 0.001220703125#
            Private _euOffset As Double = 0.000000000
            Private _engineeringUnits As String = "LSB  "
            ''' <summary>
            ''' The constructor overwrites this default with the channel number, so the device's
            ''' digital input ends up with physical channel 8.
            ''' </summary>
            Private _physicalChannel As Integer = 9
            Private _mvFullScaleIndex As Integer = 0
            Private _gainIndex As Integer = 0
            Private _acquisitionMode As Integer = &H28
            Private _thermocoupleIndex As Integer = 0

            Public Sub New(ByVal number As Integer)
                _number = number

                _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
                _supportedTypes.Add(GetType(DI4785DigitalIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum


                _windowSlope = 1
                _windowOffset = 0
                ' From the -128..128 range: slope 256 / 16384 = 0.015625 and offset 0 / 32768 = 0.
                ' The acquisition mode 40 written below is the field default &H28 in decimal.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (16384)
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (32768)

                _engineeringUnits = "LSB  "
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = 40
                _thermocoupleIndex = 0


            End Sub
            ''' <summary>
            ''' standard sub constructor
            ''' </summary>
            Public Sub New()
                'standard constructor

                _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
                _supportedTypes.Add(GetType(DI4785DigitalIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum


                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (16384)
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (32768)

                _engineeringUnits = "LSB  "
                ' _number is never set in this constructor, so Number and the physical channel are
                ' both 0.
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = 40
                _thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' Resets the constructor defaults. _inputRange is updated in place here, so references
            ''' taken earlier from InputRange stay valid, unlike in the analog class.
            ''' </summary>
            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize
                'override these values
                'and anyother settings that are common to all channels but differ from what is set in the 
                'default constructor


                Dim returnValue As Integer = 0
                Try

                    _iODirection = 0
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRange.Maximum = _possibleInputRanges(0).Maximum
                    _inputRange.Minimum = _possibleInputRanges(0).Minimum
                    _windowSlope = 1
                    _windowOffset = 0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (16384)
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (32768)
                    _engineeringUnits = "LSB  "
                    _physicalChannel = Number
                    _mvFullScaleIndex = 0
                    _gainIndex = 0
                    _acquisitionMode = 40
                    _thermocoupleIndex = 0


                Catch ex As Exception
                    returnValue = -1
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try

                Return returnValue
            End Function
            Public ReadOnly Property DataRange() As Range(Of Double) Implements Channels.IChannel.DataRange
                Get
                    Return _priberoRange
                End Get
            End Property
            Public Property Enabled() As Boolean Implements Channels.IChannel.Enabled
                Get
                    Return _enabled
                End Get
                Set(ByVal value As Boolean)
                    _enabled = value
                End Set
            End Property
            Public ReadOnly Property Number() As Integer Implements Channels.IChannel.Number
                Get
                    Return _number
                End Get
            End Property
            Public Property OversamplingFactor() As Double Implements Channels.IChannel.OversamplingFactor
                Get
                    Return _oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    _oversamplingFactor = value
                End Set
            End Property
            Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements Channels.IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = value
                End Set
            End Property
            Public Property Annotation() As String Implements Channels.IChannel.Annotation
                Get
                    Return _annotation
                End Get
                Set(ByVal value As String)
                    _annotation = value
                End Set
            End Property

            ''' <summary>
            ''' Fixed at "LSB" plus two spaces; assignments are ignored.
            ''' </summary>
            Public Property Units() As String Implements Channels.IChannel.Units
                Get
                    Return _units
                End Get
                Set(ByVal value As String)

                End Set
            End Property
            Public ReadOnly Property SupportedTypes() As List(Of Type) Implements Channels.IChannel.SupportedTypes
                Get
                    Dim returnVal As New List(Of Type)(_supportedTypes)
                    Return returnVal


                End Get
            End Property

            Public Property Direction() As Integer Implements Channels.IDigital.Direction
                Get
                    Return _iODirection
                End Get
                Set(ByVal dir As Integer)
                    _iODirection = dir
                End Set
            End Property
            Public ReadOnly Property Available() As Integer Implements Channels.IIn.Available
                Get
                    Return _available
                End Get
            End Property
            ''' <summary>
            ''' The setter copies the bounds into the held object, so the caller's Range is not kept
            ''' and any bounds are accepted.
            ''' </summary>
            Public Property InputRange() As Range(Of Double) Implements Channels.IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _inputRange.Maximum = value.Maximum
                    _inputRange.Minimum = value.Minimum
                End Set
            End Property
            Public Property Ports() As Range(Of Integer) Implements Channels.IDigital.Ports
                Get
                    Return _ports
                End Get
                Set(ByVal value As Range(Of Integer))
                    _ports = value
                End Set
            End Property
            Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements Channels.IIn.PossibleInputRanges
                Get
                    Return _possibleInputRanges
                End Get
            End Property
            Public ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String) Implements Channels.IIn.PossibleReportingMethods
                Get
                    Return _possibleOversamplingModes
                End Get
            End Property
            ''' <summary>
            ''' this flags indicates when a gain/aquisition mode for a given channel has changed.
            ''' this will be user to determine which of the commands will be sent
            ''' to the hardware during the first packet send
            ''' </summary>
            ''' <value>Boolean</value>
            ''' <returns>Boolean</returns>
            ''' <remarks>used to determine which commands to send during initial packet send</remarks>
            Public Property changedFlag() As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return _changedFlag
                End Get
                Set(ByVal value As Boolean)
                    _changedFlag = value
                End Set
            End Property
            Public Property acquisitionMode() As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return _acquisitionMode
                End Get
                Set(ByVal MODE As Byte)

                End Set
            End Property
            ''' <summary>
            ''' Stores the code without mapping it to a range, unlike the analog class;
            ''' InputRangeIndex always reports 0.
            ''' </summary>
            Public Property gGainIndex() As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    Return _gainIndex
                End Get
                Set(ByVal gain As Byte)
                    _gainIndex = gain And &HFFFF
                End Set
            End Property
            Public Property InputRangeIndex() As Integer Implements Channels.IIn.InputRangeIndex
                Get

                    Return 0

                End Get
                Set(ByVal value As Integer)

                End Set
            End Property
            Public Property engineeringUnits() As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(ByVal units As String)
                    If (units.Length > 5) Then
                        _engineeringUnits = units.Substring(0, 5)
                    ElseIf (units.Length < 1) Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = units & Space(5 - units.Length)
                    End If
                End Set
            End Property
            Public Property euOffset() As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(ByVal eu As Double)
                    _euOffset = eu
                End Set
            End Property
            Public Property euSlope() As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(ByVal slope As Double)
                    _euSlope = slope
                End Set
            End Property
            Public Property mvFullScale() As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal scale As Byte)
                    _mvFullScaleIndex = scale And &HFF
                End Set
            End Property
            Public Property physicalChannel() As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal myPhysicalChannel As Byte)
                    _physicalChannel = myPhysicalChannel And &HFF

                End Set
            End Property
            Public Property thermocoupleType() As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal type As Byte)
                    _thermocoupleIndex = type And &HFF
                End Set
            End Property
            Public Property windowOFfset() As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(ByVal Offset As Single)
                    _windowOffset = Offset
                End Set
            End Property
            Public Property windowSlope() As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return _windowSlope
                End Get
                Set(ByVal slope As Single)
                    _windowSlope = slope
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
                    Return False 'the encodeHeader subroutine should be using the gGainIndex code for this class
                End Get
                Set(value As Boolean)

                End Set

            End Property


        End Class
        ''' <summary>
        ''' The single counter input, created with number 10, with a fixed 0..65536 range reported
        ''' in counts. Its Units, Direction, InputRange, acquisitionMode, gGainIndex and
        ''' InputRangeIndex setters ignore their values, so those stay as the constructors and
        ''' Initialize set them.
        ''' </summary>
        Private Class DI4785CounterIn
            Implements Channels.IChannel
            Implements Channels.IDigital
            Implements Channels.IIn
            Implements Channels.ICounter
            Implements IWelrovanChannel


            Private _number As Integer
            Private _dataRange As New Range(Of Double)(-32768, 32767)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0.0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            Private _inputRange As New Range(Of Double)(0, 65536)
            Private _possibleInputRanges As New List(Of Range(Of Double))
            Private _iODirection As Integer
            Private _annotation As String = "Cnts"
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"},
                                                                                           {0, "Average/CIC"},
                                                                                           {1, "Max"},
                                                                                           {2, "Min"}}
            Private _units As String = ""
            Private _ports As New Range(Of Integer)(3, 3)
            Private _changedFlag As Boolean = False
            Private _windowSlope As Single = 1
            Private _windowOffset As Single = 0

            Private _euSlope As Double = 0.001220703125#
            Private _euOffset As Double = 0.000000000
            Private _engineeringUnits As String = "Cnts"
            Private _physicalChannel As Integer = 1
            Private _mvFullScaleIndex As Integer = 0
            ''' <summary>
            ''' &amp;H10 is 16 and &amp;H66 is 102; the constructors write the same values in
            ''' decimal.
            ''' </summary>
            Private _gainIndex As Integer = &H10
            Private _acquisitionMode As Integer = &H66
            Private _thermocoupleIndex As Integer = 0

            Public Sub New(ByVal number As Integer)
                _number = number
                _possibleInputRanges.Add(New Range(Of Double)(0, 65536))
                _supportedTypes.Add(GetType(DI4785CounterIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _iODirection = 0
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1
                _windowOffset = 0
                ' From the 0..65536 range: slope 65536 / 16384 = 4 and offset 65536 / 32768 = 2.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (16384)
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (32768)
                _engineeringUnits = "Cnts"
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = &H10
                _acquisitionMode = 102
                _thermocoupleIndex = 0


            End Sub
            Public Sub New()
                'standard constructor
                Const HARDWARE_VERSION_SUPPORT As Integer = 3
                Const FIRMWARE_VERSION_SUPPORT As Double = 1.41

                Dim hardwareVersion As Integer
                Dim firmwareVesion As Double

                _possibleInputRanges.Add(New Range(Of Double)(0, 65536))
                _supportedTypes.Add(GetType(DI4785CounterIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (16384)
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (32768)
                _engineeringUnits = "Cnts"
                ' _number is never set in this constructor, so Number and the physical channel are
                ' both 0.
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = &H10
                _acquisitionMode = 102
                _thermocoupleIndex = 0


            End Sub
            ''' <summary>
            ''' Restores the constructor defaults; _inputRange is updated in place from the single
            ''' possible range, so earlier references stay valid.
            ''' </summary>
            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize
                'override these values
                'and anyother settings that are common to all channels but differ from what is set in the 
                'default constructor

                Dim returnValue As Integer = 0
                Try

                    _iODirection = 0
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRange.Maximum = _possibleInputRanges(0).Maximum
                    _inputRange.Minimum = _possibleInputRanges(0).Minimum
                    _windowSlope = 1
                    _windowOffset = 0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (16384)
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (32768)
                    _engineeringUnits = "Cnts"
                    _physicalChannel = Number
                    _mvFullScaleIndex = 0
                    _gainIndex = &H10
                    _acquisitionMode = 102
                    _thermocoupleIndex = 0


                Catch ex As Exception
                    returnValue = -1
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try

                Return returnValue
            End Function
            Public ReadOnly Property DataRange() As Range(Of Double) Implements Channels.IChannel.DataRange
                Get
                    Return _dataRange
                End Get
            End Property
            Public Property Enabled() As Boolean Implements Channels.IChannel.Enabled
                Get
                    Return _enabled
                End Get
                Set(ByVal value As Boolean)
                    _enabled = value
                End Set
            End Property
            Public ReadOnly Property Number() As Integer Implements Channels.IChannel.Number
                Get
                    Return _number
                End Get
            End Property
            Public Property OversamplingFactor() As Double Implements Channels.IChannel.OversamplingFactor
                Get
                    Return _oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    _oversamplingFactor = value
                End Set
            End Property
            Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements Channels.IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = value
                End Set
            End Property
            Public Property Annotation() As String Implements Channels.IChannel.Annotation
                Get
                    Return _annotation
                End Get
                Set(ByVal value As String)
                    _annotation = value
                End Set
            End Property

            Public Property Units() As String Implements Channels.IChannel.Units
                Get
                    Return _units
                End Get
                Set(ByVal value As String)

                End Set
            End Property
            Public ReadOnly Property SupportedTypes() As List(Of Type) Implements Channels.IChannel.SupportedTypes
                Get
                    Dim returnVal As New List(Of Type)(_supportedTypes)
                    Return returnVal


                End Get
            End Property

            Public Property Direction() As Integer Implements Channels.IDigital.Direction
                Get
                    Return _iODirection
                End Get
                Set(ByVal dir As Integer)

                End Set
            End Property
            Public ReadOnly Property Available() As Integer Implements Channels.IIn.Available
                Get
                    Return _available
                End Get
            End Property
            Public Property InputRange() As Range(Of Double) Implements Channels.IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))

                End Set
            End Property
            Public Property Ports() As Range(Of Integer) Implements Channels.IDigital.Ports
                Get
                    Return _ports
                End Get
                Set(ByVal value As Range(Of Integer))
                    _ports = value
                End Set
            End Property
            Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements Channels.IIn.PossibleInputRanges
                Get
                    Return _possibleInputRanges
                End Get
            End Property
            Public ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String) Implements Channels.IIn.PossibleReportingMethods
                Get
                    Return _possibleOversamplingModes
                End Get
            End Property
            Public Sub Reset() Implements Channels.ICounter.Reset

            End Sub
            ''' <summary>
            ''' this flags indicates when a gain/aquisition mode for a given channel has changed.
            ''' this will be user to determine which of the commands will be sent
            ''' to the hardware during the first packet send
            ''' </summary>
            ''' <value>Boolean</value>
            ''' <returns>Boolean</returns>
            ''' <remarks>used to determine which commands to send during initial packet send</remarks>
            Public Property changedFlag() As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return _changedFlag
                End Get
                Set(ByVal value As Boolean)
                    _changedFlag = value
                End Set
            End Property
            Public Property acquisitionMode() As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return _acquisitionMode
                End Get
                Set(ByVal MODE As Byte)

                End Set
            End Property
            Public Property gGainIndex() As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    Return _gainIndex
                End Get
                Set(ByVal gain As Byte)

                End Set
            End Property
            Public Property InputRangeIndex() As Integer Implements Channels.IIn.InputRangeIndex
                Get
                    Return 0
                End Get
                Set(ByVal value As Integer)

                End Set
            End Property
            Public Property engineeringUnits() As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(ByVal units As String)
                    If (units.Length > 5) Then
                        _engineeringUnits = units.Substring(0, 5)
                    ElseIf (units.Length < 1) Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = units & Space(5 - units.Length)
                    End If
                End Set
            End Property
            Public Property euOffset() As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(ByVal eu As Double)
                    _euOffset = eu
                End Set
            End Property
            Public Property euSlope() As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(ByVal slope As Double)
                    _euSlope = slope
                End Set
            End Property
            Public Property mvFullScale() As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal scale As Byte)
                    _mvFullScaleIndex = scale And &HFF
                End Set
            End Property
            Public Property physicalChannel() As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal myPhysicalChannel As Byte)
                    _physicalChannel = myPhysicalChannel And &HFF

                End Set
            End Property
            Public Property thermocoupleType() As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal type As Byte)
                    _thermocoupleIndex = type And &HFF
                End Set
            End Property
            Public Property windowOFfset() As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(ByVal Offset As Single)
                    _windowOffset = Offset
                End Set
            End Property
            Public Property windowSlope() As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return _windowSlope
                End Get
                Set(ByVal slope As Single)
                    _windowSlope = slope
                End Set
            End Property

            ''' <summary>
            ''' Fixed at True for the counter input, as for the frequency input, while analog and
            ''' digital inputs return False; writes are ignored.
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
        ''' The single frequency input, created with number 9, which places it at index 9 in the
        ''' device list that MaxThroughput checks. Ten full-scale ranges, from 0..10000 down to
        ''' 0..10, pair by position with gain codes &amp;H3 to &amp;HC, and Rate maps a rate to a
        ''' code through _frequencyIndex.
        ''' </summary>
        Private Class DI4785FrequencyIn
            Implements Channels.IChannel
            Implements Channels.IIn
            Implements Channels.IFrequency
            Implements Channels.IDigital
            Implements IWelrovanChannel


            Private _number As Integer
            Private _dataRange As New Range(Of Double)(-32768, 32767)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0.0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            Private _inputRange As New Range(Of Double)(0, 65536)
            Private _iODirection As Integer
            Private _rate As Double = 10000
            Private _possibleFrequencyRanges As New List(Of Range(Of Double))
            Private _annotation As String = " "
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"},
                                                                                           {0, "Average/CIC"},
                                                                                           {1, "Max"},
                                                                                           {2, "Min"}}
            ''' <summary>
            ''' Rates from 10000 down to 10 map to codes 3 through 12, matching the positions in
            ''' _possibleGainIndexes (code minus 3 gives the range index). Rates 50000 and 20000 map
            ''' to 1 and 2, which have no entry in that list.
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
                {10, 12}}

            Private _units As String = "Hz"
            Private _ports As New Range(Of Integer)(2, 2)
            Private _changedFlag As Boolean = False
            Private _windowSlope As Single = 1
            Private _windowOffset As Single = 0

            Private _euSlope As Double = 0.001220703125#
            Private _euOffset As Double = 0.000000000
            Private _engineeringUnits As String = "Hz"
            Private _physicalChannel As Integer = 1
            Private _mvFullScaleIndex As Integer = 0
            Private _gainIndex As Integer = &H3
            Private _acquisitionMode As Integer = &H65
            Private _thermocoupleIndex As Integer = 0

            Private _newGainFlag As Boolean = False

            Private myConstants As New Header.Constants

            Private _baseFrequency As Double = 100000.0#

            Private _inputRangeIndex As Integer = 0


            ''' <summary>
            ''' These are Short literals widened to Integer; code &amp;H3 + n belongs to range index
            ''' n, so &amp;H5 goes with 0..2000.
            ''' </summary>
            Private _possibleGainIndexes As New List(Of Integer)(New Integer() {&H3S, &H4S, &H5S, &H6S, &H7S, &H8S, &H9S, &HAS, &HBS, &HCS})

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

                _supportedTypes.Add(GetType(DI4785FrequencyIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(0, 10000)
                _windowSlope = 1
                _windowOffset = 0
                ' From the 0..10000 range: slope 10000 / 16384 = 0.6103515625 and offset 10000 /
                ' 32768 = 0.30517578125.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (16384)
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (32768)
                _engineeringUnits = "Hz"
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = &H3
                _acquisitionMode = 101
                _thermocoupleIndex = 0


            End Sub
            ''' <summary>
            ''' standard sub constructor
            ''' </summary>
            Public Sub New()
                'standard constructor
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

                _supportedTypes.Add(GetType(DI4785FrequencyIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(0, 10000)
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (16384)
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (32768)
                _engineeringUnits = "Hz"
                ' _number is never set in this constructor, so Number and the physical channel are
                ' both 0.
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = &H3
                _acquisitionMode = 101
                _thermocoupleIndex = 0


            End Sub
            ''' <summary>
            ''' _inputRange is replaced with a new 0..10000 object, so earlier references from
            ''' InputRange stop tracking it. _inputRangeIndex is not reset here, so gGainIndex keeps
            ''' reporting the code for the previously selected range.
            ''' </summary>
            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize
                'override these values
                'and anyother settings that are common to all channels but differ from what is set in the 
                'default constructor
                Dim returnValue As Integer = 0
                Try

                    _iODirection = 0
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRange = New Range(Of Double)(0, 10000)
                    _windowSlope = 1
                    _windowOffset = 0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (16384)
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (32768)
                    _engineeringUnits = "Hz"
                    _physicalChannel = Number
                    _mvFullScaleIndex = 0
                    _gainIndex = &H3
                    _acquisitionMode = 101
                    _thermocoupleIndex = 0


                Catch ex As Exception
                    returnValue = -1
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try

                Return returnValue
            End Function
            Public ReadOnly Property DataRange() As Range(Of Double) Implements Channels.IChannel.DataRange
                Get
                    Return _dataRange
                End Get
            End Property
            ''' <summary>
            ''' Enabling this channel switches FindClosestInterval to its frequency rules and lowers
            ''' MaxThroughput to 40000.
            ''' </summary>
            Public Property Enabled() As Boolean Implements Channels.IChannel.Enabled
                Get
                    Return _enabled
                End Get
                Set(ByVal value As Boolean)
                    _enabled = value
                End Set
            End Property
            Public ReadOnly Property Number() As Integer Implements Channels.IChannel.Number
                Get
                    Return _number
                End Get
            End Property
            Public Property OversamplingFactor() As Double Implements Channels.IChannel.OversamplingFactor
                Get
                    Return _oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    _oversamplingFactor = value
                End Set
            End Property
            Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements Channels.IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = value
                End Set
            End Property
            Public Property Annotation() As String Implements Channels.IChannel.Annotation
                Get
                    Return _annotation
                End Get
                Set(ByVal value As String)
                    _annotation = value
                End Set
            End Property

            Public Property Units() As String Implements Channels.IChannel.Units
                Get
                    Return _units
                End Get
                Set(ByVal value As String)

                End Set
            End Property
            Public ReadOnly Property SupportedTypes() As List(Of Type) Implements Channels.IChannel.SupportedTypes
                Get
                    Dim returnVal As New List(Of Type)(_supportedTypes)
                    Return returnVal

                End Get
            End Property

            Public Property Direction() As Integer Implements Channels.IDigital.Direction
                Get
                    Return _iODirection
                End Get
                Set(ByVal dir As Integer)

                End Set
            End Property
            Public ReadOnly Property Available() As Integer Implements Channels.IIn.Available
                Get
                    Return _available
                End Get
            End Property
            ''' <summary>
            ''' The setter copies the bounds into the held object and accepts any values; it does
            ''' not change the range index that gGainIndex reads.
            ''' </summary>
            Public Property InputRange() As Range(Of Double) Implements Channels.IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _inputRange.Maximum = value.Maximum
                    _inputRange.Minimum = value.Minimum
                End Set
            End Property
            Public Property Ports() As Range(Of Integer) Implements Channels.IDigital.Ports
                Get
                    Return _ports
                End Get
                Set(ByVal value As Range(Of Integer))
                    _ports = value
                End Set
            End Property
            Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements Channels.IIn.PossibleInputRanges
                Get
                    Return _possibleFrequencyRanges
                End Get
            End Property
            Public ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String) Implements Channels.IIn.PossibleReportingMethods
                Get
                    Return _possibleOversamplingModes
                End Get
            End Property
            ''' <summary>
            ''' The setter stores the rate first and then looks up its code. A rate missing from
            ''' _frequencyIndex, such as 3000, makes the Dictionary indexer throw
            ''' KeyNotFoundException after _rate has already changed. Only _gainIndex is updated,
            ''' not _inputRangeIndex, so the gGainIndex getter, which reads the range index, is
            ''' unaffected.
            ''' </summary>
            Public Property Rate() As Double Implements Channels.IFrequency.Rate
                Get
                    Return _rate
                End Get
                Set(ByVal Value As Double)
                    _rate = Value
                    _gainIndex = _frequencyIndex(_rate)
                End Set
            End Property
            Public ReadOnly Property SupportedFrequencyRanges() As List(Of Range(Of Double)) Implements Channels.IFrequency.SupportedFrequencyRanges
                Get
                    Return _possibleFrequencyRanges
                End Get
            End Property
            ''' <summary>
            ''' this flags indicates when a gain/aquisition mode for a given channel has changed.
            ''' this will be user to determine which of the commands will be sent
            ''' to the hardware during the first packet send
            ''' </summary>
            ''' <value>Boolean</value>
            ''' <returns>Boolean</returns>
            ''' <remarks>used to determine which commands to send during initial packet send</remarks>
            Public Property changedFlag() As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return _changedFlag
                End Get
                Set(ByVal value As Boolean)
                    _changedFlag = value
                End Set
            End Property
            Public Property acquisitionMode() As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return _acquisitionMode
                End Get
                Set(ByVal MODE As Byte)

                End Set
            End Property
            ''' <summary>
            ''' Unlike the analog class, an unknown code selects index 0 (0..10000) instead of
            ''' keeping the current one. &amp;H5, for example, selects index 2 (0..2000), while
            ''' &amp;H1 falls back to index 0.
            ''' </summary>
            Public Property gGainIndex() As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    Return _possibleGainIndexes(_inputRangeIndex)
                End Get
                Set(ByVal gain As Byte)
                    Dim found As Boolean = False
                    Dim i As Integer = 0

                    _gainIndex = gain And &HFFFF
                    For i = 0 To _possibleGainIndexes.Count - 1
                        If _gainIndex = _possibleGainIndexes(i) Then
                            found = True
                            Exit For
                        End If
                    Next

                    If found Then
                        _inputRangeIndex = i
                    Else
                        _inputRangeIndex = 0
                    End If


                    _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                    _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum

                End Set
            End Property
            Public Property InputRangeIndex() As Integer Implements Channels.IIn.InputRangeIndex
                Get

                    Return _inputRangeIndex

                End Get
                Set(ByVal Val As Integer)
                    ' Indexes outside 0..9 are ignored and the previous index is kept; _inputRange
                    ' itself is refreshed only by the gGainIndex setter.
                    If (Val >= 0 And Val < PossibleInputRanges.Count) Then
                        _inputRangeIndex = Val
                    End If
                End Set
            End Property
            Public Property engineeringUnits() As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(ByVal units As String)
                    If (units.Length > 5) Then
                        _engineeringUnits = units.Substring(0, 5)
                    ElseIf (units.Length < 1) Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = units & Space(5 - units.Length)
                    End If
                End Set
            End Property
            Public Property euOffset() As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(ByVal eu As Double)
                    _euOffset = eu
                End Set
            End Property
            Public Property euSlope() As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(ByVal slope As Double)
                    _euSlope = slope
                End Set
            End Property
            Public Property mvFullScale() As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal scale As Byte)
                    _mvFullScaleIndex = scale And &HFF
                End Set
            End Property
            Public Property physicalChannel() As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal myPhysicalChannel As Byte)
                    _physicalChannel = myPhysicalChannel And &HFF


                End Set
            End Property
            Public Property thermocoupleType() As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal type As Byte)
                    _thermocoupleIndex = type And &HFF
                End Set
            End Property
            Public Property windowOFfset() As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(ByVal Offset As Single)
                    _windowOffset = Offset
                End Set
            End Property
            Public Property windowSlope() As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return _windowSlope
                End Get
                Set(ByVal slope As Single)
                    _windowSlope = slope
                End Set
            End Property
            ''' <summary>
            ''' Fixed at True for the frequency input, and writes are ignored.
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
#End Region 'end channel classes


    End Class
End Namespace
