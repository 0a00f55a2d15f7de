' Models a DI-4718 acquisition unit reached over a LibUsbDotNet USB link or a UDP connection, and
' exposes it to the rest of the program through the device, storage, trigger and timed-storage
' interfaces. Device facts such as hardware revision, firmware revision and key are fetched with
' short text commands of the form "info N", cached in fields, and reused by the capability
' properties, which compare them against revision thresholds. Query helpers open the link only
' when it is closed and close it again only if they opened it, so a caller's open session is left
' as it was. Sample timing lives in three counters whose product over the 60 MHz base clock is the
' sample interval. SetSampleInterval reads the channels' Enabled flags while it searches for that
' counter triple, so channels should be enabled before the interval is set. Two nested classes
' model the eight analog inputs, scaled from entries of a shared module list, and the single
' digital input that follows them in the channel list.
Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Storage
Imports WindowsApplication1.Pribero.Trigger
Imports System.Threading

Namespace Pribero.Devices
    ''' <summary>
    ''' One object serves as device, storage settings, trigger settings and timed-storage settings
    ''' at once. Of these, only the device side talks to the hardware. The storage, trigger and
    ''' timed-storage properties just hold what callers write, and this class neither checks those
    ''' values nor sends them anywhere.
    ''' </summary>
    Public Class DI4718

#Region "Variable Declarations"

        Implements IDevice 'this device provides analog data

        Implements IStorage
        Implements ITrigger
        Implements ITimedStorage
        ''' <summary>
        ''' Used as the model number by both USB constructors. The UDP constructor writes its own
        ''' model string instead, so ModelNumber tells the two connection kinds apart.
        ''' </summary>
        Friend Const ModelName = "DI-4718"

        ''' <summary>
        ''' Divisor that turns a count of base-clock ticks into seconds. For example, 60000 ticks
        ''' divided by 60,000,000 gives 0.001 s, which is the default interval produced by
        ''' GetSampleInterval.
        ''' </summary>
        Friend Const BASE_CLOCK_FREQUENCY = 60000000.0
        ''' <summary>
        ''' Upper and lower limits of the burst counter in the interval search. FindClosestInterval
        ''' uses local copies of 375 and 3000, and 375 ticks over the base clock is the 6.25e-6 s
        ''' minimum that GetSampleIntervalRange reports. _burstRateDividerRange shares this minimum
        ''' but allows values up to 65535.
        ''' </summary>
        Friend Const MAX_BURST_COUNTER = 3000
        Friend Const MIN_BURST_COUNTER = 375

        ''' <summary>
        ''' Ceiling applied by the DecimationFactor setter. There is no matching floor check in that
        ''' setter.
        ''' </summary>
        Friend Const MAX_DEC_VALUE = 512
        Friend Const MIN_DEC_VALUE = 1

        ''' <summary>
        ''' Largest averaging count the interval search may choose. FindClosestInterval uses a local
        ''' copy of 40000, which is larger than the 32767 cap that the AveragingCounter property
        ''' enforces.
        ''' </summary>
        Friend Const MAX_DECA_VALUE = 40000
        Friend Const MIN_DECA_VALUE = 1

        ''' <summary>
        ''' Limit on total samples per second over all enabled channels. SetSampleInterval rejects
        ''' an interval when the channel count divided by the interval exceeds it; with 8 channels
        ''' the shortest accepted interval is 8 / 160000 = 50 microseconds. MaxThroughput reports
        ''' the same number.
        ''' </summary>
        Friend Const MAX_THROUGHPUT = 160000.0
        Friend Const _maxDecimationFactor = 512
        ''' <summary>
        ''' Revision thresholds compared with HardwareRev after that string is read as hexadecimal.
        ''' A revision of "50" reads as 80 and passes, while "3F" reads as 63 and fails.
        ''' StandaloneSupported, EthernetSupported and RecordOnPUSupported all compare against
        ''' HARDWARE_REV_STAND_ALONE_SUPPORTED.
        ''' </summary>
        Friend Const HARDWARE_REV_STAND_ALONE_SUPPORTED = 66
        Friend Const HARDWARE_REV_RECORD_ON_PU_SUPPORTED = 66
        Friend Const HARDWARE_REV_ETHERNET_SUPPORTED = 66
        ''' <summary>
        ''' LocaltimeSupported compares the formatted FirmwareRev string against this value
        ''' numerically.
        ''' </summary>
        Friend Const FIRMWARE_REV_UTC_SUPPORTED = 1.39F

        ''' <summary>
        ''' Set by every constructor to MIN_BURST_COUNTER through 65535. The BurstRateDivider setter
        ''' accepts only values inside it.
        ''' </summary>
        Friend _burstRateDividerRange As Range(Of Integer)

        Private _Description As String
        Private _Running As Boolean


        ''' <summary>
        ''' The single link to the unit. Many members cast it to LibUSBConnection or UDPConnection,
        ''' so it must hold one of those two types for the query methods to work. Its concrete type
        ''' also decides which overload of each revision query runs.
        ''' </summary>
        Public WithEvents _Connection As IConnection

        Public WithEvents _UDPListener As New System.Net.Sockets.UdpClient
        'common interface objects
        Friend _commandBuffer As Byte()
        Private _acquiring As Boolean = False
        Private _DataBuffer As Int16()
        Private _asciData As String = ""

        ''' <summary>
        ''' The USB list constructor opens its connection with entry 0 only. The remaining entries
        ''' are stored here unchanged.
        ''' </summary>
        Friend _serialNumber As List(Of String) 'the device can support multiple serial numbers it's possible for different versions to have different serial numbers and still the same device...also only works with 4 bit modules

        Private _dllName As String
        ''' <summary>
        ''' Left at 0 by the constructors. GetSerialNumber sets it to 2 when its outer Try fails.
        ''' </summary>
        Friend _status As Integer = 0
        Protected _ModelNumber As String = ModelName
        ''' <summary>
        ''' An empty string means the key has not been read yet. The Key property fills it on first
        ''' use, and it asks again while the device still returns "".
        ''' </summary>
        Friend _key As String = ""
        Private _analogChannelsRange As Range(Of Integer)
        Private _digitalChannelsRange As Range(Of Integer)
        Private _rateChannelsRange As Range(Of Integer)
        Private _counterChannelsRange As Range(Of Integer)

        ''' <summary>
        ''' Written by the SampleInterval setter, by SetSampleInterval and by the UDP constructor.
        ''' The SampleInterval getter does not read it; it recomputes the interval from the three
        ''' counters below.
        ''' </summary>
        Private _sampleInterval As Double = 1.0 / 1000
        ''' <summary>
        ''' These three counters define the sample interval as their product divided by
        ''' BASE_CLOCK_FREQUENCY. The defaults give 60000 * 1 * 1 / 60e6 = 0.001 s.
        ''' </summary>
        Private _decimationFactor As Int32 = 1
        Private _burstrateDivider As Int32 = 60000
        Private _averagingCounter As Int32 = 1
        ''' <summary>
        ''' Cap enforced by the AveragingCounter setter. SetSampleInterval writes _averagingCounter
        ''' directly and so is not held to it.
        ''' </summary>
        Private _maxAveragingCounter As Int32 = 32767
        ''' <summary>
        ''' Cached hardware revision text. An empty string makes the HardwareRev getter query the
        ''' device again.
        ''' </summary>
        Private _HardwareRev As String = ""
        Private _StandaloneFlag As Boolean = False
        Private _connectionType As Type
        Private _ethernetSupportedFlag As Boolean = False
        ''' <summary>
        ''' Default file format. It is only stored here and never checked.
        ''' </summary>
        Private _fileFormat As FileFormat = FileFormat.WHC
        Private _fileSize As Int64 = 0
        Private _recordingLength As Int64 = 0
        Private _recordingMode As RecordingMode 'type of recording to be used
        ''' <summary>
        ''' Default header length in bytes, returned by HeaderSize until a caller changes it.
        ''' </summary>
        Private _headerSize As Integer = 1536
        'trigger variables
        Private _triggerChannel As Integer = 0
        ''' <summary>
        ''' Trigger settings. Each one is stored exactly as written through its ITrigger property,
        ''' with no range or consistency check in this class.
        ''' </summary>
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
        ''' Filled from HYSTERESIS_VALUES by each constructor. It is exposed live through
        ''' PossibleHysteresisValues.
        ''' </summary>
        Private _possibleHysteresisValues As New List(Of Double)
        Private _remoteStorageEnabled As Integer = 0
        Private _remoteStorageLevel As Integer = 0
        Private _viewerAvailable As Boolean = False

        ''' <summary>
        ''' Cached firmware revision, already formatted with two decimals. An empty string makes
        ''' FirmwareRev ask the device again.
        ''' </summary>
        Private _firwareRev As String = ""
        Private _sampleIntervalMode As Integer = 0
        Private _recordOnPUSupportedFlag As Boolean = False
        ''' <summary>
        ''' True by default. Only the SyncSupported setter changes it.
        ''' </summary>
        Private _syncSupportedFlag As Boolean = True
        Private _recordOnPowerUpFlag As Boolean = False

        ''' <summary>
        ''' Both timed-storage bounds start at the moment the object is created, and the
        ''' constructors set them to Now again.
        ''' </summary>
        Private _startDateTime As DateTime = Now
        Private _endDateTime As DateTime = Now
        Private _dailyRecordFlag As Boolean = False
        Private _timedStorageFlag As Boolean = False

        ''' <summary>
        ''' Recomputed each time LocaltimeSupported is read. UTCSupportFlag returns the last
        ''' computed value, so it stays False until LocaltimeSupported has been read at least once.
        ''' </summary>
        Private _UTCSupportFlag As Boolean = False
        Private _UTCFlag As Boolean = True
        ''' <summary>
        ''' Holds analog inputs 0 to 7 in order, followed by the digital input numbered 8. A
        ''' channel's position in the list therefore matches its Number.
        ''' </summary>
        Private _Channels As New List(Of IChannel)

        ''' <summary>
        ''' Sixteen pairs keyed 0 to 15. Only the values are exposed, converted to Double and added
        ''' in the order the pairs are listed.
        ''' </summary>
        Private HYSTERESIS_VALUES As New Dictionary(Of Int32, Int32) From {{0, 0}, {1, 16}, {2, 32}, {3, 48}, {4, 64}, {5, 96}, {6, 144}, {7, 208}, {8, 304}, {9, 448}, {10, 640}, {11, 928}, {12, 1344}, {13, 1592}, {14, 2816}, {15, 4080}}

#End Region
#Region "Constructors"
        ''' <summary>
        ''' serialNumber must contain at least one entry, because entry 0 opens the connection. The
        ''' entries are copied into a new list, so later changes to the caller's list do not reach
        ''' this device.
        ''' </summary>
        Public Sub New(ByVal myUSBDevice As LibUsbDotNet.Main.UsbRegistry, ByVal serialNumber As List(Of String))
            Dim i As Integer
            _Connection = New LibUSBConnection(myUSBDevice, serialNumber(0)) 'default connection for this device

            _Description = ""
            _Running = False
            _acquiring = False
            _startDateTime = Now
            _endDateTime = Now
            _dailyRecordFlag = False
            _timedStorageFlag = False
            _serialNumber = New List(Of String)
            For Each numbers In serialNumber
                _serialNumber.Add(numbers)
            Next

            _ModelNumber = ModelName
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            _digitalChannelsRange = New Range(Of Integer)(0, 0)
            _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
            ' Builds the eight analog inputs. Each one takes its scaling from module list entry 0.
            For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum 'initialize the channels of the DI4718
                Dim tempAnalogIn As New DI4718AnalogIn(i, 0)
                _Channels.Add(tempAnalogIn)
            Next
            ' When the For loop ends, i is one past the analog maximum, which is 8. So the digital
            ' input gets channel number 8, and its physical channel is also 8.
            Dim tempDigitalIn As New DI4718DigitalIn(i)
            _Channels.Add(tempDigitalIn)
            ' The list is cleared before it is refilled, so each hysteresis value appears once in
            ' the same order as the dictionary.
            _possibleHysteresisValues.Clear()
            For Each possibleHysteresis In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(possibleHysteresis.Value)
            Next
        End Sub

        ''' <summary>
        ''' Same setup as the list constructor, but with a single serial number that both opens the
        ''' USB connection and becomes the only list entry.
        ''' </summary>
        Public Sub New(ByVal myUSBDevice As LibUsbDotNet.Main.UsbRegistry, ByVal serialNumber As String)
            Dim i As Integer
            _Connection = New LibUSBConnection(myUSBDevice, serialNumber) 'default connection for this device
            _Description = ""
            _Running = False
            _acquiring = False
            _startDateTime = Now
            _endDateTime = Now
            _dailyRecordFlag = False
            _timedStorageFlag = False
            _serialNumber = New List(Of String)
            _serialNumber.Add(serialNumber)

            _ModelNumber = ModelName
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            _digitalChannelsRange = New Range(Of Integer)(0, 0)
            _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
            For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum 'initialize the channels of the DI4718
                Dim tempAnalogIn As New DI4718AnalogIn(i, 0)
                _Channels.Add(tempAnalogIn)
            Next
            Dim tempDigitalIn As New DI4718DigitalIn(i)
            _Channels.Add(tempDigitalIn)
            _possibleHysteresisValues.Clear()
            For Each possibleHysteresis In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(possibleHysteresis.Value)
            Next
        End Sub
        ''' <summary>
        ''' Takes the serial number from the UDP connection object and sets its own model string. It
        ''' stores a 0.01 s interval in _sampleInterval, but the counters keep their 1 ms defaults,
        ''' and the SampleInterval getter reports 1 ms until SetSampleInterval runs.
        ''' </summary>
        Public Sub New(ByVal myConnection As UDPConnection) 'udp connection object
            ' An exception anywhere in this block is caught inside the constructor. Construction
            ' then completes with only the fields assigned before the failure.
            Try

                _Connection = myConnection
                _Description = ""
                _Running = False
                _acquiring = False
                _ModelNumber = "DI-4718E"
                _serialNumber = New List(Of String)
                _serialNumber.Add(myConnection._SerialNumber)
                _sampleInterval = 1.0 / 100
                _analogChannelsRange = New Range(Of Integer)(0, 7)
                _digitalChannelsRange = New Range(Of Integer)(0, 0)
                _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
                _status = 0
                _startDateTime = Now
                _endDateTime = Now
                _dailyRecordFlag = False
                _timedStorageFlag = False
                Dim chIndex As Integer
                For chIndex = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum 'initialize the channels of the DI4718
                    Dim tempAnalogIn As New DI4718AnalogIn(chIndex, 0)
                    _Channels.Add(tempAnalogIn)
                Next
                ' chIndex is 8 after the loop, so the digital input is numbered 8 here as well.
                Dim tempDigitalIn As New DI4718DigitalIn(chIndex)
                _Channels.Add(tempDigitalIn)
                chIndex += 1


                _possibleHysteresisValues.Clear()
                For Each possibleHysteresis In HYSTERESIS_VALUES
                    _possibleHysteresisValues.Add(possibleHysteresis.Value)
                Next
            Catch ex As Exception
                Dim err = ex.Message
            End Try
        End Sub
#End Region
#Region "IDevice Interface Implementation"

        ''' <summary>
        ''' The setter swaps in the new connection as given. It does not close or disconnect the one
        ''' it replaces.
        ''' </summary>
        Public Property Connection() As IConnection Implements IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(ByVal Value As IConnection)
                _Connection = Value
            End Set
        End Property

        ''' <summary>
        ''' Reachable only through the IDevice interface. It returns 0 because nothing in this class
        ''' assigns _sampleIntervalMode.
        ''' </summary>
        Private ReadOnly Property sampleIntervalMode As Integer Implements IDevice.sampleIntervalMode
            Get
                Return _sampleIntervalMode
            End Get
        End Property

        ''' <summary>
        ''' Reads are derived from the counters through GetSampleInterval. To change the timing that
        ''' reads report, use SetSampleInterval, which rewrites the counters.
        ''' </summary>
        Property SampleInterval() As Double Implements IDevice.SampleInterval
            Get
                Return GetSampleInterval()
            End Get
            Set(ByVal Value As Double)
                _sampleInterval = Value
            End Set
        End Property
        ReadOnly Property SampleIntervalRange() As Range(Of Double) Implements IDevice.SampleIntervalRange
            Get
                Return GetSampleIntervalRange()
            End Get
        End Property

        ''' <summary>
        ''' Values above 512 are clamped, so 600 is stored as 512. Zero and negative values are
        ''' stored unchanged.
        ''' </summary>
        Property DecimationFactor() As Integer Implements IDevice.DecimationFactor
            Get
                Return _decimationFactor
            End Get
            Set(ByVal Value As Integer)

                If Value <= MAX_DEC_VALUE Then
                    _decimationFactor = Value
                Else
                    _decimationFactor = MAX_DEC_VALUE
                End If
            End Set
        End Property

        ''' <summary>
        ''' Values above 32767 are clamped to 32767. Lower values, including zero, are stored
        ''' unchanged.
        ''' </summary>
        Property AveragingCounter() As Integer Implements IDevice.AveragingCounter
            Get
                Return _averagingCounter
            End Get
            Set(ByVal Value As Integer)

                If Value <= _maxAveragingCounter Then
                    _averagingCounter = Value
                Else
                    _averagingCounter = _maxAveragingCounter
                End If
            End Set
        End Property

        ''' <summary>
        ''' A value outside _burstRateDividerRange is ignored without any error. For example, 300
        ''' leaves the divider as it was, while 750 is accepted.
        ''' </summary>
        Property BurstRateDivider() As Integer
            Get
                Return _burstrateDivider
            End Get
            Set(ByVal Value As Integer)
                If _burstRateDividerRange.ContainsValue(Value) Then
                    _burstrateDivider = Value
                End If

            End Set
        End Property

        ReadOnly Property IsRunning() As Boolean Implements IDevice.IsRunning 'return the state of data acquisition...?
            Get
                Return IsRunning
            End Get
        End Property
        ''' <summary>
        ''' Reading HardwareRev may query the device on first use. If that query fails, the revision
        ''' is "", "&amp;H" alone evaluates to 0, and the result is False.
        ''' </summary>
        ReadOnly Property StandaloneSupported() As Boolean Implements IDevice.StandaloneSupported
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
        ''' This check needs the same hardware revision as standalone support. A UDP link counts as
        ''' Ethernet support without asking the unit. On USB, the unit is asked with "info E".
        ''' </summary>
        Public ReadOnly Property EthernetSupported() As Boolean Implements IDevice.EthernetSupported
            Get
                ' Despite its name, this flag is True when the USB link was already open before
                ' this call. In that case the link is left open at the end.
                Dim EthernetOpened As Boolean = False
                If Val("&H" & HardwareRev) >= HARDWARE_REV_STAND_ALONE_SUPPORTED Then
                    If _Connection.GetType Is GetType(UDPConnection) Then
                        _ethernetSupportedFlag = True
                    Else
                        If Not CType(_Connection, LibUSBConnection).IsConnected Then

                            CType(_Connection, LibUSBConnection).Connect()
                        Else
                            EthernetOpened = True
                        End If
                        Dim command As String = "info E"
                        ' Requests one reply character and waits up to 200 ms.
                        Dim resp As String = SendCommandWithEcho(command, 1, 200)
                        ' A reply that contains "1" anywhere counts as support. An empty reply
                        ' means no support.
                        If resp.Contains("1") Then
                            _ethernetSupportedFlag = True
                        Else
                            _ethernetSupportedFlag = False
                        End If
                        If Not EthernetOpened Then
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
        ''' A plain flag that defaults to True. Nothing here asks the device about it.
        ''' </summary>
        Public Property SyncSupported() As Boolean
            Get
                Return _syncSupportedFlag
            End Get
            Set(ByVal value As Boolean)
                _syncSupportedFlag = value
            End Set
        End Property

        ''' <summary>
        ''' Uses the same hexadecimal revision test as StandaloneSupported and gives the same
        ''' answer.
        ''' </summary>
        ReadOnly Property RecordOnPUSupported() As Boolean Implements IDevice.RecordOnPUSupported
            Get
                If Val("&H" & HardwareRev) >= HARDWARE_REV_STAND_ALONE_SUPPORTED Then
                    _recordOnPUSupportedFlag = True
                Else
                    _recordOnPUSupportedFlag = False
                End If
                Return _recordOnPUSupportedFlag
            End Get
        End Property

        ''' <summary>
        ''' The setter replaces the list reference. The getter returns that live list, not a copy.
        ''' </summary>
        Public Property SerialNumber() As List(Of String) Implements IDevice.SerialNumber
            Get
                Return _serialNumber
            End Get
            Set(ByVal value As List(Of String))
                _serialNumber = value
            End Set
        End Property
        Property Status() As Integer Implements IDevice.Status
            Get
                Return _status
            End Get
            Set(ByVal value As Integer)
                _status = value
            End Set
        End Property
        ''' <summary>
        ''' Cached after the first non-empty reply. Each read while _key is still "" sends "info 4"
        ''' again through GetKey.
        ''' </summary>
        ReadOnly Property Key() As String Implements IDevice.Key
            Get
                If _key = "" Then
                    _key = GetKey()
                End If
                Return _key
            End Get
        End Property
        ReadOnly Property BaseClockFrequency() As Double Implements IDevice.BaseClockFrequency
            Get
                Return BASE_CLOCK_FREQUENCY
            End Get
        End Property
        ReadOnly Property ModelNumber() As String Implements IDevice.ModelNumber
            Get
                Return _ModelNumber
            End Get
        End Property
        ''' <summary>
        ''' Queried once and cached. The setter discards its value, so the revision can only come
        ''' from the device.
        ''' </summary>
        Property FirmwareRev() As String Implements IDevice.FirmwareRev
            Get
                Dim retryCount As Integer = 3
                If _firwareRev = "" Then
                    ' On USB, a reply of "timeout" is reset to "", so the next read retries
                    ' instead of caching it.
                    If TypeOf _Connection Is LibUSBConnection Then
                        _firwareRev = GetFirmwareRev(CType(_Connection, LibUSBConnection))
                        If _firwareRev = "timeout" Then
                            _firwareRev = ""
                        End If
                    ElseIf TypeOf _Connection Is UDPConnection Then
                        ' The UDP path has no "timeout" filter. Its helper turns an empty reply
                        ' into "0.00", and that string is cached like a real revision.
                        _firwareRev = GetFirmwareRev(CType(_Connection, UDPConnection))
                    End If
                End If
                Return _firwareRev

            End Get
            Set(ByVal value As String)

            End Set
        End Property
        ''' <summary>
        ''' Same caching as FirmwareRev. The UDP path returns "" on an exception, so the next read
        ''' asks the device again.
        ''' </summary>
        ReadOnly Property HardwareRev() As String Implements IDevice.HardwareRev
            Get
                Dim retryCount As Integer = 3
                If _HardwareRev = "" Then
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
        '----------------IDevice Methods--------------------------

        ReadOnly Property Channels() As List(Of IChannel) Implements IDevice.Channels
            Get
                ' Returns the live list. Changing a channel's Enabled flag here changes the
                ' channel counts that SetSampleInterval and FindClosestInterval work from.
                Return _Channels
            End Get
        End Property
#End Region
#Region "IStorage Interface Implementation"
        '''<summary>Gets or Sets the type of file that will be created. For future use. Currently only Welrovan files are supported. Supports AmiWin, daq, and WelroVan file formats.</summary>
        Public Property FileFormat() As FileFormat Implements IStorage.FileFormat
            Get
                Return _fileFormat
            End Get
            Set(ByVal Value As FileFormat)
                _fileFormat = Value
            End Set
        End Property
        '''<summary>Gets or Sets the maximum size of the file to be generated in bytes.</summary>
        Public Property FileSize() As Int64 Implements IStorage.FileSize
            Get
                Return _fileSize
            End Get
            Set(ByVal Value As Int64)
                _fileSize = Value
            End Set
        End Property
        ''' <summary> Gets or Sets the size of the Welrovan-compatiable header. Used for reading standalone files. Default value is typically 1536. </summary>
        Public Property HeaderSize() As Int64 Implements IStorage.HeaderSize
            Get
                Return _headerSize
            End Get
            Set(ByVal Value As Int64)
                _headerSize = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored as given. No check ties it to FileSize or HeaderSize.
        ''' </summary>
        Public Property RecordingLength() As Int64 Implements IStorage.RecordingLength
            Get
                Return _recordingLength
            End Get
            Set(ByVal Value As Int64)
                _recordingLength = Value
            End Set
        End Property
        Public Property RecordingMode() As RecordingMode Implements IStorage.RecordingMode
            Get
                Return _recordingMode
            End Get
            Set(ByVal Value As RecordingMode)
                _recordingMode = Value
            End Set
        End Property


        '----------------IStorage Methods-------------------------

#End Region
#Region "ITrigger Interface Implementations"
        ''' <summary>
        ''' An integer flag that is stored only. Arming or sending the trigger happens outside this
        ''' class.
        ''' </summary>
        Public Property Enabled() As Int32 Implements ITrigger.Enabled
            Get
                Return _triggerEnabled
            End Get
            Set(ByVal Value As Int32)

                _triggerEnabled = Value
            End Set
        End Property


        Public Property ChannelNumber() As Int32 Implements ITrigger.ChannelNumber
            Get
                Return _triggerChannel
            End Get
            Set(ByVal Value As Int32)
                _triggerChannel = Value
            End Set
        End Property


        Public Property ChannelIndex() As Int32 Implements ITrigger.ChannelIndex
            Get
                Return _triggerIndex
            End Get
            Set(ByVal Value As Int32)
                _triggerIndex = Value
            End Set
        End Property

        ''' <summary>
        ''' Not checked against PossibleHysteresisValues, so any Double is accepted.
        ''' </summary>
        Public Property HysteresisValue() As Double Implements ITrigger.HysteresisValue
            Get
                Return _triggerHysteresis
            End Get
            Set(ByVal Value As Double)
                _triggerHysteresis = Value
            End Set
        End Property

        Public Property Level() As Double Implements ITrigger.Level
            Get
                Return _triggerLevel
            End Get
            Set(ByVal Value As Double)
                _triggerLevel = Value
            End Set
        End Property

        ''' <summary>
        ''' Pre-trigger and post-trigger lengths are unsigned and independent of each other. Nothing
        ''' here checks them against RecordingLength.
        ''' </summary>
        Public Property PostTriggerLength() As UInt32 Implements ITrigger.PostTriggerLength
            Get
                Return _postTriggerLength
            End Get
            Set(ByVal Value As UInt32)
                _postTriggerLength = Value
            End Set
        End Property

        Public Property PreTriggerLength() As UInt32 Implements ITrigger.PreTriggerLength
            Get
                Return _preTriggerLength
            End Get
            Set(ByVal Value As UInt32)
                _preTriggerLength = Value
            End Set
        End Property

        Public Property ReArm() As Boolean Implements ITrigger.ReArm
            Get
                Return _triggerReArm
            End Get
            Set(ByVal Value As Boolean)
                _triggerReArm = Value
            End Set
        End Property

        Public Property Slope() As Int32 Implements ITrigger.Slope
            Get
                Return _TriggerSlope
            End Get
            Set(ByVal Value As Int32)
                _TriggerSlope = Value
            End Set
        End Property

        Public Property Units() As String Implements ITrigger.Units
            Get
                Return _triggerUnits
            End Get
            Set(ByVal Value As String)
                _triggerUnits = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the live list, so a caller that edits it changes what later callers see.
        ''' </summary>
        ReadOnly Property PossibleHysteresisValues() As List(Of Double) Implements ITrigger.PossibleHysteresisValues
            Get
                Return _possibleHysteresisValues
            End Get
        End Property
        ''' <summary>
        ''' Remote storage settings are held as plain integers with no range check.
        ''' </summary>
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

#End Region
#Region "ITimedStorage Interface Implementations"
        ''' <summary>
        ''' Same 160000 limit that SetSampleInterval and FindClosestInterval apply to samples per
        ''' second.
        ''' </summary>
        ReadOnly Property MaxThroughput() As Double Implements IStorage.MaxThroughput
            Get
                Return MAX_THROUGHPUT
            End Get
        End Property

        Public Property StartDateTime() As Date Implements ITimedStorage.StartDateTime
            Get
                Return _startDateTime
            End Get
            Set(ByVal value As Date)
                _startDateTime = value
            End Set
        End Property

        Public Property endDateTime() As Date Implements ITimedStorage.endDateTime
            Get
                Return _endDateTime
            End Get
            Set(ByVal value As Date)
                _endDateTime = value
            End Set
        End Property

        Public Property DailyRecordFlag() As Boolean Implements ITimedStorage.DailyRecordFlag
            Get
                Return _dailyRecordFlag
            End Get
            Set(ByVal value As Boolean)
                _dailyRecordFlag = value
            End Set
        End Property

        Public Property TimedStorageFlag() As Boolean Implements ITimedStorage.TimedStorageFlag
            Get
                Return _timedStorageFlag
            End Get
            Set(ByVal value As Boolean)
                _timedStorageFlag = value
            End Set
        End Property


        ''' <summary>
        ''' Reports the value last computed by LocaltimeSupported and does not recompute it.
        ''' </summary>
        Public ReadOnly Property UTCSupportFlag() As Boolean Implements ITimedStorage.UTCSupportFlag
            Get
                Return _UTCSupportFlag
            End Get
        End Property

        Public Property UTCFlag() As Boolean Implements ITimedStorage.UTCFlag
            Get
                Return _UTCFlag
            End Get
            Set(ByVal value As Boolean)
                _UTCFlag = value
            End Set
        End Property
        Public Property RecordOnPowerUp() As Boolean Implements IStorage.RecordOnPowerUp
            Get
                Return _recordOnPowerUpFlag
            End Get
            Set(ByVal value As Boolean)
                _recordOnPowerUpFlag = value
            End Set
        End Property


        ''' <summary>
        ''' "" short-circuits to False. Otherwise the revision string is compared numerically, so
        ''' "1.60" passes while "1.20" does not. The result is also stored in _UTCSupportFlag for
        ''' UTCSupportFlag to report.
        ''' </summary>
        ReadOnly Property LocaltimeSupported() As Boolean Implements IStorage.LocaltimeSupported
            Get
                If FirmwareRev <> "" AndAlso FirmwareRev >= FIRMWARE_REV_UTC_SUPPORTED Then
                    _UTCSupportFlag = True
                Else
                    _UTCSupportFlag = False
                End If
                Return _UTCSupportFlag
            End Get
        End Property
#End Region
        ''' <summary>
        ''' Works only over UDP. With a USB connection, the first cast throws, the outer Catch sets
        ''' _status to 2, and "" is returned.
        ''' </summary>
        Private Function GetSerialNumber() As String
            Dim serial As String
            Dim command As String = ""
            Dim resp As String = ""
            Try
                command = "info 6"
                Dim cmdtosend As Byte() = System.Text.Encoding.ASCII.GetBytes(command)

                Try
                    CType(_Connection, UDPConnection).Connect()

                    CType(_Connection, UDPConnection).Write(cmdtosend, 0, Len(command))
                    ' Waits a full second before reading, so the reply can arrive before the
                    ' single Read call.
                    Thread.Sleep(1000)

                    ' Reads at most 16 bytes, which leaves room for the six-character echo, a
                    ' separator and eight serial characters.
                    Dim recBuffer(15) As Byte
                    Dim byteCount As Integer = CType(_Connection, UDPConnection).Read(recBuffer, 0, 16)
                    command = System.Text.Encoding.ASCII.GetString(recBuffer, 0, byteCount)

                    ' Replies shorter than 12 characters are treated as no answer and give "".
                    If Not Len(command) < 12 Then
                        Try
                            Dim length = command.IndexOf("info 6")
                            ' Skips the echo and one separator. For a reply of "info 6 ABCD1234",
                            ' IndexOf gives 0, so the eight characters from position 7 are taken,
                            ' giving "ABCD1234".
                            command = command.Substring(length + 7, 8)
                        Catch ex As Exception
                            command = ""
                        End Try
                    Else
                        command = ""
                    End If
                    resp = command
                Catch ex As Exception
                    ' An inner failure is logged and resp stays "". The Disconnect call below
                    ' still runs.
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                CType(_Connection, UDPConnection).Disconnect()

                serial = resp
            Catch e As Exception
                _status = 2


                serial = resp
            End Try
            Return serial
        End Function

        ''' <summary>
        ''' Dispatches to the SendCommandEcho overload that matches the connection's concrete type.
        ''' Any other connection type, or any exception, returns "", and exceptions are also written
        ''' to the log file.
        ''' </summary>
        Public Function SendCommandWithEcho(ByVal command As String, ByVal returnLength As Int32, ByVal timeout As Int32) As String Implements IDevice.SendCommandWithEcho
            Dim serial As String = ""

            Try
                If TypeOf (_Connection) Is UDPConnection Then
                    serial = SendCommandEcho(CType(_Connection, UDPConnection), command, returnLength, timeout)
                ElseIf TypeOf (_Connection) Is LibUSBConnection Then
                    serial = SendCommandEcho(CType(_Connection, LibUSBConnection), command, returnLength, timeout)
                End If


            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return serial
        End Function
#Region "Private Methods"
        ''' <summary>
        ''' Reads up to the echo plus returnLength characters. The reply starts with the echoed
        ''' command and one separator character, which are cut off. When the echo is not found, or
        ''' the read is short, "" is returned. The connection must already be open.
        ''' </summary>
        Private Function SendCommandWithEcho1(ByVal myConnection As LibUSBConnection, ByVal command As String, ByVal returnLength As Int32, ByVal timeout As Int32) As String
            Dim serial As String = ""
            Dim buffer(512) As Byte
            Dim byteCount As Integer
            Dim rBuff As String = ""
            Dim commandLine As String = command
            ' The read asks for the echo plus the reply characters. For "info 3" with returnLength
            ' 2, that is 6 + 2 = 8 bytes.
            Dim expectedReturnLength As Integer = command.Length + returnLength
            Dim cmdtosend As Byte() = System.Text.Encoding.ASCII.GetBytes(commandLine)

            Try
                ' Works only on an already open link. A closed link returns "" without sending
                ' anything.
                If CType(_Connection, LibUSBConnection).IsConnected Then
                    CType(_Connection, LibUSBConnection).Write(cmdtosend, 0, Len(commandLine))
                    byteCount = CType(_Connection, LibUSBConnection).Read(buffer, 0, expectedReturnLength)
                    rBuff = System.Text.Encoding.ASCII.GetString(buffer, 0, byteCount)
                    ' A read shorter than the requested length is treated as no reply.
                    If Not Len(rBuff) < expectedReturnLength Then

                        ' Start of the answer, just past the echo and one separator. With the echo
                        ' at position 0 of "info 3", this is 0 + 6 + 1 = 7.
                        Dim responseLength As Integer = rBuff.IndexOf(commandLine) + commandLine.Length + 1
                        If responseLength > 0 Then
                            expectedReturnLength = rBuff.Length - responseLength
                        End If
                        ' Takes everything from the start of the answer to the end of what was
                        ' read. For the 8-byte read "info 3 5", that is the single character "5".
                        If rBuff.IndexOf(commandLine) >= 0 Then serial = rBuff.Substring(responseLength, expectedReturnLength) Else serial = ""
                    Else
                        serial = ""
                    End If
                End If

            Catch e As Exception
                logText = "Error in " + e.TargetSite.Name + vbCrLf + e.Message + vbCrLf + e.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim str = e.Message
            End Try
            Return serial
        End Function

        ''' <summary>
        ''' Asks "info 3" for two reply characters and strips spaces, null characters and carriage
        ''' returns from the answer. The USB link is closed at the end only if this call opened it.
        ''' </summary>
        Private Function GetHardwareRev(ByVal myConnection As LibUSBConnection) As String
            Dim buffer(512) As Byte
            Dim Label As String = ""
            Label = "info 3"
            Dim byteCount As Integer
            Dim cmdtosend As Byte() = System.Text.Encoding.ASCII.GetBytes(Label)
            Dim EthernetOpened As Boolean = False
            Try
                If Not CType(_Connection, LibUSBConnection).IsConnected Then

                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    EthernetOpened = True
                End If
                ' Goes through SendCommandWithEcho, so the UDP-or-USB dispatch there applies to
                ' this query too.
                Label = SendCommandWithEcho(Label, 2, 200)
                Label = Label.Trim
                Label = Label.Replace(vbNullChar, "")
                Label = Label.Replace(vbCr, "")
                If Not EthernetOpened Then
                    CType(_Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Label = ""
            End Try
            Return Label
        End Function
        ''' <summary>
        ''' The UDP version registers the local reply port with the unit when it opens the link
        ''' itself. It then sends "info 3" and keeps the two characters that follow the echo and a
        ''' separator.
        ''' </summary>
        Private Function GetHardwareRev(ByVal myConnection As UDPConnection) As String
            Dim buffer(512) As Byte
            Dim Label As String = ""
            Label = "info 3"
            Dim byteCount As Integer
            Dim cmdtosend As Byte() = System.Text.Encoding.ASCII.GetBytes(Label)
            Dim EthernetOpened As Boolean = False
            Dim localEP As New System.Net.IPEndPoint(System.Net.IPAddress.Any, 0)
            Dim recBuffer(512) As Byte
            Try
                ' On a fresh connection, the remote port is fixed at 51235 before Connect. The
                ' local port the socket was given is then sent to the unit as a "port N" command.
                If Not myConnection.IsConnected Then
                    EthernetOpened = False
                    myConnection.Port = 51235
                    myConnection.Connect()
                    localEP = CType(myConnection._UDPSocket.Client.LocalEndPoint, System.Net.IPEndPoint)
                    Label = "port " & localEP.Port.ToString
                    cmdtosend = System.Text.Encoding.ASCII.GetBytes(Label)
                    myConnection.Write(cmdtosend, 0, Len(Label))
                Else
                    EthernetOpened = True
                End If
                Dim timeout As Integer = 200
                Dim tmr As New Stopwatch
                tmr.Restart()
                ' Writes whatever cmdtosend holds. That is the "port N" command again after a
                ' fresh connect, or "info 3" when the link was already open.
                CType(_Connection, UDPConnection).Write(cmdtosend, 0, Len(Label))
                ' Busy-polls for up to 200 ms. Setting timeout to 0 ends the loop as soon as one
                ' reply has been read.
                While tmr.ElapsedMilliseconds < timeout
                    Dim bytesRecieved As Integer = CType(_Connection, UDPConnection).Available()
                    ' Waits until at least 9 bytes are available, then reads them all at once.
                    If Not bytesRecieved < 9 Then

                        byteCount = CType(_Connection, UDPConnection).Read(recBuffer, 0, bytesRecieved)

                        ' Decodes the whole 513-byte buffer, including any trailing zero bytes, so
                        ' the length test below passes whenever any reply was read.
                        Label = System.Text.Encoding.ASCII.GetString(recBuffer)
                        timeout = 0
                    End If
                End While
                ' Label is reset here, so the first reply only drains the socket and is not used.
                Label = "info 3"
                cmdtosend = System.Text.Encoding.ASCII.GetBytes(Label)
                myConnection.Write(cmdtosend, 0, Len(Label))
                timeout = 200
                tmr.Restart()
                While tmr.ElapsedMilliseconds < timeout
                    Dim bytesRecieved As Integer = CType(_Connection, UDPConnection).Available()
                    If Not bytesRecieved < 9 Then

                        byteCount = CType(_Connection, UDPConnection).Read(recBuffer, 0, bytesRecieved)

                        Label = System.Text.Encoding.ASCII.GetString(recBuffer)
                        timeout = 0
                    End If
                End While
                ' If no reply arrived within 200 ms, Label is still the six-character "info 3",
                ' fails this length test, and becomes "".
                If Not Len(Label) < 9 Then
                    Try
                        Dim start = Label.IndexOf("info 3")
                        ' Takes the two characters after the echo and its separator. A reply of
                        ' "info 3 5A" yields "5A".
                        Label = Label.Substring(start + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        Label = ""
                    End Try

                Else
                    Label = ""
                End If
                ' The socket is closed only when this call opened it.
                If Not EthernetOpened Then myConnection.Disconnect()

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Label = ""
            End Try

            Return Label

        End Function

        ''' <summary>
        ''' Asks "info 2" for two reply characters, cleans them as GetHardwareRev does, and converts
        ''' the result to a firmware number string. The UDP link is closed again only if this call
        ''' opened it.
        ''' </summary>
        Private Function GetFirmwareRev(ByVal myConnection As UDPConnection) As String
            Dim buffer(512) As Byte
            Dim Label As String = ""
            Label = "info 2"
            Dim byteCount As Integer
            Dim cmdtosend As Byte() = System.Text.Encoding.ASCII.GetBytes(Label)
            Dim EthernetOpened As Boolean = False
            Try
                If Not CType(_Connection, UDPConnection).IsConnected Then

                    CType(_Connection, UDPConnection).Connect()
                Else
                    EthernetOpened = True
                End If
                Label = SendCommandWithEcho(Label, 2, 200)
                Label = Label.Trim
                Label = Label.Replace(vbNullChar, "")
                Label = Label.Replace(vbCr, "")
                ' The reply is a hexadecimal count of hundredths. "A0" is 160, which becomes
                ' "1.60". An empty reply becomes "0.00", which is not "" and so stays cached by
                ' FirmwareRev.
                Label = (Val("&H" + Label) / 100).ToString("F2")
                If Not EthernetOpened Then
                    CType(_Connection, UDPConnection).Disconnect()
                End If

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Label = ""
            End Try
            Return Label
        End Function

        ''' <summary>
        ''' Same conversion as the UDP version: a hexadecimal count of hundredths, formatted with
        ''' two decimals; an empty or "timeout" reply is returned unconverted. The USB link is
        ''' closed again only if this call opened it.
        ''' </summary>
        Private Function GetFirmwareRev(ByVal myConnection As LibUSBConnection) As String
            Dim buffer(512) As Byte
            Dim Label As String = ""
            Label = "info 2"
            Dim byteCount As Integer
            Dim cmdtosend As Byte() = System.Text.Encoding.ASCII.GetBytes(Label)
            Dim EthernetOpened As Boolean = False
            Try
                If Not CType(_Connection, LibUSBConnection).IsConnected Then
                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    EthernetOpened = True
                End If
                Label = SendCommandWithEcho(Label, 2, 200)
                Label = Label.Trim
                Label = Label.Replace(vbNullChar, "")
                Label = Label.Replace(vbCr, "")
                If Label <> "" AndAlso Label <> "timeout" Then Label = (Val("&H" + Label) / 100).ToString("F2")
                If Not EthernetOpened Then
                    CType(_Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Label = ""

            End Try
            Return Label

        End Function

        ''' <summary>
        ''' Asks "info 4" for 16 reply characters. On USB it opens the link if needed and closes it
        ''' only when it opened it. On UDP it sends the command on the connection as it stands.
        ''' </summary>
        Private Function GetKey() As String

            Dim buffer(512) As Byte

            Dim retval As String = ""
            retval = "info 4"
            Dim cmdtosend As Byte() = System.Text.Encoding.ASCII.GetBytes(retval)
            Dim EthernetOpened As Boolean = False
            Try
                If TypeOf (_Connection) Is LibUSBConnection Then
                    If Not CType(_Connection, LibUSBConnection).IsConnected Then
                        CType(_Connection, LibUSBConnection).Connect()
                    Else
                        EthernetOpened = True
                    End If
                End If

                retval = SendCommandWithEcho(retval, 16, 200)
                If TypeOf (_Connection) Is LibUSBConnection Then
                    If EthernetOpened Then

                    Else
                        CType(_Connection, LibUSBConnection).Disconnect()
                    End If
                End If

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                retval = ""
            End Try
            Return retval
        End Function

        ''' <summary>
        ''' Multiplies the three counters in Double, which keeps large products from overflowing
        ''' Int32; 3000 * 512 * 40000 is already beyond that range. For example, 60000 * 1 * 1 /
        ''' 60e6 gives 0.001 s, and 375 * 160 * 1 / 60e6 gives the same 0.001 s.
        ''' </summary>
        Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval
            Dim timeValue As Double = 0
            Dim timeResult As Double = 0
            Try
                timeResult = _burstrateDivider
                timeResult = timeResult * _decimationFactor
                timeResult = timeResult * _averagingCounter
                timeResult = timeResult / BASE_CLOCK_FREQUENCY
                timeValue = timeResult
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim str = ex.Message
            End Try
            Return timeValue
        End Function


        ''' <summary>
        ''' Searches burst, decimation and averaging counts whose product of base-clock ticks comes
        ''' closest to the requested interval. The best triple is returned through the ByRef
        ''' arguments, and the matching interval in seconds is the return value. A request above the
        ''' largest possible interval returns -5 and leaves the ByRef arguments untouched, and any
        ''' exception returns -1.
        ''' </summary>
        Private Function FindClosestInterval(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
            Dim result As Double = 0
            Dim srFinal, decFinal, decaFinal As Int64
            Dim actualInterval As Int64
            Dim desiredTimeInterval As Double
            Dim foundTimeInterval As Double
            Dim averagingFactor As Double
            Dim channelCount As Integer = 0
            Dim desiredSR As Double
            Dim foundSR As Double
            Dim bestSrFit As Double = 0
            Dim bestThroughput As Double = 0
            Dim bestInterval As Double = 0
            Dim throughput As Double
            Dim localBaseClock As Integer = 60000000
            Dim localMaxBC As Integer = 3000 'max burst counter
            Dim localMinBC As Integer = 375 'min burst counter
            Dim localMaxDec As Integer = 512 'max decimation factor
            Dim localMaxDeca As Integer = 40000 'max averaging counter
            Dim localMaxThroughput As Double = 160000.0
            Try
                ' In storage-and-viewer mode, a request shorter than 1 ms shows a warning but
                ' still goes on to the search.
                If myHeader.FileStorageMode = acquisitionMode.storageAndViewer Then
                    If desiredInterval < 0.001 Then
                        MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
                    End If
                End If
                ' Only enabled channels that implement IAnalogVoltage are counted here. The
                ' digital input is left out of this throughput test.
                For Each channel In _Channels
                    If channel.Enabled Then

                        If TypeOf channel Is IAnalogVoltage Then
                            channelCount += 1
                        End If
                    End If
                Next
                ' Converts the request into base-clock ticks. For example, 0.001 s becomes 60000
                ' ticks.
                desiredSR = desiredInterval * localBaseClock
                ' Starts as the largest tick count possible, 3000 * 512 * 40000 = 61,440,000,000,
                ' which is 1024 s. Later it is reused to hold the smallest error found so far.
                averagingFactor = CDbl(localMaxBC) * localMaxDec * localMaxDeca

                ' The request cannot be reached even with every counter at its maximum.
                If desiredSR > averagingFactor Then
                    result = -5.0
                    Return result
                End If
                'Find closest timeInterval that fits all the criteria.
                For srValue As Int64 = localMinBC To localMaxBC
                    ' The smallest averaging count that could keep the decimation within 512 for
                    ' this burst value. It is never less than 1.
                    Dim decTemp As Integer = System.Math.Floor(desiredSR / (localMaxDec * srValue))
                    If decTemp < 1 Then decTemp = 1
                    ' Upper bound for the averaging count, reached when decimation is 1.
                    Dim decaTemp As Integer = System.Math.Ceiling(desiredSR / (1 * srValue))
                    If decTemp > localMaxDeca Then Continue For
                    ' Tries eleven averaging counts starting at decTemp. Candidates beyond the
                    ' 40000 limit or beyond decaTemp are skipped.
                    For decValue As Int64 = decTemp To decTemp + 10
                        If decValue > localMaxDeca Or decValue > decaTemp Then
                            Continue For
                        End If
                        ' Despite its name, this is the decimation factor, rounded to the nearest
                        ' whole number because it is stored as Int64. For 60000 ticks, a burst of
                        ' 375 and averaging 1, it is 160.
                        actualInterval = desiredSR / (srValue * decValue)
                        ' Decimation must stay within 1 to 512, or the candidate is dropped.
                        If actualInterval > 512 Then
                            Continue For
                        End If
                        If actualInterval < 1 Then
                            Continue For
                        End If
                        throughput = localBaseClock / ((decValue * actualInterval * srValue)) * channelCount
                        bestSrFit = (decValue * actualInterval * srValue) / localBaseClock
                        If myHeader.FileStorageMode = acquisitionMode.storageAndViewer Then
                            ' In storage-and-viewer mode, candidates shorter than 1 ms are
                            ' dropped.
                            If bestSrFit < 0.001 Then
                                Continue For
                            End If
                        End If
                        ' Burst rate times the analog channel count must not exceed 160000. With
                        ' two channels, a burst of 375 gives 320000 and is rejected, while 750
                        ' gives exactly 160000 and is allowed.
                        bestThroughput = localBaseClock / (srValue) * channelCount
                        bestInterval = (srValue * actualInterval * decValue) / localBaseClock
                        If bestThroughput > MAX_THROUGHPUT Then
                            Continue For
                        End If
                        foundSR = srValue * actualInterval * decValue
                        foundTimeInterval = System.Math.Abs(foundSR - desiredSR)
                        ' Keeps the candidate with the smallest error in ticks. When errors are
                        ' equal, the one found first wins.
                        If foundTimeInterval < averagingFactor Then
                            srFinal = srValue
                            decFinal = actualInterval
                            averagingFactor = foundTimeInterval
                            desiredTimeInterval = foundSR
                            decaFinal = decValue
                            ' An exact match ends only the inner loop. Later burst values still
                            ' run, but they cannot replace it, because that would need an error
                            ' below zero.
                            If foundTimeInterval = 0 Then Exit For
                        End If
                    Next
                Next
                ' dec receives the decimation (actualInterval) and deca receives the averaging
                ' count (decValue). For 1 ms with one analog channel, the result is burst 375,
                ' decimation 160 and averaging 1; with two channels it is 750, 80 and 1.
                srCounter = srFinal
                dec = decFinal
                deca = decaFinal
                ' If no candidate passed the filters, the finals are still 0 and the result is 0.
                result = (srFinal * decFinal * decaFinal) / localBaseClock

            Catch ex As Exception
                ' Exceptions give -1 and leave the ByRef arguments as they were.
                result = -1.0
                Dim str = ex.Message
            End Try
            Return result
        End Function
        ''' <summary>
        ''' Rejects intervals that would exceed the throughput limit, finds the closest counter
        ''' triple, and stores it in the three counter fields. It returns the achieved interval, -1
        ''' on rejection or error, or 0 when the estimated throughput check fails.
        ''' </summary>
        Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval
            Dim result As Double = 0
            Dim srFinal, decFinal, decaFinal As Int64
            Dim actualInterval As Double
            Dim estimatedThroughput As Double = 0
            Dim enabledChannels As Double = 0
            Dim enteredInterval As Double = Interval
            Dim mykey As Integer
            Try
                ' Counts every enabled channel, including the digital input, whereas
                ' FindClosestInterval counts only analog inputs.
                For Each channel In Channels
                    If channel.Enabled Then
                        enabledChannels += 1
                    End If
                Next
                ' For example, 8 enabled channels at 1e-5 s give 800000 samples per second, which
                ' is over 160000, so -1 is returned and nothing changes.
                If enabledChannels / Interval > MAX_THROUGHPUT Then
                    Return -1.0 'return error code
                End If
                Dim desiredSR = Interval
                Dim burst = CInt(srFinal)
                Dim dec = CInt(decFinal)
                Dim deca = CInt(decaFinal)
                ' The three counts start at 0 and come back through ByRef. If the search rejects
                ' the request, they stay 0.
                actualInterval = FindClosestInterval(desiredSR, burst, dec, deca)
                decaFinal = deca
                decFinal = dec
                srFinal = burst
                ' With zero counters, this division gives infinity. The check below then fails,
                ' the message box is shown, and the stored settings stay as they were.
                If enabledChannels > 0 Then
                    estimatedThroughput = BASE_CLOCK_FREQUENCY * (enabledChannels) / (srFinal * decFinal * decaFinal)
                Else
                    ' With no channels enabled, the estimate stays 0, so the found counters are
                    ' still applied.
                    MsgBox("no channels enabled")
                End If

                ' The fields are written directly, so the DecimationFactor and AveragingCounter
                ' setter clamps do not apply. The averaging count here can go up to 40000.
                If estimatedThroughput <= MAX_THROUGHPUT Then
                    _burstrateDivider = srFinal
                    _decimationFactor = decFinal
                    _averagingCounter = decaFinal
                    result = actualInterval
                    _sampleInterval = actualInterval
                    mykey = _decimationFactor * _averagingCounter 'confirm proper calculation
                Else
                    MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                result = -1.0
            End Try
            Return result
        End Function


        ''' <summary>
        ''' The bounds match the counter limits. 1024 s is 3000 * 512 * 40000 / 60e6, and 6.25e-6 s
        ''' is 375 / 60e6.
        ''' </summary>
        Private Function GetSampleIntervalRange() As Range(Of Double)
            Dim Result As New Range(Of Double)
            Try
                Dim localMaxSR As Double = 1024.0
                Result.Maximum = localMaxSR
                localMaxSR = 6.25E-06
                Result.Minimum = localMaxSR

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim str = ex.Message
            End Try
            Return Result
        End Function


#End Region
#Region "Embedded Class DI4718AnalogIn"
        ''' <summary>
        ''' One analog input. Its scaling comes from an entry of my8BModuleList chosen by index. _m
        ''' and _b map raw values to input units, and _euSlope and _euOffset fill the IWelrovanChannel
        ''' fields.
        ''' </summary>
        Private Class DI4718AnalogIn
            Implements IChannel
            Implements IAnalogVoltage
            Implements IIn
            Implements ISensor
            Implements I8BModule
            Implements IWelrovanChannel 'support for limited set of functionality needed in the field by this device
            ''' <summary>
            ''' The channel's position within the device, also copied to physicalChannel by the
            ''' constructors that take a number.
            ''' </summary>
            Private _number As Integer
            ''' <summary>
            ''' Raw count limits. The constructors rescale them as 6553.6 times the output range, so
            ''' an output range of -5 to 5 gives -32768 to 32767.
            ''' </summary>
            Private _dataRange As New Range(Of Double)(-32768, 32767)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1
            ''' <summary>
            ''' Holds this channel's own type. SupportedTypes hands out a copy, so callers cannot
            ''' change this list.
            ''' </summary>
            Private _supportedTypes As New List(Of Type) 'Supported Types is shotName with NamespaceName.
            Private _available As Boolean = True
            ''' <summary>
            ''' Indexed by InputRangeIndex and by the gGainIndex lookup. Its entries and their order
            ''' depend on which constructor or module-change method ran last.
            ''' </summary>
            Private _possibleInputRanges As New List(Of Range(Of Double))
            Private _sensorInputRange As New Range(Of Double)(-5, 5) '" -/+ 5"
            Private _sensorOutputRange As New Range(Of Double)(-5, 5) '" -/+ 5"
            Private _sensorOutputUnits As String = "Volts"
            Private _sensorInputUnits As String = "Volts"
            Private _annotation As String = " "
            ''' <summary>
            ''' Pairs of hardware code and label. The constructors choose the second pair, code 0,
            ''' as the default method.
            ''' </summary>
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}

            Private _units As String = "Volts"
            ''' <summary>
            ''' Default scale, equal to 10 / 65536. That is what the module-index constructor
            ''' computes for an input range of -5 to 5 spread over 65536 counts.
            ''' </summary>
            Private _m As Double = 0.000152587890625
            Private _b As Double = 0

            Private _moduleName As String = ""
            Private _index As Integer = 0
            Private _modelName As String = ""

            Private _outputRange As New Range(Of Double)
            Private _inputRange As New Range(Of Double)
            Private _changedFlag As Boolean = False

            Private _windowSlope As Single = 1.0
            Private _windowOffset As Single = 0.0
            ''' <summary>
            ''' Default slope. The constructors recompute it as the input span over 16384, so an
            ''' input range of -5 to 5 gives 10 / 16384.
            ''' </summary>
            Private _euSlope As Double = 20 / 16384 '(inputRangeMax-InputRangeMin)/(outputRangeMax-OutputRangeMin)
            Private _euOffset As Double = 0
            Private _engineeringUnits As String = "Volts"
            Private _physicalChannel As Integer = 1
            Private _mvFullScaleIndex As Integer = 0
            Private _gainIndex As Integer = 0
            Private _acquisitionMode As Integer = 0 'this is the default mode?
            Private _thermocoupleIndex As Integer = 0
            Private _inputRangeIndex As Integer = 0
            ''' <summary>
            ''' One gain code per input range index. Both entries are 0.
            ''' </summary>
            Private _possibleGainIndexes As New List(Of Int32) From {0, 0}
            Private _unipolarFlag As Boolean = False
            ''' <summary>
            ''' Builds a channel from explicit ranges. _m and _b here map input units onto output
            ''' units; for input -10 to 10 and output -5 to 5, _m is 0.5 and _b is 5 - 10 * 0.5 = 0.
            ''' </summary>
            Public Sub New(ByVal number As Integer, ByVal name As String, ByVal InputRangeMin As Double, ByVal InputRangeMax As Double, ByVal units As String, ByVal OutputRangeMin As Double, ByVal OutputRangeMax As Double, ByVal Index As Integer)
                _number = number
                _possibleInputRanges.Add(New Range(Of Double)(-5, 5)) 'setting +/-5V
                _supportedTypes.Add(GetType(DI4718AnalogIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)

                _modelName = name
                Dim tempInputRange As New Range(Of Double)(InputRangeMin, InputRangeMax)
                _inputRange.Maximum = tempInputRange.Maximum
                _inputRange.Minimum = tempInputRange.Minimum

                _units = units

                _annotation = ""
                _enabled = False 'all channels disabled by default
                Dim tempOutputRange As New Range(Of Double)(OutputRangeMin, OutputRangeMax) '-1.2 to 1.2?
                _outputRange.Maximum = tempOutputRange.Maximum
                _outputRange.Minimum = tempOutputRange.Minimum
                ' Output range -5 to 5 gives 32767 and -32768.
                _dataRange.Maximum = 6553.6 * (_outputRange.Maximum) - 1
                _dataRange.Minimum = 6553.6 * (_outputRange.Minimum)

                _number = number
                _possibleInputRanges.Add(New Range(Of Double)(_inputRange.Minimum, _inputRange.Maximum))
                _sensorInputRange.Maximum = _inputRange.Maximum
                _sensorInputRange.Minimum = _inputRange.Minimum
                _sensorOutputRange.Maximum = _inputRange.Maximum
                _sensorOutputRange.Minimum = _inputRange.Minimum
                _sensorOutputUnits = units
                _sensorInputUnits = units
                _m = (OutputRangeMax - OutputRangeMin) / (InputRangeMax - InputRangeMin)
                _b = OutputRangeMax - (InputRangeMax * _m)
                _index = Index
                _changedFlag = True
                ' After scaling, the active input range is reset to the first possible range, -5
                ' to 5. The EU slope and offset below are therefore based on that range, not on
                ' the arguments.
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                ' A symmetric range gives an offset of 0. For -5 to 5, the slope is 10 / 16384.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = _units
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = 0
                _thermocoupleIndex = 0


            End Sub
            ''' <summary>
            ''' The constructor the device uses, with module index 0. Its scaling is read from
            ''' my8BModuleList, so that list must already hold an entry at moduleIndex.
            ''' </summary>
            Public Sub New(ByVal number As Integer, ByVal moduleIndex As Integer)
                ' Any exception, such as a missing module entry, is caught without a log entry.
                ' The channel then keeps its field defaults from the point of failure onward.
                Try
                    _number = number
                    'find and set properties based on index
                    _possibleInputRanges.Add(New Range(Of Double)(CType(my8BModuleList(moduleIndex), IIn).InputRange.Minimum, CType(my8BModuleList(moduleIndex), IIn).InputRange.Maximum))
                    _supportedTypes.Add(GetType(DI4718AnalogIn))
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _modelName = CType(my8BModuleList(moduleIndex), I8BModule).Name
                    _inputRange.Maximum = CType(my8BModuleList(moduleIndex), IIn).InputRange.Maximum
                    _inputRange.Minimum = CType(my8BModuleList(moduleIndex), IIn).InputRange.Minimum
                    _units = CType(my8BModuleList(moduleIndex), I8BModule).Units

                    _annotation = ""
                    _enabled = False 'all channels disabled by default
                    _outputRange.Maximum = CType(my8BModuleList(moduleIndex), I8BModule).OutputRange.Maximum
                    _outputRange.Minimum = CType(my8BModuleList(moduleIndex), I8BModule).OutputRange.Minimum
                    _dataRange.Maximum = (6553.6 * _outputRange.Maximum) - 1
                    _dataRange.Minimum = 6553.6 * (_outputRange.Minimum)

                    _number = number
                    ' Adds the _inputRange object itself as the second entry, not a copy. Later
                    ' writes to _inputRange show up in that entry as well.
                    _possibleInputRanges.Add(_inputRange)
                    _sensorInputRange.Maximum = _inputRange.Maximum
                    _sensorInputRange.Minimum = _inputRange.Minimum
                    _sensorOutputRange.Maximum = _inputRange.Maximum
                    _sensorOutputRange.Minimum = _inputRange.Minimum
                    _sensorOutputUnits = CType(my8BModuleList(moduleIndex), ISensor).SensorOutputUnits
                    _sensorInputUnits = _units
                    ' Spreads the input span over the module's count range. A module with input -5
                    ' to 5 and counts -32768 to 32767 gives _m = 10 / 65536 and _b = 0, the
                    ' midpoint of the range.
                    _m = (_inputRange.Maximum - _inputRange.Minimum) / (my8BModuleList(moduleIndex).DataRange.Maximum - my8BModuleList(moduleIndex).DataRange.Minimum + 1)
                    _b = (_inputRange.Maximum + _inputRange.Minimum) / 2 'the data rang of the ad module is always "symetrical and offset
                    _index = moduleIndex
                    _changedFlag = True
                    _windowSlope = 1.0
                    _windowOffset = 0.0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                    _engineeringUnits = _units
                    _physicalChannel = number
                    _mvFullScaleIndex = 0
                    _gainIndex = 0
                    _acquisitionMode = 0
                    _thermocoupleIndex = 0
                Catch ex As Exception

                End Try


            End Sub
            ''' <summary>
            ''' Builds the channel from a module object passed in directly instead of an index into
            ''' my8BModuleList. Exceptions are swallowed here as well.
            ''' </summary>
            Public Sub New(ByVal number As Integer, ByVal my8BModule As I8BModule)
                Try
                    _number = number
                    _possibleInputRanges.Add(New Range(Of Double)(-5, 5)) 'setting +/-5V
                    _supportedTypes.Add(GetType(DI4718AnalogIn))
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _modelName = my8BModule.Name
                    _inputRange.Maximum = CType(my8BModule, IIn).InputRange.Maximum
                    _inputRange.Minimum = CType(my8BModule, IIn).InputRange.Minimum
                    _units = my8BModule.Units

                    _annotation = ""
                    _enabled = False 'all channels disabled by default

                    _outputRange.Maximum = my8BModule.OutputRange.Maximum
                    _outputRange.Minimum = my8BModule.OutputRange.Minimum
                    _dataRange.Maximum = 6553.6 * (_outputRange.Maximum) - 1
                    _dataRange.Minimum = 6553.6 * (_outputRange.Minimum)

                    _number = number
                    _possibleInputRanges.Add(_inputRange)
                    _sensorInputRange.Maximum = _inputRange.Maximum
                    _sensorInputRange.Minimum = _inputRange.Minimum
                    ' Unlike the index-based constructor, the sensor output range here comes from
                    ' the module's output range, not from its input range.
                    _sensorOutputRange.Maximum = _outputRange.Maximum
                    _sensorOutputRange.Minimum = _outputRange.Minimum
                    ' Reads the Units property, which returns _units, already set from the module
                    ' above.
                    _sensorOutputUnits = Units
                    _sensorInputUnits = Units
                    _m = (_inputRange.Maximum - _inputRange.Minimum) / (my8BModule.DataRange.Maximum - my8BModule.DataRange.Minimum + 1)
                    _b = (_inputRange.Maximum + _inputRange.Minimum) / 2 'the data rang of the ad module is always "symetrical and offset
                    _index = my8BModule.Index
                    _changedFlag = True
                    _windowSlope = 1.0
                    _windowOffset = 0.0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                    _engineeringUnits = _units
                    _physicalChannel = number
                    _mvFullScaleIndex = 0
                    _gainIndex = 0
                    _acquisitionMode = 0
                    _thermocoupleIndex = 0
                Catch ex As Exception

                End Try
            End Sub
            ''' <summary>
            ''' Number reads _number, which is still 0 at this point, so channel number and physical
            ''' channel both stay 0.
            ''' </summary>
            Public Sub New() ' default constructor for support of Database access module
                _number = Number
                _possibleInputRanges.Add(New Range(Of Double)(-5, 5))
                _supportedTypes.Add(GetType(DI4718AnalogIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Volts"
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = 0
                _thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' Reloads the scaling from module list entry 1 on every call and returns 0 on success
            ''' or -1 on error. Each call appends two more entries to _possibleInputRanges after
            ''' those already there.
            ''' </summary>
            Public Function Initialize() As Integer Implements IChannel.Initialize
                Dim retval As Integer = 0
                Dim index = 1

                Try

                    _possibleInputRanges.Add(New Range(Of Double)(CType(my8BModuleList(index), IIn).InputRange.Minimum, CType(my8BModuleList(index), IIn).InputRange.Maximum))
                    _supportedTypes.Add(GetType(DI4718AnalogIn))
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _modelName = CType(my8BModuleList(index), I8BModule).Name
                    _inputRange.Maximum = CType(my8BModuleList(index), IIn).InputRange.Maximum
                    _inputRange.Minimum = CType(my8BModuleList(index), IIn).InputRange.Minimum
                    _units = CType(my8BModuleList(index), I8BModule).Units

                    _annotation = ""
                    _enabled = False 'all channels disabled by default
                    _outputRange.Maximum = CType(my8BModuleList(index), I8BModule).OutputRange.Maximum
                    _outputRange.Minimum = CType(my8BModuleList(index), I8BModule).OutputRange.Minimum
                    _dataRange.Maximum = (6553.6 * _outputRange.Maximum) - 1
                    _dataRange.Minimum = 6553.6 * (_outputRange.Minimum)
                    _possibleInputRanges.Add(_inputRange)
                    _sensorInputRange.Maximum = _inputRange.Maximum
                    _sensorInputRange.Minimum = _inputRange.Minimum
                    _sensorOutputRange.Maximum = _inputRange.Maximum
                    _sensorOutputRange.Minimum = _inputRange.Minimum
                    _sensorOutputUnits = CType(my8BModuleList(index), ISensor).SensorOutputUnits
                    _sensorInputUnits = _units
                    ' Here _m and _b map input units onto output units, as in the explicit-range
                    ' constructor, not per raw count.
                    _m = (_outputRange.Maximum - _outputRange.Minimum) / (_inputRange.Maximum - _inputRange.Minimum)
                    _b = _outputRange.Maximum - (_inputRange.Maximum * _m)
                    _index = index
                    _changedFlag = True
                    _windowSlope = 1.0
                    _windowOffset = 0.0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                    _engineeringUnits = _units
                    _physicalChannel = Number
                    _mvFullScaleIndex = 0
                    _gainIndex = 0
                    _acquisitionMode = 0
                    _thermocoupleIndex = 0
                Catch ex As Exception
                    retval = -1
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)

                End Try
                Return retval
            End Function

            ''' <summary>
            ''' Returns the live range object, so the constructors and module changes that rewrite
            ''' it are seen by existing holders.
            ''' </summary>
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
            ReadOnly Property Number() As Integer Implements IChannel.Number
                Get
                    Return _number
                End Get
            End Property
            ''' <summary>
            ''' Writing the value it already holds changes nothing. Otherwise the new index is
            ''' stored without a bounds check.
            ''' </summary>
            Property Index() As Integer Implements I8BModule.Index
                Get
                    Return _index
                End Get
                Set(ByVal value As Integer)
                    If value = Index Then
                        'do nothing

                    Else
                        _index = value
                    End If
                End Set
            End Property
            ''' <summary>
            ''' Read live from my8BModuleList at _index, not from _modelName. An index outside the
            ''' list fails here.
            ''' </summary>
            ReadOnly Property Name() As String Implements I8BModule.Name
                Get
                    Return CType(my8BModuleList(_index), I8BModule).Name
                End Get
            End Property
            ReadOnly Property OutputRange() As Range(Of Double) Implements I8BModule.OutputRange
                Get
                    Return CType(my8BModuleList(_index), I8BModule).OutputRange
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

            Public Property OversamplingMethod() As System.Collections.Generic.KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As System.Collections.Generic.KeyValuePair(Of Integer, String))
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
            ''' Values longer than five characters are cut, so "Millivolts" becomes "Milli".
            ''' </summary>
            Public Property Units() As String Implements IChannel.Units
                Get
                    Return _units
                End Get
                Set(ByVal value As String)
                    If value.Count > 5 Then
                        Dim temp As String = value.Substring(0, 5)
                        _units = temp
                    Else
                        _units = value
                    End If

                End Set
            End Property
            ''' <summary>
            ''' Returns a new list on each read.
            ''' </summary>
            ReadOnly Property SupportedTypes() As List(Of Type) Implements IChannel.SupportedTypes
                Get

                    Return New List(Of Type)(_supportedTypes)
                End Get
            End Property
            ''' <summary>
            ''' The Boolean field is returned as an Integer, so True becomes -1 under Visual Basic
            ''' conversion.
            ''' </summary>
            ReadOnly Property Available() As Integer Implements IIn.Available
                Get
                    Return _available
                End Get
            End Property
            ''' <summary>
            ''' Only indexes within the current PossibleInputRanges list are accepted. Others are
            ''' ignored without an error.
            ''' </summary>
            Public Property InputRangeIndex() As Integer Implements IIn.InputRangeIndex
                Get
                    Return _inputRangeIndex
                End Get
                Set(ByVal value As Integer)
                    If value >= 0 And value < PossibleInputRanges.Count Then
                        _inputRangeIndex = value
                    End If
                End Set
            End Property

            ''' <summary>
            ''' The getter copies the selected possible range into _inputRange and returns that
            ''' shared object. The setter discards its value, so the range can only be changed
            ''' through InputRangeIndex or gGainIndex.
            ''' </summary>
            Public Property InputRange() As Range(Of Double) Implements IIn.InputRange
                Get
                    _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
                    _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                End Set
            End Property
            ''' <summary>
            ''' Returns the live list.
            ''' </summary>
            ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
                Get

                    Return _possibleInputRanges

                End Get
            End Property
            ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
                Get
                    Return _possibleOversamplingModes
                End Get
            End Property

            ''' <summary>
            ''' The setter copies the bounds into the existing range object, so anyone holding the
            ''' returned reference sees the new values.
            ''' </summary>
            Property SensorInputRange() As Range(Of Double) Implements ISensor.SensorInputRange
                Get
                    Return _sensorInputRange
                End Get
                Set(ByVal Value As Range(Of Double))
                    _sensorInputRange.Maximum = Value.Maximum
                    _sensorInputRange.Minimum = Value.Minimum
                End Set
            End Property

            Property SensorOutputRange() As Range(Of Double) Implements ISensor.SensorOutputRange
                Get
                    Return _sensorOutputRange
                End Get
                Set(ByVal Value As Range(Of Double))
                    _sensorOutputRange.Maximum = Value.Maximum
                    _sensorOutputRange.Minimum = Value.Minimum
                End Set
            End Property

            Property SensorOutputUnits() As String Implements ISensor.SensorOutputUnits
                Get
                    Return _sensorOutputUnits
                End Get
                Set(ByVal Value As String)
                    _sensorOutputUnits = Value
                End Set
            End Property

            Property SensorUnits() As String Implements ISensor.SensorUnits
                Get
                    Return _sensorInputUnits
                End Get
                Set(ByVal value As String)
                    _sensorInputUnits = value
                End Set
            End Property

            ''' <summary>
            ''' Reads and writes _m directly. The constructors, Initialize, Change8bModule and
            ''' ChangeModule recompute it, so a value set here lasts until the next one of those
            ''' runs.
            ''' </summary>
            Property m() As Double Implements ISensor.m
                Get
                    Return _m
                End Get
                Set(ByVal value As Double)
                    _m = value
                End Set
            End Property

            ''' <summary>
            ''' Reads and writes _b directly, with the same lifetime as _m.
            ''' </summary>
            Property b() As Double Implements ISensor.b
                Get
                    Return _b
                End Get
                Set(ByVal value As Double)
                    _b = value
                End Set
            End Property
            ''' <summary>
            ''' Set to True by every constructor and by Initialize. Nothing in this class sets it
            ''' back to False.
            ''' </summary>
            Public Property changedFlag() As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return _changedFlag
                End Get
                Set(ByVal value As Boolean)
                    _changedFlag = value
                End Set
            End Property

            ''' <summary>
            ''' The mask keeps the low eight bits, which a Byte already fits in.
            ''' </summary>
            Public Property acquisitionMode() As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return _acquisitionMode
                End Get
                Set(ByVal value As Byte)
                    _acquisitionMode = value And &HFF
                End Set
            End Property

            Public Property gGainIndex() As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    ' Looks up _possibleGainIndexes by the input range index. Both ranges take
                    ' gain code 0.
                    Return _possibleGainIndexes(_inputRangeIndex)
                End Get
                Set(ByVal value As Byte)
                    ' Finds the first input range index whose gain code matches the value. With
                    ' both codes at 0, a value of 0 selects index 0. When no code matches, the
                    ' loop leaves index equal to the list's count.
                    Dim index As Integer = 0
                    _gainIndex = value And &HFFFF
                    For index = 0 To _possibleGainIndexes.Count - 1
                        If _gainIndex = _possibleGainIndexes(index) Then Exit For
                    Next

                    _inputRangeIndex = index
                    _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                    _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
                End Set
            End Property

            ''' <summary>
            ''' Always stores exactly five characters. "V" becomes "V" plus four spaces, "" becomes
            ''' five spaces, and longer text is cut to its first five characters.
            ''' </summary>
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
                        _engineeringUnits = value + Space(5 - value.Length)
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

            ''' <summary>
            ''' The Byte properties in this block are masked with &amp;HFF. Because the incoming
            ''' value is already a Byte, the stored number is unchanged.
            ''' </summary>
            Public Property mvFullScale() As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal value As Byte)
                    _mvFullScaleIndex = value And &HFF
                End Set
            End Property

            Public Property physicalChannel() As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal value As Byte)
                    _physicalChannel = value And &HFF
                End Set
            End Property

            Public Property thermocoupleType() As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal value As Byte)
                    _thermocoupleIndex = value And &HFF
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
            ''' Always reports False. Writes are ignored.
            ''' </summary>
            Public Property useNewRangeFlag() As Boolean Implements IWelrovanChannel.useNewRangeFlag
                Get
                    Return False
                End Get
                Set(ByVal Value As Boolean)

                End Set
            End Property
            '  set result to false
            Public Property useNewGainFlag() As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    Return False
                End Get
                Set(ByVal Value As Boolean)

                End Set
            End Property
            ''' <summary>
            ''' Always reports False. Writes are ignored, so this channel always reads as bipolar.
            ''' </summary>
            Public Property unipolarFlag() As Boolean Implements IAnalogVoltage.unipolarFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)
                    'do nothing
                End Set
            End Property

            ''' <summary>
            ''' Reloads ranges, units and scaling from a module list entry. An out-of-range index
            ''' shows a message, is logged, and falls back to entry 0.
            ''' </summary>
            Private Sub Change8bModule(ByVal moduleIndex As Integer)
                Try
                    _possibleInputRanges.Clear()
                    ' This check runs after the possible ranges have been cleared, so the list is
                    ' rebuilt from entry 0 in that case.
                    If moduleIndex >= my8BModuleList.Count Or moduleIndex < 0 Then
                        logText = "8bModule index (" + CStr(moduleIndex) + ") is not supported"
                        MsgBox(logText)
                        SaveToLogFile(logFileName, logText)
                        moduleIndex = 0
                    End If
                    ' Only one possible input range remains afterwards. _inputRangeIndex is not
                    ' reset here, so only index 0 is valid from then on.
                    _possibleInputRanges.Add(New Range(Of Double)(CType(my8BModuleList(moduleIndex), IIn).InputRange.Minimum, CType(my8BModuleList(moduleIndex), IIn).InputRange.Maximum))
                    _modelName = CType(my8BModuleList(moduleIndex), I8BModule).Name
                    _inputRange.Maximum = CType(my8BModuleList(moduleIndex), IIn).InputRange.Maximum
                    _inputRange.Minimum = CType(my8BModuleList(moduleIndex), IIn).InputRange.Minimum
                    _units = CType(my8BModuleList(moduleIndex), I8BModule).Units
                    _outputRange.Maximum = CType(my8BModuleList(moduleIndex), I8BModule).OutputRange.Maximum
                    _outputRange.Minimum = CType(my8BModuleList(moduleIndex), I8BModule).OutputRange.Minimum

                    'resets the dataRange but not the dataValue?
                    _dataRange.Maximum = (6553.6 * _outputRange.Maximum) - 1
                    _dataRange.Minimum = 6553.6 * (_outputRange.Minimum)
                    _sensorInputRange.Maximum = _inputRange.Maximum
                    _sensorInputRange.Minimum = _inputRange.Minimum
                    _sensorOutputRange.Maximum = CType(my8BModuleList(moduleIndex), ISensor).SensorOutputRange.Maximum
                    _sensorOutputRange.Minimum = CType(my8BModuleList(moduleIndex), ISensor).SensorOutputRange.Minimum
                    _sensorOutputUnits = CType(my8BModuleList(moduleIndex), ISensor).SensorOutputUnits
                    _sensorInputUnits = CType(my8BModuleList(moduleIndex), ISensor).SensorUnits
                    ' For counts -32768 to 32767 and input -5 to 5, _m = 10 / 65536. _b = 5 -
                    ' 32768 * _m = 0, so the top count plus one maps to the range maximum.
                    _m = (_inputRange.Maximum - _inputRange.Minimum) / (my8BModuleList(moduleIndex).DataRange.Maximum - my8BModuleList(moduleIndex).DataRange.Minimum + 1)
                    _b = (_inputRange.Maximum) - ((my8BModuleList(moduleIndex).DataRange.Maximum + 1) * _m)
                    _index = moduleIndex
                Catch ex As Exception
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try


            End Sub

            ''' <summary>
            ''' Works like Change8bModule, but the active input range and the sensor units come from
            ''' the caller. It has no Return statement, so it returns the Integer default 0 on every
            ''' path.
            ''' </summary>
            Private Function ChangeModule(moduleIndex As Integer, bInputRange As Range(Of Double), units As String) As Integer Implements I8BModule.ChangeModule
                Try
                    _possibleInputRanges.Clear()
                    If moduleIndex >= my8BModuleList.Count Or moduleIndex < 0 Then
                        logText = "8bModule index (" + CStr(moduleIndex) + ") is not supported"
                        MsgBox(logText)
                        SaveToLogFile(logFileName, logText)
                        moduleIndex = 0
                    End If
                    _possibleInputRanges.Add(New Range(Of Double)(CType(my8BModuleList(moduleIndex), IIn).InputRange.Minimum, CType(my8BModuleList(moduleIndex), IIn).InputRange.Maximum))
                    _modelName = CType(my8BModuleList(moduleIndex), I8BModule).Name
                    ' The caller's range replaces the module's range as the active range, while
                    ' PossibleInputRanges keeps the module's range as its single entry.
                    _inputRange.Maximum = bInputRange.Maximum
                    _inputRange.Minimum = bInputRange.Minimum
                    _units = CType(my8BModuleList(moduleIndex), I8BModule).Units
                    _outputRange.Maximum = CType(my8BModuleList(moduleIndex), I8BModule).OutputRange.Maximum
                    _outputRange.Minimum = CType(my8BModuleList(moduleIndex), I8BModule).OutputRange.Minimum

                    'resets the dataRange but not the dataValue?
                    _dataRange.Maximum = (6553.6 * _outputRange.Maximum) - 1
                    _dataRange.Minimum = 6553.6 * (_outputRange.Minimum)
                    _sensorInputRange.Maximum = _inputRange.Maximum
                    _sensorInputRange.Minimum = _inputRange.Minimum
                    _sensorOutputRange.Maximum = CType(my8BModuleList(moduleIndex), ISensor).SensorOutputRange.Maximum
                    _sensorOutputRange.Minimum = CType(my8BModuleList(moduleIndex), ISensor).SensorOutputRange.Minimum
                    _sensorOutputUnits = CType(my8BModuleList(moduleIndex), ISensor).SensorOutputUnits
                    _sensorInputUnits = units
                    _m = (_inputRange.Maximum - _inputRange.Minimum) / (my8BModuleList(moduleIndex).DataRange.Maximum - my8BModuleList(moduleIndex).DataRange.Minimum + 1)
                    _b = (_inputRange.Maximum) - ((my8BModuleList(moduleIndex).DataRange.Maximum + 1) * _m)
                    _index = moduleIndex
                Catch ex As Exception
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
            End Function

        End Class
#End Region
#Region "Embedded Class DI4718DigitalIn"
        ''' <summary>
        ''' The device's single digital input, created with number 8 after the analog inputs. Its
        ''' units, acquisition mode and input range index are fixed, and the ranges are kept wide so
        ''' it reports raw values.
        ''' </summary>
        Private Class DI4718DigitalIn
            Implements IChannel
            Implements IDigital
            Implements IIn
            Implements IWelrovanChannel
            Private _number As Integer
            ''' <summary>
            ''' Reported as DataRange. No constructor changes it.
            ''' </summary>
            Private _priberoRange As New Range(Of Double)(-32768, 32767)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            ''' <summary>
            ''' Input range -128 to 128. With 16384 steps, this gives an EU slope of 256 / 16384 =
            ''' 0.015625 and an offset of 0.
            ''' </summary>
            Private _inputRange As New Range(Of Double)(-128, 128)
            Private _possibleInputRanges As New List(Of Range(Of Double))
            Private _iODirection As Integer = 0
            Private _annotation As String = " "
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
            ''' <summary>
            ''' Kept at exactly five characters, matching the padding that engineeringUnits applies.
            ''' </summary>
            Private _units As String = "LSB  "
            ''' <summary>
            ''' Port range 0 to 6. The Ports setter replaces this object reference.
            ''' </summary>
            Private _ports As New Range(Of Integer)(0, 6)
            Private _changedFlag As Boolean = False

            Private _windowSlope As Single = 1.0
            Private _windowOffset As Single = 0.0
            Private _euSlope As Double = 20 / 16384 '(inputRangeMax-InputRangeMin)/(outputRangeMax-OutputRangeMin)
            Private _euOffset As Double = 0
            Private _engineeringUnits As String = "LSB  "
            Private _physicalChannel As Integer = 9
            Private _mvFullScaleIndex As Integer = 0
            Private _gainIndex As Integer = 0
            ''' <summary>
            ''' Fixed acquisition mode code. The property setter ignores writes, so only the
            ''' constructors and Initialize set it.
            ''' </summary>
            Private _acquisitionMode As Integer = 40
            Private _thermocoupleIndex As Integer = 0
            ''' <summary>
            ''' Sets the same defaults as Initialize, but also sets the number and adds the only
            ''' possible input range. The thermocouple index is 2 here, while the field default is
            ''' 0.
            ''' </summary>
            Public Sub New(ByVal number As Integer)
                _number = number
                _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
                _supportedTypes.Add(GetType(DI4718DigitalIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)

                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "LSB  "
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = 40
                _thermocoupleIndex = 2
            End Sub
            ''' <summary>
            ''' Number reads _number, which is still 0, so the physical channel stays 0.
            ''' </summary>
            Public Sub New() ' default constructor for support of Database access module
                _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
                _supportedTypes.Add(GetType(DI4718DigitalIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)

                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "LSB  "
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = 40
                _thermocoupleIndex = 2
            End Sub
            ''' <summary>
            ''' Restores the fixed defaults. It leaves _number and the possible input range list as
            ''' they are.
            ''' </summary>
            Public Function Initialize() As Integer Implements IChannel.Initialize
                Dim retVal As Integer = 0

                Try

                    _iODirection = 0
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)

                    _changedFlag = True
                    _inputRange.Maximum = _possibleInputRanges(0).Maximum
                    _inputRange.Minimum = _possibleInputRanges(0).Minimum
                    _windowSlope = 1.0
                    _windowOffset = 0.0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                    _engineeringUnits = "LSB  "
                    _physicalChannel = Number
                    _mvFullScaleIndex = 0
                    _gainIndex = 0
                    _acquisitionMode = 40
                    _thermocoupleIndex = 2
                Catch ex As Exception
                    retVal = -1
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)

                End Try
                Return retVal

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
            ReadOnly Property Number() As Integer Implements IChannel.Number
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

            Public Property OversamplingMethod() As System.Collections.Generic.KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As System.Collections.Generic.KeyValuePair(Of Integer, String))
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
            ''' Writes are ignored, so Units always reads "LSB" followed by two spaces.
            ''' </summary>
            Public Property Units() As String Implements IChannel.Units
                Get
                    Return _units
                End Get
                Set(ByVal value As String)
                    'not allowed
                End Set
            End Property
            ReadOnly Property SupportedTypes() As List(Of Type) Implements IChannel.SupportedTypes
                Get

                    Return New List(Of Type)(_supportedTypes)
                End Get
            End Property
            Property Direction() As Integer Implements IDigital.Direction
                Get
                    Return _iODirection
                End Get
                Set(ByVal Value As Integer)
                    _iODirection = Value
                End Set
            End Property

            ReadOnly Property Available() As Integer Implements IIn.Available
                Get
                    Return _available
                End Get
            End Property


            ''' <summary>
            ''' Copies the bounds into the existing range object instead of replacing it.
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

            Property Ports() As Range(Of Integer) Implements IDigital.Ports
                Get
                    Return _ports
                End Get
                Set(ByVal value As Range(Of Integer))
                    _ports = value
                End Set
            End Property

            ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
                Get
                    Return _possibleInputRanges
                End Get
            End Property
            ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
                Get
                    Return _possibleOversamplingModes
                End Get
            End Property
            Public Property changedFlag() As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return _changedFlag
                End Get
                Set(ByVal value As Boolean)
                    _changedFlag = value
                End Set
            End Property

            ''' <summary>
            ''' Writes are ignored, keeping the code at 40.
            ''' </summary>
            Public Property acquisitionMode() As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return _acquisitionMode
                End Get
                Set(ByVal value As Byte)
                    ' no implementation allowed
                End Set
            End Property

            Public Property gGainIndex() As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    Return _gainIndex
                End Get
                Set(ByVal value As Byte)
                    ' A Byte always fits within &HFFFF, so the value is stored unchanged.
                    _gainIndex = value And &HFFFF
                End Set
            End Property


            ''' <summary>
            ''' Always reports 0. Writes are ignored, since only one input range exists.
            ''' </summary>
            Property InputRangeIndex() As Integer Implements IIn.InputRangeIndex
                Get
                    Return 0
                End Get
                Set(ByVal Value As Integer)
                End Set
            End Property


            ''' <summary>
            ''' Pads or cuts to exactly five characters, as the analog channel does.
            ''' </summary>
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
                        _engineeringUnits = value + Space(5 - value.Length)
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
                    _mvFullScaleIndex = value And &HFF
                End Set
            End Property

            Public Property physicalChannel() As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal value As Byte)
                    _physicalChannel = value And &HFF
                End Set
            End Property

            Public Property thermocoupleType() As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal value As Byte)
                    _thermocoupleIndex = value And &HFF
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
            ''' Both flags always report False. Writes are ignored.
            ''' </summary>
            Public Property useNewRangeFlag() As Boolean Implements IWelrovanChannel.useNewRangeFlag
                Get
                    Return False
                End Get
                Set(ByVal Value As Boolean)

                End Set
            End Property
            '  set result to false
            Public Property useNewGainFlag() As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    Return False
                End Get
                Set(ByVal Value As Boolean)

                End Set
            End Property
        End Class
#End Region
    End Class

End Namespace
