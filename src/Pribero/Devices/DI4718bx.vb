Imports System.Threading
Imports System.ComponentModel
Imports System.Management
Imports System.ServiceProcess
Imports LibUsbDotNet
Imports LibUsbDotNet.Main
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports WindowsApplication1.Pribero.Storage
Imports System.Text

Namespace Pribero.Devices
    ''' <summary>
    ''' Defines a class used to interface DAQ hardware.
    ''' </summary>
    Public Class DI4718bx
        Implements WindowsApplication1.Pribero.Devices.IDevice
        Implements WindowsApplication1.Pribero.Storage.IStorage
        Implements WindowsApplication1.Pribero.Trigger.ITrigger
        Implements WindowsApplication1.Pribero.Storage.ITimedStorage

        'My class constants
        Friend Const ModelName As String = "DI-4718BX"
        ''' <summary>
        ''' This is the counter clock in counts per second: 60 MHz. An interval in seconds times
        ''' this value gives clock counts, so 0.001 s is 60000 counts.
        ''' </summary>
        Friend Const BASE_CLOCK_FREQUENCY As Double = 30000000.0# * 2
        ''' <summary>
        ''' Upper end of the burst counter: 60e6 / 3000 = 20000 bursts per second. The search loops
        ''' in FindClosestInterval use the literal 3000, not this constant, so changing this value
        ''' alone does not move the search limit.
        ''' </summary>
        Friend Const MAX_BURST_COUNTER As Integer = 3000
        ''' <summary>
        ''' 60e6 / 375 = 160000, the burst rate that matches MAX_THROUGHPUT.
        ''' </summary>
        Friend Const MIN_BURST_COUNTER As Integer = 375
        ''' <summary>
        ''' Upper bound of the middle counter, dec. GetSampleInterval multiplies dec with the burst
        ''' divider and the averaging counter. The search skips any candidate whose rounded dec is
        ''' above 512.
        ''' </summary>
        Friend Const MAX_DEC_VALUE As Integer = 512
        ''' <summary>
        ''' A dec of 1 is the smallest the search accepts. A rounded dec below 1 is skipped as a
        ''' candidate rather than clamped.
        ''' </summary>
        Friend Const MIN_DEC_VALUE As Integer = 1
        ''' <summary>
        ''' Upper bound of the third counter, deca. With the other two maxima it gives 3000 * 512 *
        ''' 40000 = 61440000000 counts. That is the longest interval the search will try, 1024 s at
        ''' the 60 MHz clock.
        ''' </summary>
        Friend Const MAX_DECA_VALUE As Integer = 40000
        ''' <summary>
        ''' The search raises any computed lower deca bound below 1 up to 1, so deca stays at least
        ''' 1.
        ''' </summary>
        Friend Const MIN_DECA_VALUE As Integer = 1
        ''' <summary>
        ''' Total samples per second over all enabled channels. SetSampleInterval rejects both the
        ''' request and the counters it finds when they are above this figure. MaxThroughput reports
        ''' it while the frequency channel is off.
        ''' </summary>
        Friend Const MAX_THROUGHPUT As Double = 160000
        ''' <summary>
        ''' MaxThroughput reports this while the frequency channel, position 9 in _Channels, is
        ''' enabled. FindClosestInterval applies the same 40000 figure, through MAX_DECA_VALUE, as
        ''' its aggregate-rate limit in that case.
        ''' </summary>
        Friend Const MAX_THROUGHPUT_WITH_RATE As Double = 40000
        ''' <summary>
        ''' With a frequency channel, the burst counter is fixed at 3000, which is 60e6 / 3000 =
        ''' 20000 bursts per second.
        ''' </summary>
        Friend Const MIN_BURST_COUNTER_WITH_RATE As Integer = 3000
        ''' <summary>
        ''' Same value as MAX_DEC_VALUE. The DecimationFactor setter clamps to this constant, so the
        ''' two must agree if the setter and the search are to accept the same largest dec.
        ''' </summary>
        Friend Const _maxDecimationFactor As Integer = 512

        ''' <summary>
        ''' The hardware revisions are compared after parsing the revision text as hexadecimal, so
        ''' 255 is "FF" and 78 is "4E".
        ''' </summary>
        Friend Const HARDWARE_REV_STAND_ALONE_SUPPORTED As Integer = 255
        ''' <summary>
        ''' RecordOnPUSupported compares the cached revision against this value. With a two-digit
        ''' hexadecimal revision, only "FF" qualifies, the same as for stand-alone support.
        ''' </summary>
        Friend Const HARDWARE_REV_RECORD_ON_PU_SUPPORTED As Integer = 255

        ''' <summary>
        ''' EthernetSupported needs a hexadecimal revision of at least this value before it asks the
        ''' device anything. For example, "4D" parses as 77 and fails with no query sent, while "50"
        ''' parses as 80 and goes on to the "info E" check.
        ''' </summary>
        Friend Const HARDWARE_REV_ETHERNET_SUPPORTED As Integer = 78
        ''' <summary>
        ''' A Single 1.39 widens to about 1.3899999857 when compared with a Double. A firmware
        ''' revision of exactly "1.39" therefore passes, while "1.38" does not.
        ''' </summary>
        Friend Const FIRMWARE_REV_UTC_SUPPORTED As Single = 1.39
        ''' <summary>
        ''' Every connecting constructor fills this with 375 to 65535. The BurstRateDivider setter
        ''' silently drops any value outside it.
        ''' </summary>
        Friend _burstRateDividerRange As New Range(Of Integer)

        Dim _Description As String
        Dim _Running As Boolean

        ''' <summary>
        ''' Holds the link to the device. Queries pick their path with TypeOf, so a connection that
        ''' is neither LibUSBConnection nor UDPConnection gets empty answers from FirmwareRev,
        ''' HardwareRev and SendCommandWithEcho. It is Nothing after the parameterless constructor.
        ''' </summary>
        Public WithEvents _Connection As Connections.IConnection
        ''' <summary>
        ''' A UdpClient created with every instance and not bound to any port here. GetHardwareRev2
        ''' polls its Available count while waiting for a reply.
        ''' </summary>
        Public WithEvents _UDPListener As New System.Net.Sockets.UdpClient
        Friend _commandBuffer As Byte()

        Dim _acquiring As Boolean = False
        Private _DataBuffer As Short()
        Dim _asciData As String = ""

        ''' <summary>
        ''' Serial numbers of the device. The list constructor copies the entries in, and its first
        ''' entry is the one the USB connection is opened with.
        ''' </summary>
        Friend _serialNumber As List(Of String)
        Dim _dllName As String
        ''' <summary>
        ''' Device status as an Integer. GetSerialNumber stores DeviceStatus.Failure here when its
        ''' outer handler runs, and the UDP constructor resets it to 0.
        ''' </summary>
        Friend _status As Integer = 0
        Dim _ModelNumber As String = ModelName
        ''' <summary>
        ''' Cache for the device key. The Key property fills it from GetKey on the first read that
        ''' gets a non-empty answer.
        ''' </summary>
        Friend _key As String = ""

        ''' <summary>
        ''' Besides holding the analog channel numbers, the 0 to 7 range is the loop bound that
        ''' decides how many analog channel objects the constructors create.
        ''' </summary>
        Private _analogChannelsRange As New Range(Of Integer)
        Private _digitalChannelsRange As New Range(Of Integer)
        Private _rateChannelsRange As New Range(Of Integer)
        Private _counterChannelsRange As New Range(Of Integer)
        ''' <summary>
        ''' Written by the SampleInterval setter and by SetSampleInterval. The SampleInterval getter
        ''' never reads it and recomputes the interval from the three counters instead, so this
        ''' field can disagree with the reported interval.
        ''' </summary>
        Private _sampleInterval As Double = 0.001
        Private _decimationFactor As Integer = 1
        ''' <summary>
        ''' Burst rate divider in clock counts. The default of 60000 lies above the search's burst
        ''' counter limit of 3000 but inside the 375 to 65535 divider range. With decimation and
        ''' averaging at 1, it gives 60000 / 60e6 = 0.001 s, which matches the default
        ''' _sampleInterval.
        ''' </summary>
        Private _burstrateDivider As Integer = 60000
        ''' <summary>
        ''' Third factor of the interval. SetSampleInterval writes the deca it finds straight into
        ''' this field, so the field can hold up to 40000 even though the property caps at 32767.
        ''' </summary>
        Private _averagingCounter As Integer = 1
        ''' <summary>
        ''' Cap used only by the AveragingCounter setter. 32767 is the largest value a Short can
        ''' hold.
        ''' </summary>
        Private _maxAveragingCounter As Integer = 32767
        ''' <summary>
        ''' Cached hardware revision text, where an empty string means not read yet. HardwareRev
        ''' fills it. EthernetSupported and RecordOnPUSupported read the field directly, so they
        ''' depend on HardwareRev having been read first.
        ''' </summary>
        Private _HardwareRev As String = ""
        Private _StandaloneFlag As Boolean = False
        Private _connectionType As Type
        Private _ethernetSupportedFlag As Boolean = False
        ''' <summary>
        ''' Storage file format, which stays WHC until a caller changes it through FileFormat.
        ''' </summary>
        Dim _fileFormat As FileFormat = FileFormat.WHC
        Dim _fileSize As Int64 = 0
        Dim _recordingLength As Int64 = 0
        Dim _recordingMode As RecordingMode
        Dim _headerSize As Integer = 1536
        Dim _triggerChannel As Integer = 0
        Dim _triggerIndex As Integer = 0
        Dim _triggerHysteresis As Double = 0
        Dim _triggerLevel As Double = 0
        Dim _postTriggerLength As UInt32 = 0
        Dim _preTriggerLength As UInt32 = 0
        Dim _triggerReArm As Boolean = False
        Dim _TriggerSlope As Integer = 0
        Dim _triggerUnits As String = ""
        Dim _triggerEnabled As Integer = 0
        ''' <summary>
        ''' Each connecting constructor fills this from HYSTERESIS_VALUES in the dictionary's
        ''' enumeration order. It stays empty after the parameterless constructor.
        ''' </summary>
        Dim _possibleHysteresisValues As New List(Of Double)
        Dim _remoteStorageEnabled As Integer = 0
        Dim _remoteStorageLevel As Integer = 0
        ''' <summary>
        ''' Cached firmware revision as a decimal string such as "1.39". It stays empty until
        ''' FirmwareRev gets an answer it keeps.
        ''' </summary>
        Dim _firwareRev As String = ""
        Dim _viewerAvailable As Boolean = False
        Dim _sampleIntervalMode As Integer = 0
        Dim _recordOnPUSupportedFlag As Boolean = False

        ''' <summary>
        ''' A plain flag with a default of True. Nothing in this class asks the device for it.
        ''' </summary>
        Dim _syncSupportedFlag As Boolean = True
        ''' <summary>
        ''' The field initializers take the time of construction, and the connecting constructors
        ''' assign Now again.
        ''' </summary>
        Dim _startDateTime As DateTime = Now
        Dim _endDateTime As DateTime = Now
        Dim _dailyRecordFlag As Boolean = False
        Dim _timedStorageFlag As Boolean = False
        ''' <summary>
        ''' Written only by LocaltimeSupported, from the firmware revision. UTCSupportFlag reports
        ''' whatever the last such read left here.
        ''' </summary>
        Dim _UTCSupportFlag As Boolean = False
        Dim _UTCFlag As Boolean = True
        Dim _recordOnPowerUpFlag As Boolean = False
        ''' <summary>
        ''' Channel objects owned by this device, in a fixed order: 8 analog channels, then digital,
        ''' frequency and counter. The Channels property hands out copies of this list, but the
        ''' search and the throughput logic read it directly, by type and by position.
        ''' </summary>
        Dim _Channels As New List(Of Channels.IChannel)
        ''' <summary>
        ''' Maps hysteresis codes 0 to 15 to their values. Only the values are offered to callers,
        ''' through _possibleHysteresisValues.
        ''' </summary>
        Private HYSTERESIS_VALUES As New Dictionary(Of Integer, Integer) _
        From {{0, 0}, {1, 16}, {2, 32}, {3, 48}, {4, 64}, {5, 96},
        {6, 144}, {7, 208}, {8, 304}, {9, 448}, {10, 640}, {11, 928}, {12, 1344},
        {13, 1592}, {14, 2816}, {15, 4080}}

        ''' <summary>
        ''' Sets no connection, ranges, channels or hysteresis list. _Connection stays Nothing and
        ''' _Channels stays empty.
        ''' </summary>
        Public Sub New()

        End Sub

        'Constructor used to conect a USB device to the class
        Public Sub New(ByVal myUSBDevice As UsbRegistry, ByVal serialNumber As List(Of String))

            ' serialNumber must hold at least one entry. The first one opens the connection, and
            ' the whole list is copied so later changes to the caller's list do not reach this
            ' object.
            _Connection = New Connections.LibUSBConnection(myUSBDevice, serialNumber.Item(0))
            _Description = ""
            _Running = False
            _acquiring = False
            Dim i As Integer

            _serialNumber = New List(Of String)
            For Each s As String In serialNumber
                _serialNumber.Add(s)
            Next s

            _ModelNumber = ModelName
            ' The three connecting constructors assign the same channel and divider ranges. Only
            ' the UDP constructor also changes the model name and the starting sample interval.
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            _digitalChannelsRange = New Range(Of Integer)(0, 6)
            _rateChannelsRange = New Range(Of Integer)(1, 1)
            _counterChannelsRange = New Range(Of Integer)(1, 1)
            ' MIN_BURST_COUNTER (375) is the lowest divider that BurstRateDivider accepts. It is
            ' also the smallest burst counter that FindClosestInterval tries.
            _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
            ' Timed storage starts and ends at the time of construction, with both daily and timed
            ' recording off.
            _startDateTime = Now
            _endDateTime = Now
            _dailyRecordFlag = False
            _timedStorageFlag = False

            ' Channel i gets number i and physical channel i, so for the analog block each
            ' channel's number equals its position in _Channels.
            For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                Dim currentChannel As Channels.IChannel = New DI4718bxAnalogIn(i)
                _Channels.Add(currentChannel)
            Next

            ' After the For loop, i is one past the maximum, which is 8. The digital, frequency
            ' and counter channels are therefore numbered 8, 9 and 10, matching their positions in
            ' _Channels.
            Dim newchannel As Channels.IChannel = New DI4718bxDigitalIn(i)
            _Channels.Add(newchannel)
            i += 1
            newchannel = New DI4718bxFrequencyIn(i)
            _Channels.Add(newchannel)
            i += 1
            newchannel = New DI4718bxCounterIn(i)
            _Channels.Add(newchannel)

            ' The list is cleared first, so it holds exactly the 16 table values after
            ' construction.
            _possibleHysteresisValues.Clear()
            For Each KV As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(KV.Value)
            Next

        End Sub
        ''' <summary>
        ''' Single-serial overload. It performs the same setup as the list constructor, and its
        ''' serial list holds just the one string that also opens the USB connection.
        ''' </summary>
        Public Sub New(ByVal myUSBDevice As UsbRegistry, ByVal serialNumber As String)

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
            _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
            _startDateTime = Now
            _endDateTime = Now
            _dailyRecordFlag = False
            _timedStorageFlag = False

            ' i is declared before the loop so that its value after the loop, 8, can number the
            ' next three channels, just as in the list overload.
            Dim i As Integer
            For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum

                Dim currentChannel As Channels.IChannel = New DI4718bxAnalogIn(i)
                _Channels.Add(currentChannel)

            Next

            Dim newchannel As Channels.IChannel = New DI4718bxDigitalIn(i)
            _Channels.Add(newchannel)
            i += 1
            newchannel = New DI4718bxFrequencyIn(i)
            _Channels.Add(newchannel)
            i += 1
            newchannel = New DI4718bxCounterIn(i)
            _Channels.Add(newchannel)

            _possibleHysteresisValues.Clear()
            For Each KV As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(KV.Value)
            Next

        End Sub
        'Constructor used to connect a UDP device to the class
        Public Sub New(ByVal myConnection As Connections.UDPConnection)
            ' Any exception is swallowed. The object can be left with only the fields assigned
            ' before the failure and with fewer than 11 channels.
            Try
                Dim newchannel As Channels.IChannel
                Dim i As Integer
                _Connection = myConnection
                _Description = ""
                _Running = False
                _acquiring = False

                ' For devices built from a UDP connection, ModelNumber reports this Ethernet model
                ' name instead of ModelName.
                _ModelNumber = "DI-4718BXE"
                _serialNumber = New List(Of String)
                ' The serial number comes from the connection's own _SerialNumber field rather
                ' than from an argument, so the connection must carry it before this constructor
                ' runs.
                _serialNumber.Add(myConnection._SerialNumber)
                ' The Ethernet variant starts at 0.01 s. SampleInterval still reports the value
                ' derived from the counters.
                _sampleInterval = 0.01
                _analogChannelsRange = New Range(Of Integer)(0, 7)
                _digitalChannelsRange = New Range(Of Integer)(0, 6)
                _rateChannelsRange = New Range(Of Integer)(1, 1)
                _counterChannelsRange = New Range(Of Integer)(1, 1)
                _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
                ' Only this constructor resets _status. The USB constructors keep the field's
                ' initial value of 0.
                _status = 0
                _startDateTime = Now
                _endDateTime = Now
                _dailyRecordFlag = False
                _timedStorageFlag = False

                For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum

                    newchannel = New DI4718bxAnalogIn(i)
                    _Channels.Add(newchannel)

                Next

                newchannel = New DI4718bxDigitalIn(i)
                _Channels.Add(newchannel)
                i += 1
                newchannel = New DI4718bxFrequencyIn(i)
                _Channels.Add(newchannel)
                i += 1
                newchannel = New DI4718bxCounterIn(i)
                _Channels.Add(newchannel)

                _possibleHysteresisValues.Clear()
                For Each KV As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
                    _possibleHysteresisValues.Add(KV.Value)
                Next

            Catch ex As Exception
                Dim m As String = ex.Message
            End Try
        End Sub

        'My class properties
        Public Property Connection As Connections.IConnection Implements Devices.IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(ByVal value As Connections.IConnection)
                _Connection = value
            End Set
        End Property
        Private ReadOnly Property sampleIntervalMode As Integer Implements IDevice.sampleIntervalMode
            Get
                Return _sampleIntervalMode
            End Get
        End Property

        Public Property SampleInterval As Double Implements Devices.IDevice.SampleInterval
            Get
                ' Always derived from the three counters, so it reflects the last successful
                ' SetSampleInterval or counter change.
                Return GetSampleInterval()
            End Get

            Set(ByVal value As Double)
                ' This only stores the value in _sampleInterval. The getter does not read that
                ' field, and the counters are left unchanged.
                _sampleInterval = value
            End Set
        End Property
        ''' <summary>
        ''' GetSampleIntervalRange builds a fresh range on every read. The bounds are fixed and take
        ''' no account of enabled channels or storage mode, so SetSampleInterval can still lengthen
        ''' or reject a value that lies inside them.
        ''' </summary>
        Public ReadOnly Property SampleIntervalRange As Range(Of Double) Implements IDevice.SampleIntervalRange
            Get
                Return GetSampleIntervalRange()
            End Get
        End Property


        ''' <summary>
        ''' Middle factor of the interval computed by GetSampleInterval. SetSampleInterval writes
        ''' the field directly and bypasses this setter and its cap.
        ''' </summary>
        Public Property DecimationFactor As Integer Implements Devices.IDevice.DecimationFactor
            Get
                Return _decimationFactor
            End Get
            Set(ByVal value As Integer)
                ' Only the upper bound of 512 is enforced here. Values of zero or below are stored
                ' as given.
                If value > _maxDecimationFactor Then
                    _decimationFactor = _maxDecimationFactor
                Else
                    _decimationFactor = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Third factor of the interval computed by GetSampleInterval. Changing it changes the
        ''' SampleInterval reading immediately.
        ''' </summary>
        Public Property AveragingCounter As Integer Implements Devices.IDevice.AveragingCounter
            Get
                Return _averagingCounter
            End Get
            Set(ByVal value As Integer)
                ' Values above 32767 are capped. SetSampleInterval writes the field directly and
                ' can store larger values.
                If value <= _maxAveragingCounter Then
                    _averagingCounter = value
                Else
                    _averagingCounter = _maxAveragingCounter
                End If
            End Set
        End Property
        ''' <summary>
        ''' First factor of the interval, and not part of IDevice. A change made here shows in the
        ''' next SampleInterval reading, because that getter multiplies the three counters each
        ''' time.
        ''' </summary>
        Public Property BurstRateDivider As Integer
            Get
                Return _burstrateDivider
            End Get
            Set(ByVal value As Integer)

                ' Values outside 375 to 65535 are ignored silently and the previous divider is
                ' kept.
                If _burstRateDividerRange.ContainsValue(value) Then
                    _burstrateDivider = value
                End If
            End Set
        End Property

        Public ReadOnly Property IsRunning As Boolean Implements Devices.IDevice.IsRunning
            Get
            End Get
        End Property
        Public ReadOnly Property StandaloneSupported As Boolean Implements Devices.IDevice.StandaloneSupported
            Get

                ' The revision string is parsed as hexadecimal, so "4E" is 78. With a two-digit
                ' revision, the 255 threshold is reached only by "FF". An empty revision parses as
                ' 0. This property reads HardwareRev, which queries the device if needed.
                If Val("&H" & HardwareRev) >= HARDWARE_REV_STAND_ALONE_SUPPORTED Then
                    _StandaloneFlag = True
                Else
                    _StandaloneFlag = False
                End If
                Return _StandaloneFlag
            End Get
        End Property
        Public ReadOnly Property EthernetSupported As Boolean Implements Devices.IDevice.EthernetSupported
            Get
                ' Set only when the USB session was already open, so the query closes only a
                ' session it opened itself.
                Dim wasConnectedFlag As Boolean = False
                ' This reads the _HardwareRev field and not the HardwareRev property. It stays
                ' False until HardwareRev has been read once and cached a value.
                If Val("&H" & _HardwareRev) >= HARDWARE_REV_ETHERNET_SUPPORTED Then
                    ' This is an exact type match. Any other connection type, including a subclass
                    ' of UDPConnection, is cast to LibUSBConnection below.
                    If _Connection.GetType Is GetType(Connections.UDPConnection) Then
                        _ethernetSupportedFlag = True
                    Else
                        ' The USB session is opened only for this query and closed again
                        ' afterwards. A caller's already open session is left open.
                        If Not DirectCast(_Connection, Connections.LibUSBConnection).IsConnected Then
                            DirectCast(_Connection, Connections.LibUSBConnection).Connect()
                        Else
                            wasConnectedFlag = True
                        End If
                        ' The request asks for one character of reply within 200 ms.
                        Dim info As String = "info E"
                        ' SendCommandWithEcho chooses its path with TypeOf on this same connection
                        ' and returns an empty string on any error. The test below treats an empty
                        ' reply as no Ethernet support.
                        Dim response As String = SendCommandWithEcho(info, 1, 200)
                        ' A "1" anywhere in the reply counts as Ethernet support. An empty reply
                        ' counts as no support.
                        If response.Contains("1") Then
                            _ethernetSupportedFlag = True
                        Else
                            _ethernetSupportedFlag = False
                        End If
                        If Not wasConnectedFlag Then
                            DirectCast(_Connection, Connections.LibUSBConnection).Disconnect()
                        End If
                    End If


                Else
                    _ethernetSupportedFlag = False
                End If
                Return _ethernetSupportedFlag
            End Get
        End Property
        ''' <summary>
        ''' A plain settable flag outside IDevice. It defaults to True and is not checked against
        ''' the device anywhere in this class.
        ''' </summary>
        Public Property SyncSupported As Boolean
            Get
                Return _syncSupportedFlag
            End Get
            Set(value As Boolean)
                _syncSupportedFlag = value
            End Set
        End Property

        Public ReadOnly Property RecordOnPUSupported As Boolean Implements Devices.IDevice.RecordOnPUSupported
            Get
                ' This also reads the cached field, so it is False until HardwareRev has been
                ' read. The threshold of 255 needs "FF" from a two-digit revision.
                If Val("&H" & _HardwareRev) >= HARDWARE_REV_RECORD_ON_PU_SUPPORTED Then
                    _recordOnPUSupportedFlag = True
                Else
                    _recordOnPUSupportedFlag = False
                End If
                Return _recordOnPUSupportedFlag

            End Get
        End Property
        Public Property SerialNumber As List(Of String) Implements Devices.IDevice.SerialNumber
            Get
                Return _serialNumber
            End Get
            Set(ByVal value As List(Of String))
                ' The caller's list is stored by reference, not copied as in the constructors.
                _serialNumber = value
            End Set
        End Property
        ''' <summary>
        ''' Holds a DeviceStatus value stored as an Integer. Any value is accepted here.
        ''' </summary>
        Public Property Status As Integer Implements Devices.IDevice.Status
            Get
                Return _status
            End Get
            Set(ByVal value As Integer)
                _status = value
            End Set
        End Property
        Public ReadOnly Property Key As String Implements Devices.IDevice.Key
            Get
                ' An empty string means not yet read. A failed query returns "", so the next read
                ' asks the device again.
                If _key = "" Then
                    _key = GetKey()
                End If
                Return _key
            End Get
        End Property
        ''' <summary>
        ''' The constant 60 MHz clock, the same figure that GetSampleInterval and every interval
        ''' search divide by.
        ''' </summary>
        Public ReadOnly Property BaseClockFrequency As Double Implements Devices.IDevice.BaseClockFrequency
            Get
                Return BASE_CLOCK_FREQUENCY
            End Get
        End Property

        'Returns the model name
        Public ReadOnly Property ModelNumber As String Implements Devices.IDevice.ModelNumber
            Get
                ' Holds ModelName for devices from the USB constructors and "DI-4718BXE" for
                ' devices from the UDP constructor.
                Return _ModelNumber
            End Get
        End Property


        ''' <summary>
        ''' Returns the DI-4718BX firmware revision. If the value has not been previously laoded the device is queried for 
        ''' the firmware revision.
        ''' </summary>
        ''' <value></value>
        Public Property FirmwareRev As String Implements Devices.IDevice.FirmwareRev
            Get
                Dim maxAttempts As Integer = 3

                ' The revision is cached after the first non-empty answer. A "timeout" text from
                ' USB is cleared so the next read retries.
                If _firwareRev = "" Then
                    ' The USB overload returns the converted revision, or "timeout", or an empty
                    ' string. Only the first of these is kept in the cache.
                    If TypeOf _Connection Is Connections.LibUSBConnection Then
                        _firwareRev = GetFirmwareRev(DirectCast(_Connection, Connections.LibUSBConnection))
                        If _firwareRev = "timeout" Then
                            _firwareRev = ""
                        End If
                    Else
                        If TypeOf _Connection Is Connections.UDPConnection Then
                            ' The UDP overload converts even an empty reply into "0.00". That text
                            ' is non-empty, so it is cached and the device is not asked again.
                            _firwareRev = GetFirmwareRev(DirectCast(_Connection, Connections.UDPConnection))
                        End If
                    End If
                End If
                Return _firwareRev
            End Get
            Set(value As String)

            End Set
        End Property
        ''' <summary>
        ''' Returns the DI-4718BX hardware revision. If the value has not been previously laoded the device is queried for 
        ''' the hardware revision.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property HardwareRev As String Implements Devices.IDevice.HardwareRev

            Get
                Dim maxAttempts As Integer = 3

                ' Cached like FirmwareRev. On USB a "timeout" answer is cleared, but any other
                ' non-empty text is kept.
                If _HardwareRev = "" Then
                    If TypeOf _Connection Is Connections.LibUSBConnection Then
                        _HardwareRev = GetHardwareRev(DirectCast(_Connection, Connections.LibUSBConnection))
                        If _HardwareRev = "timeout" Then
                            _HardwareRev = ""
                        End If
                    Else
                        If TypeOf _Connection Is Connections.UDPConnection Then
                            ' The UDP overload returns an empty string on failure, so the next
                            ' read of HardwareRev queries the device again.
                            _HardwareRev = GetHardwareRev(DirectCast(_Connection, Connections.UDPConnection))
                        End If
                    End If
                End If
                Return _HardwareRev
            End Get
        End Property

        Public ReadOnly Property Channels As List(Of Channels.IChannel) Implements Devices.IDevice.Channels
            Get
                ' A new list is returned, so adding or removing entries does not change the
                ' device. The channel objects are shared, so changing their settings does.
                Dim myNewList As New List(Of Channels.IChannel)(_Channels)
                Return myNewList
            End Get
        End Property


        Public Property FileFormat As FileFormat Implements Storage.IStorage.FileFormat
            Get
                Return _fileFormat
            End Get
            Set(value As FileFormat)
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

        ''' <summary>
        ''' The backing field is an Integer, so HeaderSize reads back as a widened Integer even
        ''' though the property type is Long.
        ''' </summary>
        Public Property HeaderSize As Long Implements Storage.IStorage.HeaderSize
            Get
                Return _headerSize
            End Get
            Set(value As Long)
                ' CInt throws OverflowException for values beyond the Integer range.
                _headerSize = CInt(value)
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

        Public Property RecordingMode As RecordingMode Implements Storage.IStorage.RecordingMode
            Get
                Return _recordingMode
            End Get
            Set(value As RecordingMode)
                _recordingMode = value
            End Set
        End Property

        ''' <summary>
        ''' Trigger enable is an Integer rather than a Boolean, and any value is stored without
        ''' checking.
        ''' </summary>
        Public Property Enabled As Integer Implements Trigger.ITrigger.Enabled
            Get
                Return _triggerEnabled
            End Get
            Set(value As Integer)
                _triggerEnabled = value
            End Set
        End Property

        ''' <summary>
        ''' Stored separately from ChannelIndex. This class never relates the two values or checks
        ''' either one against _Channels.
        ''' </summary>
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

        ''' <summary>
        ''' Not checked against PossibleHysteresisValues, so any Double is kept as given.
        ''' </summary>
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

        ''' <summary>
        ''' The lengths are UInt32, so negative values cannot be stored. No upper bound is applied.
        ''' </summary>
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

        ''' <summary>
        ''' The slope is a plain Integer with no range check.
        ''' </summary>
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
                ' The internal list is returned, so changes made by a caller persist in this
                ' object.
                Return _possibleHysteresisValues
            End Get
        End Property
        ''' <summary>
        ''' Remote storage settings are held as Integers and stored without checks.
        ''' </summary>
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
        ''' <summary>
        ''' The property name matches the IStorage member it implements.
        ''' </summary>
        Public Property VeiwerAvailable As Boolean Implements Storage.IStorage.VeiwerAvailable
            Get
                Return _viewerAvailable
            End Get
            Set(value As Boolean)
                _viewerAvailable = value
            End Set
        End Property

        ''' <summary>
        ''' The value is read through the Channels property, which copies the channel list on every
        ''' call.
        ''' </summary>
        Public ReadOnly Property MaxThroughput As Double Implements Storage.IStorage.MaxThroughput
            Get
                ' Index 9 is the frequency channel because every constructor adds 8 analog
                ' channels (0 to 7), then digital (8), frequency (9) and counter (10). Reordering
                ' those additions changes which channel sets the throughput limit. With the
                ' parameterless constructor the list is empty and this index does not exist.
                If Channels(9).Enabled Then
                    Return MAX_THROUGHPUT_WITH_RATE
                Else
                    Return MAX_THROUGHPUT
                End If

            End Get
        End Property

        ''' <summary>
        ''' Both times are plain values that the connecting constructors set to the construction
        ''' time. Nothing here requires the end time to follow the start time.
        ''' </summary>
        Public Property StartDateTime As Date Implements Storage.ITimedStorage.StartDateTime
            Get
                Return _startDateTime
            End Get
            Set(value As Date)
                _startDateTime = value
            End Set
        End Property

        Public Property endDateTime As Date Implements Storage.ITimedStorage.endDateTime
            Get
                Return _endDateTime
            End Get
            Set(value As Date)
                _endDateTime = value
            End Set
        End Property

        ''' <summary>
        ''' The daily and timed recording flags are stored as given, and this class does not link
        ''' them to each other.
        ''' </summary>
        Public Property DailyRecordFlag As Boolean Implements Storage.ITimedStorage.DailyRecordFlag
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
        ''' <summary>
        ''' Defaults to True even while UTCSupportFlag is False. The two flags are not tied together
        ''' here.
        ''' </summary>
        Public Property UTCFlag As Boolean Implements ITimedStorage.UTCFlag
            Get
                Return _UTCFlag
            End Get
            Set(value As Boolean)
                _UTCFlag = value
            End Set
        End Property
        Public ReadOnly Property UTCSupportFlag As Boolean Implements ITimedStorage.UTCSupportFlag
            Get
                ' This stays False until LocaltimeSupported has been read at least once.
                Return _UTCSupportFlag
            End Get
        End Property
        ''' <summary>
        ''' Stored as given, regardless of what RecordOnPUSupported reports.
        ''' </summary>
        Public Property RecordOnPowerUp As Boolean Implements IStorage.RecordOnPowerUp
            Get
                Return _recordOnPowerUpFlag
            End Get
            Set(value As Boolean)
                _recordOnPowerUpFlag = value
            End Set
        End Property
        Public ReadOnly Property LocaltimeSupported As Boolean Implements IStorage.LocaltimeSupported
            Get

                ' Reading this property queries FirmwareRev on first use and updates
                ' _UTCSupportFlag as a side effect.
                Dim rev As String = FirmwareRev
                ' AndAlso keeps CDbl from ever seeing an empty revision. A non-empty revision that
                ' CDbl cannot parse throws out of this getter, because nothing here catches the
                ' exception.
                If rev <> "" AndAlso CDbl(rev) >= FIRMWARE_REV_UTC_SUPPORTED Then
                    _UTCSupportFlag = True
                Else
                    _UTCSupportFlag = False
                End If
                Return _UTCSupportFlag

            End Get
        End Property

        ' Purpose :  Gets the serial number from the DI-4718BX device.
        ' Args    :  None
        ' Rets    :  The serial number
        Private Function GetSerialNumber() As String

            Dim command As String = ""
            Dim serialNum As String = ""
            Try
                ' The query sends "info 6" over the UDP connection, blocks for one second, then
                ' reads up to 16 bytes back into the same buffer.
                command = "info 6"

                Dim cmdBuff As Byte() = System.Text.Encoding.ASCII.GetBytes(command)

                Try
                    ' On a connection that is not a UDPConnection, this cast throws. The inner
                    ' handler logs it, the cast before Disconnect throws again, and the outer
                    ' handler then sets _status to Failure and returns the empty serial number.
                    DirectCast(_Connection, Connections.UDPConnection).Connect()
                    DirectCast(_Connection, Connections.UDPConnection).Write(cmdBuff, 0, Len(command))
                    Thread.Sleep(1000)
                    DirectCast(_Connection, Connections.UDPConnection).Read(cmdBuff, 0, 16)
                    If Not Len(command) < 12 Then
                        Try
                            Dim myIdx As Integer = command.IndexOf("info 6")
                            command = command.Substring(myIdx + 2, 8)
                        Catch ex As Exception
                            command = ""
                        End Try

                    Else
                        command = ""
                    End If
                    serialNum = command

                Catch ex As Exception
                    logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                ' This disconnects even when the connection was already open before the call.
                DirectCast(_Connection, Connections.UDPConnection).Disconnect()
                Return serialNum
            Catch ex As Exception
                _status = DeviceStatus.Failure
                Return serialNum
            End Try

        End Function

        ''' <summary>
        ''' Routes the command to the overload for the actual connection type. Any other connection
        ''' type, or an exception, yields an empty string. Exceptions are logged, not rethrown.
        ''' </summary>
        Public Function SendCommandWithEcho(ByVal command As String, _
                               ByVal returnLength As Integer, _
                               ByVal timeout As Integer) As String Implements IDevice.SendCommandWithEcho
            Dim total As String = ""
            Try
                ' TypeOf also matches subclasses, and UDP is tested first, so a subclass of
                ' UDPConnection takes the UDP path.
                If TypeOf _Connection Is Connections.UDPConnection Then
                    total = SendCommandEcho(DirectCast(_Connection, Connections.UDPConnection), command, returnLength, timeout)
                Else
                    If TypeOf _Connection Is Connections.LibUSBConnection Then
                        total = SendCommandEcho(DirectCast(_Connection, Connections.LibUSBConnection), command, returnLength, timeout)

                    End If
                End If

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return total
        End Function

        ''' <summary>
        ''' Direct USB echo query. It writes the command on _Connection and reads back the echo and
        ''' the reply in one read of up to 513 bytes. It returns the text after the echoed command
        ''' and one separator, or an empty string when the session is closed, the read is short, or
        ''' the echo is missing.
        ''' </summary>
        Private Function SendCommandWithEcho1(ByVal myConnection As Connections.LibUSBConnection, ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String
            Dim result As String = ""
            Dim readBuff(512) As Byte
            Dim bytesAvailable As Integer
            Dim asciReturn As String = ""
            Dim asciCommand As String = command
            ' The expected byte count is the echo plus the reply, so "info 3" with 2 reply
            ' characters expects 8 bytes.
            Dim totalReturnLength As Integer = command.Length + returnLength
            Dim cmdBuff As Byte() = System.Text.Encoding.ASCII.GetBytes(asciCommand)

            Try
                ' Nothing is sent while the session is closed, so callers must open it first.
                If DirectCast(_Connection, Connections.LibUSBConnection).IsConnected Then
                    DirectCast(_Connection, Connections.LibUSBConnection).Write(cmdBuff, 0, Len(asciCommand))
                    bytesAvailable = DirectCast(_Connection, Connections.LibUSBConnection).Read(readBuff, 0, totalReturnLength)
                    asciReturn = System.Text.Encoding.ASCII.GetString(readBuff, 0, bytesAvailable)
                    If Not Len(asciReturn) < totalReturnLength Then

                        ' When "info 3 4E" arrives with the echo at position 0, myIdx is 0 + 6 + 1
                        ' = 7, the first reply character.
                        Dim myIdx As Integer = asciReturn.IndexOf(asciCommand) + asciCommand.Length + 1
                        If myIdx > 0 Then
                            ' The substring length becomes everything after the separator, so
                            ' trailing characters stay in the result. For "info 3 4E" followed by
                            ' a carriage return, the length is 3.
                            totalReturnLength = asciReturn.Length - myIdx
                        End If
                        If asciReturn.IndexOf(asciCommand) >= 0 Then result = asciReturn.Substring(myIdx, totalReturnLength) Else result = ""

                    Else
                        result = ""
                    End If
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim m As String = ex.Message
            End Try
            Return result
        End Function
        ''' <summary>
        ''' Asks for the hardware revision with "info 3", expecting 2 characters within 100 ms. It
        ''' works on _Connection, and the argument only selects this overload.
        ''' </summary>
        Private Function GetHardwareRev(ByVal myConnection As Connections.LibUSBConnection) As String
            Dim readBuff(512) As Byte
            Dim command As String = "info 3"
            Dim bytesAvailable As Integer
            Dim cmdBuff As Byte() = System.Text.Encoding.ASCII.GetBytes(command)
            Dim wasConnectedFlag As Boolean = False

            Try
                ' The session is opened only if needed, and wasConnectedFlag records whether it
                ' was open already.
                If Not DirectCast(_Connection, Connections.LibUSBConnection).IsConnected Then
                    DirectCast(_Connection, Connections.LibUSBConnection).Connect()
                Else
                    wasConnectedFlag = True

                End If
                command = SendCommandWithEcho(command, 2, 100)
                command = command.Trim
                ' NUL and CR characters are stripped so the cached revision holds only the reply
                ' text that Val parses as hexadecimal.
                command = command.Replace(vbNullChar, "")
                command = command.Replace(vbCr, "")
                ' Every read is logged, including one that produced an empty result.
                logText = "hardware revision: " & command
                SaveToLogFile(logFileName, logText)

                ' The connection is closed only if this call opened it.
                If Not wasConnectedFlag Then
                    DirectCast(_Connection, Connections.LibUSBConnection).Disconnect()
                End If

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                command = ""
            End Try

            Return command


        End Function

        ''' <summary>
        ''' Direct form of the USB revision query. It writes "info 3", reads up to 12 bytes in one
        ''' call, and takes the 2 characters found 7 past the echo. A reply shorter than 9
        ''' characters gives an empty string.
        ''' </summary>
        Private Function GetHardwareRev3(ByVal myConnection As Connections.LibUSBConnection) As String
            Dim readBuff(512) As Byte
            Dim command As String = "info 3"
            Dim bytesAvailable As Integer
            Dim cmdBuff As Byte() = System.Text.Encoding.ASCII.GetBytes(command)
            Dim wasConnectedFlag As Boolean = False

            Try
                If Not DirectCast(_Connection, Connections.LibUSBConnection).IsConnected Then
                    DirectCast(_Connection, Connections.LibUSBConnection).Connect()
                Else
                    wasConnectedFlag = True

                End If
                DirectCast(_Connection, Connections.LibUSBConnection).Write(cmdBuff, 0, Len(command))
                bytesAvailable = DirectCast(_Connection, Connections.LibUSBConnection).Read(readBuff, 0, 12)
                command = System.Text.Encoding.ASCII.GetString(readBuff, 0, bytesAvailable)
                If Not Len(command) < 9 Then
                    Try
                        Dim myIdx As Integer = command.IndexOf("info 3")
                        ' For "info 3 4E", the echo sits at position 0, so characters 7 and 8 give
                        ' "4E".
                        command = command.Substring(myIdx + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        command = ""
                    End Try

                Else
                    command = ""
                End If
                If Not wasConnectedFlag Then
                    DirectCast(_Connection, Connections.LibUSBConnection).Disconnect()
                End If

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                command = ""
            End Try

            Return command


        End Function
        ''' <summary>
        ''' Reads the hardware revision over UDP. If the socket is closed, it first connects to
        ''' device port 51235 and announces its own local port. It then waits up to 200 ms for each
        ''' of two replies and returns the 2 characters after "info 3 ".
        ''' </summary>
        Private Function GetHardwareRev(ByVal myConnection As Connections.UDPConnection) As String

            Dim readBuff(512) As Byte
            Dim command As String = "info 3"
            Dim bytesAvailable As Integer
            Dim cmdBuff As Byte() = System.Text.Encoding.ASCII.GetBytes(command)
            Dim wasConnectedFlag As Boolean = False
            ' This endpoint is replaced by the socket's bound endpoint once this call connects.
            Dim myLocalIPEndPoint As New System.Net.IPEndPoint(IPAddress.Any, 0)
            Dim receivedData(512) As Byte
            Dim numBytes As Integer
            Dim timeout As Integer

            Try
                ' wasConnectedFlag stays False when this call opens the socket, so only in that
                ' case is the socket closed at the end.
                If Not myConnection.IsConnected Then
                    wasConnectedFlag = False
                    ' The port is set only when connecting here. An open connection keeps whatever
                    ' port it already has.
                    myConnection.Port = 51235
                    myConnection.Connect()

                    ' The bound local endpoint is read as an IPEndPoint to get the local port that
                    ' the device should answer to.
                    myLocalIPEndPoint = DirectCast(myConnection._UDPSocket.Client.LocalEndPoint, IPEndPoint)
                    ' The local port is known only after Connect has bound the socket, so this
                    ' message must follow it.
                    command = "port " & myLocalIPEndPoint.Port.ToString()
                    cmdBuff = System.Text.Encoding.ASCII.GetBytes(command)
                    myConnection.Write(cmdBuff, 0, Len(command))

                Else
                    wasConnectedFlag = True

                End If
                ' Each wait allows 200 ms, measured by a Stopwatch.
                timeout = 200
                Dim stopWatch As New Stopwatch
                stopWatch.Restart()
                ' cmdBuff still holds "port ..." when the socket was just connected, or "info 3"
                ' when it was already open. In that second case, "info 3" is sent twice in total.
                DirectCast(_Connection, Connections.UDPConnection).Write(cmdBuff, 0, Len(command))

                ' This is a busy poll. Replies shorter than 9 bytes are not read, and setting
                ' timeout to 0 ends the loop after the first read.
                While stopWatch.ElapsedMilliseconds < timeout
                    ' Available is the number of bytes waiting on the connection. It is polled in
                    ' a tight loop with no sleep between checks.
                    numBytes = (DirectCast(_Connection, Connections.UDPConnection).Available)
                    If Not numBytes < 9 Then
                        bytesAvailable = _
                            DirectCast(_Connection, Connections.UDPConnection).Read(receivedData, _
                                             0, numBytes)
                        ' The whole 513-byte buffer is decoded, so once anything is read the
                        ' string is 513 characters long, including trailing NULs. If nothing
                        ' arrived, command still holds the 6-character request.
                        command = System.Text.Encoding.ASCII.GetString(receivedData)
                        timeout = 0
                    End If
                End While

                ' The answer to the command sent above is discarded. This second request is the
                ' one parsed below.
                command = "info 3"
                cmdBuff = System.Text.Encoding.ASCII.GetBytes(command)
                myConnection.Write(cmdBuff, 0, Len(command))
                ' The timeout is reset here because the first loop sets it to 0 as soon as it
                ' reads a reply.
                timeout = 200
                stopWatch.Restart()
                While stopWatch.ElapsedMilliseconds < timeout
                    numBytes = (DirectCast(_Connection, Connections.UDPConnection).Available)
                    If Not numBytes < 9 Then
                        bytesAvailable = _
                            DirectCast(_Connection, Connections.UDPConnection).Read(receivedData, _
                                             0, numBytes)
                        command = System.Text.Encoding.ASCII.GetString(receivedData)
                        timeout = 0
                    End If
                End While

                ' Fewer than 9 characters means no reply was read, and an empty revision is
                ' returned.
                If Not Len(command) < 9 Then
                    Try
                        Dim myIdx As Integer = command.IndexOf("info 3")
                        ' An offset of 7 skips "info 3" and one separator character. The revision
                        ' is the next 2 characters.
                        command = command.Substring(myIdx + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        command = ""
                    End Try
                Else
                    command = ""
                End If
                ' The socket is closed only when this call opened it, so a caller's open session
                ' keeps its port.
                If Not wasConnectedFlag Then myConnection.Disconnect()

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                ' On failure this overload returns an empty string, so the next read queries
                ' the device again.
                command = ""
            End Try
            Return command
        End Function
        ''' <summary>
        ''' UDP revision query using the same two-request pattern as GetHardwareRev. It differs in
        ''' three ways: the first wait counts bytes on _UDPListener, an exception returns the
        ''' exception's message instead of an empty string, and the socket is left open in every
        ''' case.
        ''' </summary>
        Private Function GetHardwareRev2(ByVal myConnection As Connections.UDPConnection) As String

            Dim readBuff(512) As Byte
            Dim command As String = "info 3"
            Dim bytesAvailable As Integer
            Dim cmdBuff As Byte() = System.Text.Encoding.ASCII.GetBytes(command)
            Dim wasConnectedFlag As Boolean = False
            Dim myLocalIPEndPoint As New System.Net.IPEndPoint(IPAddress.Any, 0)
            Dim receivedData(512) As Byte
            Dim numBytes As Integer
            Dim timeout As Integer

            Try
                If Not myConnection.IsConnected Then
                    wasConnectedFlag = False
                    myConnection.Port = 51235
                    myConnection.Connect()

                    myLocalIPEndPoint = DirectCast(myConnection._UDPSocket.Client.LocalEndPoint, IPEndPoint)
                    command = "port " & myLocalIPEndPoint.Port.ToString()
                    cmdBuff = System.Text.Encoding.ASCII.GetBytes(command)
                    myConnection.Write(cmdBuff, 0, Len(command))

                Else
                    wasConnectedFlag = True

                End If
                timeout = 200
                Dim stopWatch As New Stopwatch
                stopWatch.Restart()
                DirectCast(_Connection, Connections.UDPConnection).Write(cmdBuff, 0, Len(command))

                While stopWatch.ElapsedMilliseconds < timeout
                    numBytes = (_UDPListener.Available)
                    If Not numBytes < 9 Then
                        bytesAvailable = _
                            DirectCast(_Connection, Connections.UDPConnection).Read(receivedData, _
                                             0, numBytes)
                        command = System.Text.Encoding.ASCII.GetString(receivedData)
                        timeout = 0
                    End If
                End While

                command = "info 3"
                cmdBuff = System.Text.Encoding.ASCII.GetBytes(command)
                myConnection.Write(cmdBuff, 0, Len(command))
                stopWatch.Restart()
                While stopWatch.ElapsedMilliseconds < timeout
                    numBytes = (DirectCast(_Connection, Connections.UDPConnection).Available)
                    If Not numBytes < 9 Then
                        bytesAvailable = _
                            DirectCast(_Connection, Connections.UDPConnection).Read(receivedData, _
                                             0, numBytes)
                        command = System.Text.Encoding.ASCII.GetString(receivedData)
                        timeout = 0
                    End If
                End While

                If Not Len(command) < 9 Then
                    Try
                        Dim myIdx As Integer = command.IndexOf("info 3")
                        command = command.Substring(myIdx + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        command = ""
                    End Try
                Else
                    command = ""
                End If

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                command = ex.Message
            End Try
            Return command
        End Function

        ''' <summary>
        ''' Reads the firmware revision with "info 2", expecting 2 characters within 200 ms. The
        ''' result is converted to a decimal string such as "1.39", or "" on an exception. The
        ''' connection is closed afterwards only if this call opened it.
        ''' </summary>
        Private Function GetFirmwareRev(ByVal myConnection As Connections.UDPConnection) As String
            Dim readBuff(512) As Byte
            Dim command As String = "info 2"
            Dim bytesAvailable As Integer
            Dim cmdBuff As Byte() = System.Text.Encoding.ASCII.GetBytes(command)
            Dim wasConnectedFlag As Boolean = False

            Try
                ' Unlike the UDP hardware revision query, this opens the connection without
                ' setting a port or sending the local port.
                If Not DirectCast(_Connection, Connections.UDPConnection).IsConnected Then
                    DirectCast(_Connection, Connections.UDPConnection).Connect()
                Else
                    wasConnectedFlag = True

                End If
                command = SendCommandWithEcho(command, 2, 200)
                command = command.Trim
                command = command.Replace(vbNullChar, "")
                command = command.Replace(vbCr, "")
                ' The reply is read as a hexadecimal number of hundredths and formatted with two
                ' decimals. For example, "8B" is 139, which becomes "1.39". An empty reply gives
                ' Val("&H") = 0, which becomes "0.00". F2 formats with the current culture, as
                ' CDbl in LocaltimeSupported parses with it.
                command = (Val("&H" + command) / 100).ToString("F2")

                If Not wasConnectedFlag Then
                    DirectCast(_Connection, Connections.UDPConnection).Disconnect()
                End If

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                command = ""
            End Try

            Return command


        End Function
        ''' <summary>
        ''' This is the USB form of the UDP overload above, with the same request, timeout and
        ''' conversion, except that an empty or "timeout" reply is returned unconverted.
        ''' </summary>
        Private Function GetFirmwareRev(ByVal myConnection As Connections.LibUSBConnection) As String
            Dim readBuff(512) As Byte
            Dim command As String = "info 2"
            Dim bytesAvailable As Integer
            Dim cmdBuff As Byte() = System.Text.Encoding.ASCII.GetBytes(command)
            Dim wasConnectedFlag As Boolean = False

            Try
                If Not DirectCast(_Connection, Connections.LibUSBConnection).IsConnected Then
                    DirectCast(_Connection, Connections.LibUSBConnection).Connect()
                Else
                    wasConnectedFlag = True

                End If
                command = SendCommandWithEcho(command, 2, 200)
                command = command.Trim
                command = command.Replace(vbNullChar, "")
                command = command.Replace(vbCr, "")
                ' Same conversion as the UDP overload: hexadecimal hundredths, so "8B" becomes
                ' "1.39". An empty or "timeout" reply is passed on unconverted.
                If command <> "" AndAlso command <> "timeout" Then
                    command = (Val("&H" + command) / 100).ToString("F2")
                End If

                If Not wasConnectedFlag Then
                    DirectCast(_Connection, Connections.LibUSBConnection).Disconnect()
                End If

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                command = ""
            End Try

            Return command


        End Function

        ''' <summary>
        ''' Reads the 16-character device key with "info 4" within 200 ms. Only a USB connection is
        ''' opened and closed here. A UDP connection is used in whatever state it is in.
        ''' </summary>
        Private Function GetKey() As String

            Dim readBuff(512) As Byte
            Dim command As String = "info 4"
            Dim bytesAvailable As Integer
            Dim cmdBuff As Byte() = System.Text.Encoding.ASCII.GetBytes(command)
            Dim wasConnectedFlag As Boolean = False

            Try
                If TypeOf _Connection Is Connections.LibUSBConnection Then
                    If Not DirectCast(_Connection, Connections.LibUSBConnection).IsConnected Then
                        DirectCast(_Connection, Connections.LibUSBConnection).Connect()
                    Else
                        wasConnectedFlag = True
                    End If
                End If

                ' The reply text is returned as it comes back from SendCommandWithEcho, with no
                ' trimming. This differs from the revision queries.
                command = SendCommandWithEcho(command, 16, 200)
                If TypeOf _Connection Is Connections.LibUSBConnection Then
                    If Not wasConnectedFlag Then
                        DirectCast(_Connection, Connections.LibUSBConnection).Disconnect()
                    End If
                End If

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                command = ""
            End Try

            Return command


        End Function

        ''' <summary>
        ''' Direct USB form of GetKey. It writes "info 4", reads the reply in one call, and takes
        ''' the 16 characters that start 7 past the echo.
        ''' </summary>
        Private Function GetKey1() As String

            Dim readBuff(512) As Byte
            Dim command As String = "info 4"
            Dim bytesAvailable As Integer
            Dim cmdBuff As Byte() = System.Text.Encoding.ASCII.GetBytes(command)
            Dim wasConnectedFlag As Boolean = False

            Try
                If Not DirectCast(_Connection, Connections.LibUSBConnection).IsConnected Then
                    wasConnectedFlag = False
                    DirectCast(_Connection, Connections.LibUSBConnection).Connect()
                Else
                    wasConnectedFlag = True

                End If
                DirectCast(_Connection, Connections.LibUSBConnection).Write(cmdBuff, 0, Len(command))
                bytesAvailable = DirectCast(_Connection, Connections.LibUSBConnection).Read(readBuff, 0, 5)
                command = System.Text.Encoding.ASCII.GetString(readBuff, 0, bytesAvailable)
                If Not Len(command) < 24 Then
                    Try
                        Dim myIdx As Integer = command.IndexOf("info 4")
                        ' For "info 4 " followed by a 16-character key, the echo sits at position
                        ' 0 and the key starts at position 7.
                        command = command.Substring(myIdx + 7, 16)
                    Catch ex As Exception
                        logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        command = ""
                    End Try

                Else
                    command = ""
                End If
                If Not wasConnectedFlag Then
                    DirectCast(_Connection, Connections.LibUSBConnection).Disconnect()
                End If

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                command = ""
            End Try

            Return command


        End Function

        ''' <summary>
        ''' Calculates the sample interval based on the current burstRateDivider, decimationFctor, and averagingCounter value.
        ''' </summary>
        ''' <returns>The current sampling interval.</returns>
        Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval
            'sample interval = Br * srCounter
            Dim result As Double = 0
            Dim burstMult As Double = 0
            Try
                ' The interval is derived from the counters: divider * decimation * averaging /
                ' 60e6. The defaults give 60000 * 1 * 1 / 60e6 = 0.001 s.
                burstMult = _burstrateDivider
                ' A decimation of 0, which the DecimationFactor setter accepts, makes the computed
                ' interval 0.
                burstMult *= _decimationFactor
                burstMult *= _averagingCounter
                ' Dividing by the 60 MHz clock turns counts into seconds. For example, 375 * 400 *
                ' 4 = 600000 counts gives 0.01 s.
                burstMult /= BASE_CLOCK_FREQUENCY
                result = burstMult
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim m As String = ex.Message
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Picks the three clock counters whose product comes closest to the requested interval.
        ''' srCounter is the burst counter (375 to 3000), dec is at most 512 and deca is at most
        ''' 40000. The interval is srCounter * dec * deca / BASE_CLOCK_FREQUENCY seconds. For
        ''' example, 0.01 s is 600000 counts: srCounter 375, dec 400 and deca 4 multiply to exactly
        ''' 600000. The return value is the achieved interval in seconds, -5 if the request is too
        ''' long, or -1 on an exception.
        ''' </summary>
        Private Function FindClosestInterval(ByVal desiredInterval As Double, _
                                             ByRef srCounter As Integer, _
                                             ByRef dec As Integer, _
                                             ByRef deca As Integer) As Double
            Dim total As Double = 0
            Dim index1 As Long
            Dim index2 As Long
            Dim index3 As Long
            Dim myDiff As Double
            Dim d1 As Double
            Dim bestIndex1 As Long
            Dim bestIndex2 As Long
            Dim bestIndex3 As Long
            Dim bestSampleInterval As Double = 0
            ' Counts only the enabled analog voltage channels. This count sets the per-burst scan
            ' limit further down.
            Dim numAnalogChs As Integer = 0
            Dim tmp As Double
            Dim burstRateLimit As Double = 0
            Dim bestDecimation As Double = 0
            Dim newInterval As Double
            Dim myConstants As New Header.Constants
            Dim maxDecimationFactor As Integer
            Dim minDecimationFactor As Integer
            ' Becomes True when the frequency channel is enabled. That switches on the
            ' aggregate-rate test and narrows the burst counter to the single value 3000.
            Dim requiresDecimation As Boolean = False
            ' Raised to MIN_BURST_COUNTER_WITH_RATE (3000) when a frequency channel is enabled.
            Dim minBurstCounter As Integer = MIN_BURST_COUNTER
            ' Compared only inside the requiresDecimation tests, which run only after a frequency
            ' channel has lowered this value to 40000.
            Dim maxDeca As Integer = 160000
            ' Ceiling on 60e6 / burst counter * analog channels, the per-burst scan rate.
            Dim maxBurstRate As Integer = 160000
            Dim enabledOversampledChannels As Double = 0
            Try
                ' numAnalogChs counts only enabled analog voltage channels and drives the burst
                ' limit. enabledOversampledChannels counts every enabled channel, including
                ' digital, frequency and counter ones.
                For Each channel As Channels.IChannel In _Channels
                    If channel.Enabled Then
                        If TypeOf channel Is Channels.IAnalogVoltage Then
                            numAnalogChs = numAnalogChs + 1
                        End If
                        If TypeOf channel Is Channels.IFrequency Then
                            requiresDecimation = True
                            minBurstCounter = MIN_BURST_COUNTER_WITH_RATE
                            maxDeca = MAX_DECA_VALUE
                        End If
                        enabledOversampledChannels += 1
                    End If
                Next

                ' In WHC storage mode, requests shorter than 1 ms are raised to 1 ms before
                ' searching.
                If myHeader.FileStorageMode = WindowsApplication1.Pribero.Storage.FileStorageMode.WHC Then
                    ' desiredInterval is ByVal, so raising it here changes only the search target,
                    ' not the caller's variable. myHeader.FileStorageMode is read at call time and
                    ' also drives the candidate filter inside the loop.
                    If desiredInterval < 0.001 Then
                        desiredInterval = 0.001
                    End If
                End If
                If requiresDecimation Then
                    ' The request is lengthened until the enabled channels fit within maxDeca
                    ' samples per second. For example, 3 channels at 0.00005 s would be 60000 per
                    ' second, so the interval becomes 3 / 40000 = 0.000075 s.
                    If maxDeca < (1.0 / desiredInterval) * enabledOversampledChannels Then
                        desiredInterval = enabledOversampledChannels / maxDeca
                    End If
                End If

                'determine the total amount of time (in EUs) required to acquire the desired number of samples
                Dim desiredIntervalTotalTime As Double = desiredInterval * BASE_CLOCK_FREQUENCY
                ' 61440000000 is 3000 * 512 * 40000, the largest count product the counters can
                ' hold. At 60 MHz that is 1024 s. The same value serves as the too-long limit and
                ' as the starting "worst" difference, so any valid candidate replaces it.
                Dim difference1 As Double = 61440000000.0#

                ' This generates an error if the desired interval is longer
                ' than is possible with the maximum counter values.
                If desiredIntervalTotalTime > difference1 Then
                    ' Returned before the outputs are touched, so the caller's srCounter, dec and
                    ' deca keep whatever they held.
                    Return -5.0
                End If

                ' Tries every burst counter from minBurstCounter up to 3000. When a frequency
                ' channel is enabled, minBurstCounter is 3000, so only that one value is tried.
                For index1 = minBurstCounter To 3000
                    ' This is the smallest deca that keeps dec at or below 512. For 600000 counts
                    ' and srCounter 375 it is floor(600000 / 192000) = 3. It is raised to 1 when
                    ' the request is shorter than 512 * srCounter counts.
                    minDecimationFactor = CInt(Math.Floor(desiredIntervalTotalTime / (512 * index1)))

                    If minDecimationFactor < 1 Then
                        minDecimationFactor = 1
                    End If
                    ' This is the largest deca that still leaves dec at least 1. For 600000 counts
                    ' and srCounter 375 it is ceil(600000 / 375) = 1600.
                    maxDecimationFactor = CInt(Math.Ceiling(desiredIntervalTotalTime / (1 * index1)))

                    'TEST FOR ROLLOVER AT 40000
                    If minDecimationFactor > MAX_DECA_VALUE Then
                        ' A long request can need a deca above 40000 at small burst counters and
                        ' still fit at larger ones. At 1000 s (6e10 counts), srCounter 375 needs
                        ' deca 312500 and is skipped, while srCounter 3000 needs only 39062.
                        Continue For
                    End If

                    ' Only the 11 deca values from the lower bound upward are tried per burst
                    ' counter. This keeps the search at most 2626 * 11 inner steps.
                    For index3 = minDecimationFactor To minDecimationFactor + 10

                        'test for rollover at 40000 and speed...
                        If (index3 > 40000) Or (index3 > maxDecimationFactor) Then
                            Continue For
                        End If

                        ' CLng rounds to the nearest whole number, with ties going to the even
                        ' one. The product can therefore land above or below the target, which is
                        ' why the difference below is taken as an absolute value.
                        index2 = CLng(desiredIntervalTotalTime / (index1 * index3))

                        'test for rollover at 512
                        If index2 > 512 Then
                            Continue For
                        End If

                        ' CLng returns 0 when the quotient is below 0.5. A dec of 0 is not a
                        ' usable counter, so the candidate is skipped.
                        If index2 < 1 Then
                            Continue For
                        End If

                        tmp = BASE_CLOCK_FREQUENCY / (index3 * index2 * index1) * numAnalogChs
                        ' This holds the current candidate's interval in seconds, not the best
                        ' interval found so far.
                        bestSampleInterval = (index3 * index2 * index1) / BASE_CLOCK_FREQUENCY
                        ' In WHC storage mode, candidates that round below 1 ms are rejected even
                        ' if they are closer to the request.
                        If myHeader.FileStorageMode = WindowsApplication1.Pribero.Storage.FileStorageMode.WHC Then
                            If bestSampleInterval < 0.001 Then
                                Continue For
                            End If
                        End If
                        ' This is the per-burst channel scan rate. It may not exceed 160000, so
                        ' the burst counter must be at least 375 times the number of enabled
                        ' analog channels. With 8 analog channels, 60e6 * 8 / 3000 = 160000, so
                        ' only 3000 passes. With no analog channels enabled, this test never
                        ' rejects.
                        burstRateLimit = BASE_CLOCK_FREQUENCY / index1 * numAnalogChs
                        bestDecimation = (index1 * index2 * index3) / BASE_CLOCK_FREQUENCY
                        ' With two analog channels enabled, every burst counter below 750 fails
                        ' here. A request of 0.01 s then first matches exactly at 750, 400 and 2.
                        If burstRateLimit > maxBurstRate Then
                            Continue For
                        End If
                        ' newInterval is in clock counts, like desiredIntervalTotalTime, so the
                        ' difference below is also measured in counts.
                        newInterval = index1 * index2 * index3

                        If requiresDecimation Then
                            ' When a frequency channel is on, this holds the aggregate sample rate
                            ' of all enabled channels, not just the analog ones. It must stay at
                            ' or below 40000.
                            bestDecimation = enabledOversampledChannels * BASE_CLOCK_FREQUENCY / newInterval

                            If bestDecimation > maxDeca Then
                                Continue For
                            End If

                        End If
                        myDiff = Math.Abs(newInterval - desiredIntervalTotalTime)
                        ' Ties keep the earlier candidate: the one with the smaller burst counter,
                        ' or, for the same counter, the smaller deca.
                        If myDiff < difference1 Then
                            bestIndex1 = index1
                            bestIndex2 = index2
                            difference1 = myDiff
                            d1 = newInterval
                            bestIndex3 = index3

                            ' Exit For leaves only the deca loop, and the burst counter loop keeps
                            ' running. No later candidate can replace an exact match, because the
                            ' comparison above is strictly less than.
                            If myDiff = 0# Then
                                Exit For
                            End If

                        End If
                    Next
                Next


                ' If no combination passed every test, the best indices are still 0. The three
                ' outputs are then 0 and the returned interval is 0.
                srCounter = CInt(bestIndex1)
                dec = CInt(bestIndex2)
                deca = CInt(bestIndex3)
                ' With at most one analog channel and no frequency channel enabled, 0.01 s yields
                ' 375, 400 and 4 as the first exact match, and the method returns 0.01.
                total = (bestIndex1 * bestIndex2 * bestIndex3) / BASE_CLOCK_FREQUENCY
            Catch ex As Exception
                ' On an exception the ByRef outputs may hold the last values written or their
                ' original values. Callers must check for a negative result.
                total = (-1)
                Dim m As String = ex.Message
            End Try
            Return total
        End Function

        ''' <summary>
        ''' Alternative search that works from the decimation side. For each dec from 512 down to 1,
        ''' it takes the smallest deca that keeps the burst counter at or below 3000, rounds the
        ''' burst counter to fit, and keeps the closest product. It applies the per-burst analog
        ''' limit but does not consider a frequency channel.
        ''' </summary>
        Private Function FindClosestInterval4(ByVal desiredInterval As Double, _
                               ByRef srCounter As Integer, _
                               ByRef dec As Integer, _
                               ByRef deca As Integer) As Double
            Dim total As Double = 0
            Dim index1 As Long
            Dim index2 As Long
            Dim index3 As Long
            Dim myDiff As Double
            Dim d1 As Double
            Dim bestIndex1 As Long
            Dim bestIndex2 As Long
            Dim bestIndex3 As Long
            Dim bestSampleInterval As Double
            Dim numAnalogChs As Integer = 0
            Dim bestBurstRate As Double
            Dim burstRateLimit As Double = 0
            Dim bestDecimation As Double = 0
            Dim newInterval As Double
            Dim clockFrequency As Integer = 60000000
            Dim maxBurstCounter As Integer = 3000
            Dim minBurstCounter As Integer = MIN_BURST_COUNTER
            Dim maxDecimation As Integer = 512
            Dim maxDeca As Integer = MAX_DECA_VALUE
            Dim throughputLimit As Double = MAX_THROUGHPUT
            Try
                If myHeader.FileStorageMode = WindowsApplication1.Pribero.Storage.FileStorageMode.WHC Then
                    If desiredInterval < 0.001 Then
                        ' This only warns. The request is not raised to 1 ms here.
                        MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
                    End If

                End If

                For Each channel As Channels.IChannel In _Channels
                    If channel.Enabled Then
                        If TypeOf channel Is Channels.IAnalogVoltage Then
                            numAnalogChs = numAnalogChs + 1
                        End If
                    End If
                Next


                'determine the total amount of time (in EUs) required to acquire the desired number of samples
                Dim desiredIntervalTotalTime As Double = desiredInterval * clockFrequency
                Dim difference1 As Double = CDbl(maxBurstCounter) * CDbl(maxDecimation) * maxDeca

                ' This generates an error if the desired interval is longer
                ' than is possible with the maximum counter values.
                If desiredIntervalTotalTime > difference1 Then
                    Return -5.0
                End If

                For index2 = maxDecimation To 1 Step -1


                    ' For 600000 counts and dec 512, deca is ceil(600000 / 1536000) = 1, and the
                    ' burst counter is CLng(1171.875) = 1172. The product is 600064, which misses
                    ' the target by 64 counts.
                    index3 = CLng(Math.Ceiling(desiredIntervalTotalTime / (maxBurstCounter * index2)))
                    index1 = CLng(desiredIntervalTotalTime / (index2 * index3))

                    bestBurstRate = clockFrequency / (index3 * index2 * index1) * numAnalogChs
                    bestSampleInterval = (index3 * index2 * index1) / clockFrequency
                    If myHeader.FileStorageMode = WindowsApplication1.Pribero.Storage.FileStorageMode.WHC Then
                        If bestSampleInterval < 0.001 Then
                            Continue For
                        End If
                    End If
                    burstRateLimit = clockFrequency / index1 * numAnalogChs
                    bestDecimation = (index1 * index2 * index3) / clockFrequency
                    If burstRateLimit > MAX_THROUGHPUT Then
                        Continue For
                    End If
                    If index1 > maxBurstCounter Then
                        Exit For
                    End If

                    If index1 < minBurstCounter Then
                        Continue For
                    End If

                    newInterval = index1 * index2 * index3


                    myDiff = Math.Abs(newInterval - desiredIntervalTotalTime)
                    If myDiff < difference1 Then
                        bestIndex1 = index1
                        bestIndex2 = index2
                        difference1 = myDiff
                        d1 = newInterval
                        bestIndex3 = index3

                        ' An exact product ends the search over dec at once.
                        If myDiff = 0.0# Then
                            Exit For
                        End If

                    End If
                Next

                srCounter = CInt(bestIndex1)
                dec = CInt(bestIndex2)
                deca = CInt(bestIndex3)
                total = (bestIndex1 * bestIndex2 * bestIndex3) / clockFrequency
            Catch ex As Exception
                total = (-1)
                Dim m As String = ex.Message
            End Try
            Return total
        End Function

        ''' <summary>
        ''' Same decimation-side search as FindClosestInterval4, but with no channel limits and no
        ''' storage-mode checks. Only the counter bounds constrain the result.
        ''' </summary>
        Private Function FindClosestInterval2(ByVal desiredInterval As Double, _
                               ByRef srCounter As Integer, _
                               ByRef dec As Integer, _
                               ByRef deca As Integer) As Double
            Dim total As Double = 0
            Dim index1 As Long
            Dim index2 As Long
            Dim index3 As Long
            Dim myDiff As Double
            Dim d1 As Double
            Dim bestIndex1 As Long
            Dim bestIndex2 As Long
            Dim bestIndex3 As Long
            Dim numAnalogChs As Integer = 0
            Dim newInterval As Double
            Dim clockFrequency As Integer = 60000000
            Dim maxBurstCounter As Integer = 3000
            Dim minBurstCounter As Integer = MIN_BURST_COUNTER
            Dim maxDecimation As Integer = 512
            Dim maxDeca As Integer = MAX_DECA_VALUE

            Try

                'determine the total amount of time (in EUs) required to acquire the desired number of samples
                Dim desiredIntervalTotalTime As Double = desiredInterval * clockFrequency
                Dim difference1 As Double = CDbl(maxBurstCounter) * CDbl(maxDecimation) * maxDeca

                ' This generates an error if the desired interval is longer
                ' than is possible with the maximum counter values.
                If desiredIntervalTotalTime > difference1 Then
                    Return -5.0
                End If

                For index2 = maxDecimation To 1 Step -1


                    index3 = CLng(Math.Ceiling(desiredIntervalTotalTime / (maxBurstCounter * index2)))
                    index1 = CLng(desiredIntervalTotalTime / (index2 * index3))


                    If index1 > maxBurstCounter Then
                        Exit For
                    End If

                    If index1 < minBurstCounter Then
                        Continue For
                    End If

                    newInterval = index1 * index2 * index3


                    myDiff = Math.Abs(newInterval - desiredIntervalTotalTime)
                    If myDiff < difference1 Then
                        bestIndex1 = index1
                        bestIndex2 = index2
                        difference1 = myDiff
                        d1 = newInterval
                        bestIndex3 = index3

                        If myDiff = 0.0# Then
                            Exit For
                        End If

                    End If
                Next


                srCounter = CInt(bestIndex1)
                dec = CInt(bestIndex2)
                deca = CInt(bestIndex3)
                total = (bestIndex1 * bestIndex2 * bestIndex3) / clockFrequency
            Catch ex As Exception
                total = (-1)
                Dim m As String = ex.Message
            End Try
            Return total
        End Function
        'return the new actual sample interval.  Decimation factor is shared in this case
        'special decimation solution
        Private Function FindClosestInterval1(ByVal desiredInterval As Double, _
                                            ByRef srCounter As Integer, _
                                            ByRef dec As Integer, _
                                            ByRef deca As Integer) As Double
            ' Two-stage search. deca is fixed first, as the smallest value that leaves at most
            ' 3000 * 512 = 1536000 counts for the other two counters. The burst counter and dec
            ' are then searched for the remaining count, and each burst counter tries both the
            ' floored quotient and the next dec up.
            Dim bestSrCounterIn As Long
            Dim bestDecimationIn As Long
            Dim bestDecaIn As Long
            Dim mydiff1 As Double
            Dim total As Double = 0
            Dim srCounterIn As Long
            Dim decimationIn As Long
            Dim decaIn As Long
            Dim d1 As Double
            Dim bestd1 As Double
            Dim numAnalogChs As Integer = 0

            Try
                Dim myDiff As Double
                ' determine the total amount of time (in EUs) required to acquire the desired number of samples
                Dim desiredIntervalTotalTime As Double = desiredInterval * BASE_CLOCK_FREQUENCY

                ' determine the decimation factor
                decaIn = CLng(desiredIntervalTotalTime) \ 1536000
                ' For 0.01 s (600000 counts), the integer quotient is 0, which does not equal
                ' 0.390625, so deca becomes 1.
                If decaIn = desiredIntervalTotalTime / 1536000 Then
                Else
                    decaIn += 1
                End If

                If decaIn > 40000 Then
                    total = -2
                Else
                    bestDecaIn = decaIn
                    ' This is the remaining target per deca step. For 0.01 s it stays 600000, and
                    ' the loop settles on burst counter 1200 with dec 500, the first exact product
                    ' it meets.
                    desiredIntervalTotalTime /= decaIn
                    Dim firstPass As Boolean = True

                    'Loop for best estimate of srCounter and decimationIn
                    For srCounterIn = 375 To 3000
                        ' Integer division floors the quotient, so dec and dec + 1 bracket the
                        ' target for this burst counter.
                        decimationIn = CLng(desiredIntervalTotalTime) \ srCounterIn
                        If decimationIn > 512 Then
                            Continue For
                        End If

                        d1 = srCounterIn * decimationIn
                        myDiff = Math.Abs(d1 - desiredIntervalTotalTime)
                        ' firstPass lets the first usable burst counter seed the best values,
                        ' because mydiff1 starts at 0.
                        If myDiff < mydiff1 Or firstPass Then
                            bestSrCounterIn = srCounterIn
                            bestDecimationIn = decimationIn
                            mydiff1 = myDiff
                            bestd1 = d1
                            firstPass = False
                        End If

                        ' also test the next higher decimation value
                        decimationIn += 1
                        If decimationIn > 512 Then
                            Continue For
                        End If

                        d1 = srCounterIn * decimationIn
                        myDiff = Math.Abs(d1 - desiredIntervalTotalTime)
                        If myDiff < mydiff1 Or myDiff = -1 Then
                            bestSrCounterIn = srCounterIn
                            bestDecimationIn = decimationIn
                            mydiff1 = myDiff
                            bestd1 = d1
                        End If
                    Next
                End If

                srCounter = CInt(bestSrCounterIn)
                dec = CInt(bestDecimationIn)
                deca = CInt(bestDecaIn)
                total = (bestSrCounterIn * bestDecimationIn * bestDecaIn) / BASE_CLOCK_FREQUENCY
            Catch ex As Exception
                total = (-1)
                logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim m As String = ex.Message
            End Try
            Return total
        End Function

        'Version of above which assumes that srCounter, decimation, and deca are already known
        Private Function FindClosestInterval3(ByVal desiredInterval As Double, _
                                             ByVal srCounter As Integer, _
                                             ByVal dec As Integer, _
                                             ByVal deca As Integer) As Double
            ' Steps the burst counter up from 375 with dec and deca held at 1, and returns as soon
            ' as a step fails to beat the best difference so far. The parameters are ByVal, so the
            ' values assigned to them before returning stay inside this function.
            Dim total As Double = 0
            Dim srCounterIn As Long
            Dim decimationIn As Long
            Dim decaIn As Long
            Dim newInterval As Double
            Dim bestSrCounterIn As Long
            Dim bestDecimationIn As Long
            Dim bestDecaIn As Long
            Dim d1 As Double
            Dim mydiff1 As Double
            Dim numAnalogChs As Integer = 0

            Try
                Dim myDiff As Double
                ' determine the total amount of time (in EUs) required to acquire the desired number of samples
                Dim desiredIntervalTotalTime As Double = desiredInterval * BASE_CLOCK_FREQUENCY

                ' Setup mydiff1 for the given decimation factors
                srCounterIn = 375
                decimationIn = 1
                decaIn = 1
                newInterval = srCounterIn * decimationIn * decaIn
                ' The extra 100 makes the first step, at 375, count as an improvement.
                mydiff1 = Math.Abs(newInterval - desiredIntervalTotalTime) + 100

                'Loop for best estimate of srCounter
                For srCounterIn = 375 To 3000
                    newInterval = srCounterIn * decimationIn * decaIn
                    myDiff = Math.Abs(newInterval - desiredIntervalTotalTime)

                    If myDiff < mydiff1 Then ' This is the block to execute when we have improved over the best difference to date
                        bestSrCounterIn = srCounterIn
                        bestDecimationIn = decimationIn
                        bestDecaIn = decaIn
                        mydiff1 = myDiff
                        d1 = newInterval

                    Else   ' Then we have gotten worse than the current best difference so we will exit the loop
                        srCounter = CInt(bestSrCounterIn)
                        dec = CInt(decimationIn)
                        deca = CInt(decaIn)
                        ' The value returned here is in clock counts, not seconds, because dec and
                        ' deca are both 1.
                        Return newInterval
                    End If
                Next
            Catch ex As Exception
                Dim m As String = ex.Message
                logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                total = (-1)
            End Try
            ' Reached only when every step improved all the way through 3000, giving 0, or after
            ' an exception, giving -1.
            Return total
        End Function

        ''' <summary>
        ''' Converts a requested interval in seconds into burst, decimation and averaging counters
        ''' and stores them. The return value is the achieved interval, or -1 when the channel load
        ''' is too high or an exception occurs.
        ''' </summary>
        Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval
            Dim total As Double = 0
            Dim srCounter As Long
            Dim dec As Long
            Dim decA As Long
            Dim actualInterval As Double
            Dim throughput As Double
            Dim myIntervals As Double = 0
            Dim requestedInterval As Double = Interval
            Dim decimationProduct As Integer

            Try

                ' Me.Channels returns a copy of the list, so this counts every enabled channel of
                ' any kind, including the digital, frequency and counter channels.
                For Each channel As Channels.IChannel In Me.Channels
                    If channel.Enabled Then
                        myIntervals += 1
                    End If
                Next

                ' This is a quick reject based on the requested interval, before any search. For
                ' example, 9 enabled channels at 0.00005 s is 180000 samples per second, which is
                ' over 160000, so -1 is returned. The reduced limit used with a frequency channel
                ' is not applied here.
                If myIntervals / Interval > MAX_THROUGHPUT Then
                    Return (-1.0)
                End If

                ' The found counters come back through the ByRef arguments. When at least one
                ' channel is enabled but the search finds nothing or returns -5, the counters are
                ' 0 and the throughput division gives infinity, so the test below fails and
                ' nothing is stored.
                actualInterval = FindClosestInterval(Interval, srCounter, dec, decA)
                total = actualInterval
                ' With no channel enabled, throughput stays 0 and the counters are still stored
                ' after the message.
                If myIntervals > 0 Then
                    ' Throughput is recomputed from the counters actually found, because rounding
                    ' can shorten the interval. For example, 4 channels with counters 375, 400 and
                    ' 4 give 60e6 * 4 / 600000 = 400 samples per second.
                    throughput = (BASE_CLOCK_FREQUENCY * myIntervals) / (srCounter * dec * decA)
                Else
                    MsgBox("no channels enabled")
                End If

                ' The counters and _sampleInterval change only when this test passes. Otherwise
                ' the fields keep their old values, yet the achieved interval is still returned.
                If throughput <= MAX_THROUGHPUT Then


                    ' These values are written straight to the fields, so the BurstRateDivider
                    ' range check and the AveragingCounter cap of 32767 do not apply. The search
                    ' can yield a deca of up to 40000 here.
                    _burstrateDivider = CInt(srCounter)
                    _decimationFactor = CInt(dec)
                    _averagingCounter = CInt(decA)

                    total = actualInterval
                    _sampleInterval = actualInterval
                    decimationProduct = _decimationFactor * _averagingCounter

                Else
                    ' MsgBox is modal, so the calling thread is blocked until the message is
                    ' closed.
                    MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                total = (-1)

            End Try
            Return total
        End Function

        Private Function GetSampleIntervalRange() As Range(Of Double)
            Dim myRange As New Range(Of Double)
            Try
                ' The maximum is 3000 * 512 * 40000 / 60e6 = 1024 s. The minimum is 375 / 60e6 =
                ' 0.00000625 s, the smallest burst counter with both other factors at 1. A new
                ' Range is built on every call.
                Dim d As Double = 1024
                myRange.Maximum = d
                d = 0.00000625
                myRange.Minimum = d

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim m As String = ex.Message
            End Try
            Return myRange
        End Function
        ''' <summary>
        ''' An analog voltage input with six bipolar ranges from ±10 V to ±0.2 V. It also carries
        ''' the scaling, range and gain fields that are stored per channel.
        ''' </summary>
        Private Class DI4718bxAnalogIn
            Implements Channels.IChannel
            Implements Channels.IAnalogVoltage
            Implements Channels.IIn
            Implements Channels.ISensor
            Implements IWelrovanChannel
            ''' <summary>
            ''' Channel number given at construction. The device constructors pass 0 to 7.
            ''' </summary>
            Dim _number As Integer
            ''' <summary>
            ''' Raw sample range of a signed 16-bit value. The scaling fields, by contrast, use
            ''' 16384 steps across the input range.
            ''' </summary>
            Dim _dataRange As New Range(Of Double)(-32768.0, 32767.0)
            Dim _enabled As Boolean = False
            ''' <summary>
            ''' Stored as given. Nothing in this class derives it from the device counters.
            ''' </summary>
            Dim _oversamplingFactor As Double = 0.0
            Dim _oversamplingMethod As KeyValuePair(Of Integer, String)
            Dim _sampleRate As Double = 1.0
            Dim _supportedTypes As New List(Of Type)
            Dim _available As Boolean = True

            ''' <summary>
            ''' The current input range object. The InputRange getter overwrites its bounds from
            ''' _inputRangeIndex on every read.
            ''' </summary>
            Dim _inputRange As New Range(Of Double)(-10.0, 10.0)
            Dim _possibleInputRanges As New List(Of Range(Of Double))
            ''' <summary>
            ''' The sensor ranges start equal to the ±10 V input range, and Initialize resets them
            ''' to the input range again.
            ''' </summary>
            Dim _sensorInputRange As New Range(Of Double)(-10.0, 10.0)
            Dim _sensorOutputRange As New Range(Of Double)(-10.0, 10.0)
            Dim _sensorOutputUnits As String = "Volts"
            Dim _sensorInputUnits As String = "Volts"
            Dim _annotation As String = " "
            ''' <summary>
            ''' The keys are the codes carried by OversamplingMethod, and the values are their
            ''' display names. PossibleReportingMethods hands out this same dictionary.
            ''' </summary>
            Dim _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"},
                                                                                   {0, "Average/CIC"},
                                                                                   {1, "Max"},
                                                                                   {2, "Min"}}
            Dim _units As String = "Volts"
            ''' <summary>
            ''' Sensor scaling slope and offset, 1 and 0 by default. This class only stores them and
            ''' does not apply them.
            ''' </summary>
            Dim _m As Double = 1.0
            Dim _b As Double = 0.0
            Dim _changedFlag As Boolean = False
            Dim _windowSlope As Single = 1.0
            Dim _windowOffset As Single = 0.0
            Dim _euSlope As Double = 0.001220703125
            Dim _euOffset As Double = 0.0
            Dim _engineeringUnits As String = "Volts"
            Dim _physicalChannel As Integer = 1
            ''' <summary>
            ''' Set to 1 here and in every constructor, and changed only through mvFullScale.
            ''' </summary>
            Dim _mvFullScaleIndex As Integer = 1
            Dim _gainIndex As Integer = 0
            ''' <summary>
            ''' The field starts at 1, but both constructors and Initialize set it to 0.
            ''' </summary>
            Dim _acquisitionMode As Integer = 1
            Dim _thermocoupleIndex As Integer = 0
            ''' <summary>
            ''' Position in _possibleInputRanges and _possibleGainIndexes at once. Position 0
            ''' selects ±10 V and gain code 0.
            ''' </summary>
            Dim _inputRangeIndex As Integer = 0


            ''' <summary>
            ''' These gain codes line up by position with _possibleInputRanges. Code 10 selects ±0.5
            ''' V and code 4 selects ±0.2 V, so both lists must be changed together.
            ''' </summary>
            Dim _possibleGainIndexes As New List(Of Integer) From
                {0, 1, 2, 3, 10, 4}

            ''' <summary>
            ''' The number also serves as the physical channel, so analog channels 0 to 7 map one to
            ''' one onto physical channels.
            ''' </summary>
            Sub New(ByVal number As Integer)
                _number = number
                _possibleInputRanges.Add(New Range(Of Double)(-10.0, 10.0))
                _possibleInputRanges.Add(New Range(Of Double)(-5.0, 5.0))
                _possibleInputRanges.Add(New Range(Of Double)(-2.0, 2.0))
                _possibleInputRanges.Add(New Range(Of Double)(-1.0, 1.0))
                _possibleInputRanges.Add(New Range(Of Double)(-0.5, 0.5))
                _possibleInputRanges.Add(New Range(Of Double)(-0.2, 0.2))

                _supportedTypes.Add(GetType(DI4718bxAnalogIn))
                ' ElementAt picks by position, so the default method is the second entry as the
                ' table is listed, "Average/CIC". Reordering the table changes the default.
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(-10.0, 10.0)
                _windowSlope = 1.0
                _windowOffset = 0.0
                ' Counts are scaled over 16384 steps. ±10 V gives 20 / 16384 = 0.001220703125 V
                ' per count, and a symmetric range gives an offset of 0.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2.0 * 16384.0)
                _engineeringUnits = "Volts"
                _physicalChannel = number
                _mvFullScaleIndex = 1
                _gainIndex = 0
                _acquisitionMode = 0
                _thermocoupleIndex = 0
            End Sub
            Sub New()
                ' _number is still 0 when Me.Number is read here, so this constructor yields
                ' channel 0 with physical channel 0.
                _number = Me.Number
                _possibleInputRanges.Add(New Range(Of Double)(-10.0, 10.0))
                _possibleInputRanges.Add(New Range(Of Double)(-5.0, 5.0))
                _possibleInputRanges.Add(New Range(Of Double)(-2.0, 2.0))
                _possibleInputRanges.Add(New Range(Of Double)(-1.0, 1.0))
                _possibleInputRanges.Add(New Range(Of Double)(-0.5, 0.5))
                _possibleInputRanges.Add(New Range(Of Double)(-0.2, 0.2))

                _supportedTypes.Add(GetType(DI4718bxAnalogIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(-10.0, 10.0)
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2.0 * 16384.0)
                _engineeringUnits = "Volts"
                _physicalChannel = Me.Number
                _mvFullScaleIndex = 1
                _gainIndex = 0
                _acquisitionMode = 0
                _thermocoupleIndex = 0
            End Sub

            ''' <summary>
            ''' Restores the constructor defaults and sets the range index back to 0 (±10 V). Unlike
            ''' the constructors, it also resets the sensor ranges. It returns 0, or -1 after
            ''' logging an exception.
            ''' </summary>
            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize
                Dim returnCode As Integer = 0
                Try

                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRangeIndex = 0
                    _inputRange = New Range(Of Double)(-10.0, 10.0)
                    _windowSlope = 1.0
                    _windowOffset = 0.0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2.0 * 16384.0)
                    _engineeringUnits = "Volts"
                    ' Me.Number is already set by the time Initialize runs, so the physical
                    ' channel matches the channel number.
                    _physicalChannel = Me.Number
                    _mvFullScaleIndex = 1
                    _gainIndex = 0
                    _acquisitionMode = 0
                    _thermocoupleIndex = 0
                    ' The sensor input and output ranges are reset to the input range, which gives
                    ' one-to-one scaling.
                    _sensorInputRange.Maximum = _inputRange.Maximum
                    _sensorInputRange.Minimum = _inputRange.Minimum
                    _sensorOutputRange.Maximum = _inputRange.Maximum
                    _sensorOutputRange.Minimum = _inputRange.Minimum
                Catch ex As Exception
                    returnCode = -1
                    logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return returnCode

            End Function

            Public ReadOnly Property DataRange As Range(Of Double) Implements Channels.IChannel.DataRange
                Get
                    Return _dataRange
                End Get
            End Property

            ''' <summary>
            ''' FindClosestInterval and SetSampleInterval count enabled channels, so this flag
            ''' changes which intervals are reachable and which requests are rejected.
            ''' </summary>
            Public Property Enabled As Boolean Implements Channels.IChannel.Enabled
                Get
                    Return _enabled
                End Get
                Set(ByVal value As Boolean)
                    _enabled = value
                End Set
            End Property

            Public ReadOnly Property Number As Integer Implements Channels.IChannel.Number
                Get
                    Return _number
                End Get
            End Property

            Public Property OversamplingFactor As Double Implements Channels.IChannel.OversamplingFactor
                Get
                    Return _oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    _oversamplingFactor = value
                End Set
            End Property

            Public Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements Channels.IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = value
                End Set
            End Property

            ''' <summary>
            ''' Defaults to a single space rather than an empty string.
            ''' </summary>
            Public Property Annotation As String Implements Channels.IChannel.Annotation
                Get
                    Return _annotation
                End Get
                Set(ByVal value As String)
                    _annotation = value
                End Set
            End Property

            Public Property Units As String Implements Channels.IChannel.Units
                Get
                    Return _units
                End Get
                Set(ByVal value As String)
                    ' Units are cut to 5 characters. Shorter values are stored unpadded, unlike
                    ' engineeringUnits.
                    If value.Count() > 5 Then
                        Dim myUnits As String = value.Substring(0, 5)
                        _units = myUnits
                    Else
                        _units = value
                    End If
                End Set
            End Property

            ''' <summary>
            ''' A copy is returned, so callers cannot add supported types to the channel.
            ''' </summary>
            Public ReadOnly Property SupportedTypes As System.Collections.Generic.List(Of System.Type) Implements Channels.IChannel.SupportedTypes
                Get
                    Dim myList As List(Of Type)
                    myList = New List(Of Type)(_supportedTypes)
                    Return myList
                End Get
            End Property

            Public ReadOnly Property Available As Integer Implements Channels.IIn.Available
                Get
                    ' CInt(True) is -1 in Visual Basic, so an available channel reports -1, not 1.
                    Return CInt(_available)
                End Get

            End Property

            Public Property InputRangeIndex As Integer Implements Channels.IIn.InputRangeIndex
                Get
                    Return _inputRangeIndex
                End Get
                Set(ByVal index As Integer)
                    ' An index outside the list is ignored and the current index is kept.
                    If index >= 0 And index < Me.PossibleInputRanges.Count Then
                        _inputRangeIndex = index
                    End If
                End Set
            End Property
            'look up appropriate range
            Public Property InputRange As Range(Of Double) Implements Channels.IIn.InputRange
                Get
                    ' The range is always reloaded from _inputRangeIndex. Writes through the
                    ' setter are ignored, and the range is chosen with InputRangeIndex or
                    ' gGainIndex.
                    _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
                    _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                    ' The returned object is the channel's own field, so any change a caller makes
                    ' to its bounds is overwritten on the next read.
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                End Set
            End Property

            ''' <summary>
            ''' The internal list is returned. Adding or removing entries changes the valid index
            ''' range and which range each index selects, and it shifts the positional match with
            ''' _possibleGainIndexes.
            ''' </summary>
            Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements Channels.IIn.PossibleInputRanges
                Get
                    Return _possibleInputRanges
                End Get
            End Property

            ''' <summary>
            ''' Returns the shared dictionary itself, not a copy.
            ''' </summary>
            Public ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements Channels.IIn.PossibleReportingMethods
                Get
                    Return _possibleOversamplingModes
                End Get
            End Property

            ''' <summary>
            ''' The setter copies the bounds into the existing object, so references handed out
            ''' earlier see the new values.
            ''' </summary>
            Public Property SensorInputRange As Range(Of Double) Implements Channels.ISensor.SensorInputRange
                Get
                    Return _sensorInputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _sensorInputRange.Maximum = value.Maximum
                    _sensorInputRange.Minimum = value.Minimum
                End Set
            End Property

            Public Property SensorOutputRange As Range(Of Double) Implements Channels.ISensor.SensorOutputRange
                Get
                    Return _sensorOutputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _sensorOutputRange.Maximum = value.Maximum
                    _sensorOutputRange.Minimum = value.Minimum
                End Set
            End Property

            Public Property SensorOutputUnits As String Implements Channels.ISensor.SensorOutputUnits
                Get
                    Return _sensorOutputUnits
                End Get
                Set(ByVal value As String)
                    _sensorOutputUnits = value
                End Set
            End Property

            Public Property SensorUnits As String Implements Channels.ISensor.SensorUnits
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
            ''' The constructors and Initialize set this to True. The rest of this class only passes
            ''' it through the property.
            ''' </summary>
            Public Property changedFlag As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return _changedFlag
                End Get
                Set(ByVal value As Boolean)
                    _changedFlag = value
                End Set
            End Property
            ''' <summary>
            ''' Masking with 255 keeps the stored value within Byte range, so the getter's CByte
            ''' cannot overflow.
            ''' </summary>
            Public Property acquisitionMode As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return CByte(_acquisitionMode)
                End Get
                Set(ByVal value As Byte)
                    _acquisitionMode = value And 255
                End Set
            End Property
            Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    ' This reports the gain code for the current range index, not _gainIndex.
                    Return CByte(_possibleGainIndexes(_inputRangeIndex))
                End Get

                Set(ByVal value As Byte)
                    Dim isLegalGain As Boolean = False
                    Dim i As Integer = 0

                    ' An unknown code falls back to index 0, which is ±10 V. For example, code 10
                    ' finds position 4 and selects ±0.5 V.
                    _gainIndex = value And 65535
                    For i = 0 To _possibleGainIndexes.Count - 1

                        If _gainIndex = _possibleGainIndexes(i) Then
                            isLegalGain = True
                            Exit For
                        End If
                    Next
                    If isLegalGain Then
                        ' At Exit For, i holds the position of the matching code.
                        _inputRangeIndex = i
                    Else
                        _inputRangeIndex = 0
                    End If
                    ' The range is updated in place, though the InputRange getter reloads it from
                    ' the index anyway. euSlope and euOffset are not recomputed here.
                    _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                    _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum

                End Set
            End Property
            Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get

                Set(ByVal value As String)

                    ' The value is forced to exactly 5 characters: "V" becomes "V" plus four
                    ' spaces, and "" becomes five spaces.
                    If value.Length > 5 Then
                        _engineeringUnits = value.Substring(0, 5)
                    Else
                        If value.Length < 1 Then
                            _engineeringUnits = Space(5)
                        Else
                            _engineeringUnits = value & Space(5 - value.Length)
                        End If
                    End If
                End Set
            End Property

            ''' <summary>
            ''' The constructors and Initialize set this from the ±10 V range. Later range changes
            ''' made through gGainIndex or InputRangeIndex leave it unchanged.
            ''' </summary>
            Public Property euOffset As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(ByVal value As Double)
                    _euOffset = value
                End Set
            End Property

            Public Property euSlope As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(ByVal value As Double)
                    _euSlope = value
                End Set
            End Property

            ''' <summary>
            ''' The 255 mask keeps the stored index within Byte range for the getter's CByte.
            ''' </summary>
            Public Property mvFullScale As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return CByte(_mvFullScaleIndex)
                End Get

                Set(ByVal value As Byte)
                    _mvFullScaleIndex = value And 255
                End Set
            End Property

            ''' <summary>
            ''' Independent of Number after construction, so a caller can point it at a different
            ''' physical channel.
            ''' </summary>
            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return CByte(_physicalChannel)
                End Get

                Set(ByVal value As Byte)
                    _physicalChannel = value And 255
                End Set
            End Property

            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return CByte(_thermocoupleIndex)
                End Get

                Set(ByVal value As Byte)
                    _thermocoupleIndex = value And 255
                End Set
            End Property

            ''' <summary>
            ''' Window scaling is held as Single, unlike the Double EU scaling.
            ''' </summary>
            Public Property windowOFfset As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(ByVal value As Single)
                    _windowOffset = value
                End Set
            End Property

            Public Property windowSlope As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return _windowSlope
                End Get
                Set(ByVal value As Single)
                    _windowSlope = value
                End Set
            End Property

            ''' <summary>
            ''' Analog channels report False for both flags, while the counter and frequency
            ''' channels report True for useNewRangeFlag.
            ''' </summary>
            Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)

                End Set
            End Property

            Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)

                End Set
            End Property

            ''' <summary>
            ''' Reports False, which matches the symmetric ranges from ±10 V down to ±0.2 V.
            ''' </summary>
            Public Property unipolarFlag As Boolean Implements Channels.IAnalogVoltage.unipolarFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)

                End Set
            End Property
        End Class

        ''' <summary>
        ''' A digital input channel with a single range of -128 to 128. The device constructors give
        ''' it number and physical channel 8.
        ''' </summary>
        Private Class DI4718bxDigitalIn
            Implements Channels.IChannel, Channels.IDigital, Channels.IIn, IWelrovanChannel
            ''' <summary>
            ''' Channel number. The device constructors pass 8.
            ''' </summary>
            Dim _number As Integer
            ''' <summary>
            ''' Raw data range of a signed 16-bit value, as for the analog channels.
            ''' </summary>
            Dim _priberoRange As New Range(Of Double)(-32768.0, 32767.0)
            Dim _enabled As Boolean = False
            Dim _oversamplingFactor As Double = 0.0
            Dim _oversamplingMethod As KeyValuePair(Of Integer, String)
            Dim _sampleRate As Double = 1.0
            Dim _supportedTypes As New List(Of Type)
            Dim _available As Boolean = True

            ''' <summary>
            ''' The only input range, -128 to 128. The constructors copy it in from the single entry
            ''' of _possibleInputRanges.
            ''' </summary>
            Dim _inputRange As New Range(Of Double)(-128.0, 128.0)
            Dim _possibleInputRanges As New List(Of Range(Of Double))
            ''' <summary>
            ''' 0 is the input direction that every constructor and Initialize set.
            ''' </summary>
            Dim _iODirection As Integer = 0
            Dim _annotation As String = " "
            Dim _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"},
                                                                                {0, "Average/CIC"},
                                                                                {1, "Max"},
                                                                                {2, "Min"}}
            ''' <summary>
            ''' Already five characters long, which matches the padding rule of engineeringUnits.
            ''' </summary>
            Dim _units As String = "LSB  "
            ''' <summary>
            ''' Ports 0 to 6, the same span as the device's _digitalChannelsRange.
            ''' </summary>
            Dim _ports As New Range(Of Integer)(0, 6)
            Dim _changedFlag As Boolean = False
            Dim _windowSlope As Single = 1.0
            Dim _windowOffset As Single = 0.0
            Dim _euSlope As Double = 0.001220703125
            Dim _euOffset As Double = 0.0
            Dim _engineeringUnits As String = "LSB  "
            Dim _physicalChannel As Integer = 9
            Dim _mvFullScaleIndex As Integer = 0
            Dim _gainIndex As Integer = 0
            ''' <summary>
            ''' Two DI4718bxModes values combined with Or. The result must fit in a Byte for the
            ''' acquisitionMode getter's CByte.
            ''' </summary>
            Dim _acquisitionMode As Integer = DI4718bxModes.DIO_IN Or DI4718bxModes.DIO_DIRECTION
            Dim _thermocoupleIndex As Integer = 0

            Sub New(ByVal number As Integer)
                _number = number
                _possibleInputRanges.Add(New Range(Of Double)(-128.0, 128.0))
                _supportedTypes.Add(GetType(DI4718bxDigitalIn))
                _iODirection = 0 'input
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                ' 256 / 16384 = 0.015625 per count, with an offset of 0.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2.0 * 16384.0)
                _engineeringUnits = "LSB  "
                ' The initial value of 9 is replaced here by the channel number passed in.
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = DI4718bxModes.DIO_IN Or DI4718bxModes.DIO_DIRECTION
                _thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' Without a number argument, _number stays 0, so the physical channel also becomes 0.
            ''' </summary>
            Sub New()
                _possibleInputRanges.Add(New Range(Of Double)(-128.0, 128.0))
                _supportedTypes.Add(GetType(DI4718bxDigitalIn))
                _iODirection = 0 'input
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2.0 * 16384.0)
                _engineeringUnits = "LSB  "
                _physicalChannel = Me.Number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = DI4718bxModes.DIO_IN Or DI4718bxModes.DIO_DIRECTION
                _thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' Restores the constructor values without rebuilding the range list. It returns 0, or
            ''' -1 after logging an exception.
            ''' </summary>
            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize
                Dim returnCode As Integer = 0
                Try

                    _iODirection = 0 'input
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRange.Maximum = _possibleInputRanges(0).Maximum
                    _inputRange.Minimum = _possibleInputRanges(0).Minimum
                    _windowSlope = 1.0
                    _windowOffset = 0.0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2.0 * 16384.0)
                    _engineeringUnits = "LSB  "
                    _physicalChannel = Me.Number
                    _mvFullScaleIndex = 0
                    _gainIndex = 0
                    _acquisitionMode = DI4718bxModes.DIO_IN Or DI4718bxModes.DIO_DIRECTION
                    _thermocoupleIndex = 0
                Catch ex As Exception
                    returnCode = -1
                    logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return returnCode
            End Function

            Public ReadOnly Property DataRange As Range(Of Double) Implements Channels.IChannel.DataRange
                Get
                    Return _priberoRange
                End Get
            End Property

            Public Property Enabled As Boolean Implements Channels.IChannel.Enabled
                Get
                    Return _enabled
                End Get
                Set(ByVal value As Boolean)
                    _enabled = value
                End Set
            End Property
            Public ReadOnly Property Number As Integer Implements Channels.IChannel.Number
                Get
                    Return _number
                End Get
            End Property
            Public Property OversamplingFactor As Double Implements Channels.IChannel.OversamplingFactor
                Get
                    Return _oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    _oversamplingFactor = value
                End Set
            End Property
            Public Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements Channels.IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = value
                End Set
            End Property
            Public Property Annotation As String Implements Channels.IChannel.Annotation
                Get
                    Return _annotation
                End Get
                Set(ByVal value As String)
                    _annotation = value
                End Set
            End Property
            Public Property Units As String Implements Channels.IChannel.Units
                Get
                    Return _units
                End Get
                Set(ByVal value As String)
                End Set
            End Property
            Public ReadOnly Property SupportedTypes As System.Collections.Generic.List(Of System.Type) Implements Channels.IChannel.SupportedTypes
                Get
                    Dim myList As List(Of Type)
                    myList = New List(Of Type)(_supportedTypes)
                    Return myList
                End Get
            End Property

            ''' <summary>
            ''' Any Integer is stored. 0 is the input setting used by the constructors.
            ''' </summary>
            Public Property Direction As Integer Implements Channels.IDigital.Direction
                Get
                    Return _iODirection
                End Get
                Set(ByVal value As Integer)
                    _iODirection = value
                End Set
            End Property

            Public ReadOnly Property Available As Integer Implements Channels.IIn.Available
                Get
                    Return CInt(_available)
                End Get

            End Property

            ''' <summary>
            ''' The setter copies the bounds into the existing object without checking them against
            ''' PossibleInputRanges.
            ''' </summary>
            Public Property InputRange As Range(Of Double) Implements Channels.IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _inputRange.Maximum = value.Maximum
                    _inputRange.Minimum = value.Minimum
                End Set
            End Property


            ''' <summary>
            ''' The setter stores the caller's Range object itself, not a copy.
            ''' </summary>
            Public Property Ports As Range(Of Integer) Implements Channels.IDigital.Ports
                Get
                    Return _ports
                End Get
                Set(ByVal value As Range(Of Integer))
                    _ports = value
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
            Public Property changedFlag As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return _changedFlag
                End Get
                Set(ByVal value As Boolean)
                    _changedFlag = value
                End Set
            End Property
            Public Property acquisitionMode As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return CByte(_acquisitionMode)
                End Get
                Set(ByVal value As Byte)
                End Set
            End Property
            Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    Return CByte(_gainIndex)
                End Get
                Set(ByVal value As Byte)
                    ' The code is stored without checking it against any list.
                    _gainIndex = value And 65535
                End Set
            End Property
            ''' <summary>
            ''' Reports 0, the position of the only range in the list.
            ''' </summary>
            Public Property InputRangeIndex As Integer Implements Channels.IIn.InputRangeIndex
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

                Set(ByVal value As String)

                    ' Same 5-character padding rule as for the analog channels.
                    If value.Length > 5 Then
                        _engineeringUnits = value.Substring(0, 5)
                    Else
                        If value.Length < 1 Then
                            _engineeringUnits = Space(5)
                        Else
                            _engineeringUnits = value & Space(5 - value.Length)
                        End If
                    End If
                End Set
            End Property

            Public Property euOffset As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(ByVal value As Double)
                    _euOffset = value
                End Set
            End Property

            Public Property euSlope As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(ByVal value As Double)
                    _euSlope = value
                End Set
            End Property

            Public Property mvFullScale As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return CByte(_mvFullScaleIndex)
                End Get

                Set(ByVal value As Byte)
                    _mvFullScaleIndex = value And 255
                End Set
            End Property

            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return CByte(_physicalChannel)
                End Get

                Set(ByVal value As Byte)
                    _physicalChannel = value And 255
                End Set
            End Property

            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return CByte(_thermocoupleIndex)
                End Get

                Set(ByVal value As Byte)
                    _thermocoupleIndex = value And 255
                End Set
            End Property

            Public Property windowOFfset As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(ByVal value As Single)
                    _windowOffset = value
                End Set
            End Property

            Public Property windowSlope As Single Implements IWelrovanChannel.windowSlope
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
                Set(ByVal value As Boolean)

                End Set
            End Property

            Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)

                End Set
            End Property

        End Class

        ''' <summary>
        ''' A counter input on port 3 with a range of 0 to 65536 counts. The device constructors
        ''' number it 10.
        ''' </summary>
        Private Class DI4718bxCounterIn
            Implements Channels.IChannel, Channels.IDigital, Channels.IIn, Channels.ICounter, IWelrovanChannel
            ''' <summary>
            ''' Channel number. The device constructors pass 10.
            ''' </summary>
            Dim _number As Integer
            Dim _dataRange As New Range(Of Double)(-32768.0, 32767.0)
            Dim _enabled As Boolean = False
            Dim _oversamplingFactor As Double = 0.0
            Dim _oversamplingMethod As KeyValuePair(Of Integer, String)
            Dim _sampleRate As Double = 1.0
            Dim _supportedTypes As New List(Of Type)
            Dim _available As Boolean = True

            ''' <summary>
            ''' Counter span from 0 to 65536 counts, and the only entry of _possibleInputRanges.
            ''' </summary>
            Dim _inputRange As New Range(Of Double)(0.0, 65536.0)
            Dim _possibleInputRanges As New List(Of Range(Of Double))
            Dim _iODirection As Integer
            Dim _annotation As String = "Cnts"
            Dim _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"},
                                                                                   {0, "Average/CIC"},
                                                                                   {1, "Max"},
                                                                                   {2, "Min"}}
            Dim _units As String = ""
            ''' <summary>
            ''' This channel reads port 3 only.
            ''' </summary>
            Dim _ports As New Range(Of Integer)(3, 3)
            Dim _changedFlag As Boolean = False
            Dim _windowSlope As Single = 1.0
            Dim _windowOffset As Single = 0.0
            Dim _euSlope As Double = 0.001220703125
            Dim _euOffset As Double = 0.0
            Dim _engineeringUnits As String = "Cnts"
            Dim _physicalChannel As Integer = 1
            Dim _mvFullScaleIndex As Integer = 0
            ''' <summary>
            ''' A gain code taken from DI4718bxModes. It must fit in a Byte for gGainIndex to report
            ''' it.
            ''' </summary>
            Dim _gainIndex As Integer = DI4718bxModes.Frequency_256
            Dim _acquisitionMode As Integer = DI4718bxModes.DIO_INPUT_WITH_RESET Or DI4718bxModes.DIO_DIRECTION
            Dim _thermocoupleIndex As Integer = 0

            Sub New(ByVal number As Integer)
                _number = number
                _possibleInputRanges.Add(New Range(Of Double)(0.0, 65536.0))
                _supportedTypes.Add(GetType(DI4718bxCounterIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _iODirection = 0 'input
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                ' 65536 / 16384 = 4 counts per step, with an offset of 65536 / 32768 = 2.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2.0 * 16384.0)
                _engineeringUnits = "Cnts"
                ' The physical channel equals the channel number, which is 10 when the device
                ' builds this channel.
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = DI4718bxModes.Frequency_256
                _acquisitionMode = DI4718bxModes.DIO_INPUT_WITH_RESET Or DI4718bxModes.DIO_DIRECTION
                _thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' Without a number argument, _number stays 0, and so does the physical channel.
            ''' </summary>
            Sub New()
                _possibleInputRanges.Add(New Range(Of Double)(0.0, 65536.0))
                _supportedTypes.Add(GetType(DI4718bxCounterIn))
                _iODirection = 0 'input
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2.0 * 16384.0)
                _engineeringUnits = "Cnts"
                _physicalChannel = Me.Number
                _mvFullScaleIndex = 0
                _gainIndex = DI4718bxModes.Frequency_256
                _acquisitionMode = DI4718bxModes.DIO_INPUT_WITH_RESET Or DI4718bxModes.DIO_DIRECTION
                _thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' Restores the constructor values. It returns 0, or -1 after logging an exception.
            ''' </summary>
            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize
                Dim returnCode As Integer = 0
                Try

                    _iODirection = 0 'input
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRange.Maximum = _possibleInputRanges(0).Maximum
                    _inputRange.Minimum = _possibleInputRanges(0).Minimum
                    _windowSlope = 1.0
                    _windowOffset = 0.0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2.0 * 16384.0)
                    _engineeringUnits = "Cnts"
                    _physicalChannel = Me.Number
                    _mvFullScaleIndex = 0
                    _gainIndex = DI4718bxModes.Frequency_256
                    _acquisitionMode = DI4718bxModes.DIO_INPUT_WITH_RESET Or DI4718bxModes.DIO_DIRECTION
                    _thermocoupleIndex = 0
                Catch ex As Exception
                    returnCode = -1
                    logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return returnCode
            End Function
            Public ReadOnly Property DataRange As Range(Of Double) Implements Channels.IChannel.DataRange
                Get
                    Return _dataRange
                End Get
            End Property

            Public Property Enabled As Boolean Implements Channels.IChannel.Enabled
                Get
                    Return _enabled
                End Get
                Set(ByVal value As Boolean)
                    _enabled = value
                End Set
            End Property
            Public ReadOnly Property Number As Integer Implements Channels.IChannel.Number
                Get
                    Return _number
                End Get
            End Property
            Public Property OversamplingFactor As Double Implements Channels.IChannel.OversamplingFactor
                Get
                    Return _oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    _oversamplingFactor = value
                End Set
            End Property
            Public Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements Channels.IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = value
                End Set
            End Property
            Public Property Annotation As String Implements Channels.IChannel.Annotation
                Get
                    Return _annotation
                End Get
                Set(ByVal value As String)
                    _annotation = value
                End Set
            End Property
            Public Property Units As String Implements Channels.IChannel.Units
                Get
                    Return _units
                End Get
                Set(ByVal value As String)
                End Set
            End Property
            Public ReadOnly Property SupportedTypes As System.Collections.Generic.List(Of System.Type) Implements Channels.IChannel.SupportedTypes
                Get
                    Dim myList As List(Of Type)
                    myList = New List(Of Type)(_supportedTypes)
                    Return myList
                End Get
            End Property
            Public Property Direction As Integer Implements Channels.IDigital.Direction
                Get
                    Return _iODirection
                End Get
                Set(ByVal value As Integer)
                End Set
            End Property

            Public ReadOnly Property Available As Integer Implements Channels.IIn.Available
                Get
                    Return CInt(_available)
                End Get

            End Property

            ''' <summary>
            ''' Reports the 0 to 65536 counter range set at construction.
            ''' </summary>
            Public Property InputRange As Range(Of Double) Implements Channels.IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                End Set
            End Property
            Public Property Ports As Range(Of Integer) Implements Channels.IDigital.Ports
                Get
                    Return _ports
                End Get
                Set(ByVal value As Range(Of Integer))
                    _ports = value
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


            Public Sub Reset() Implements Channels.ICounter.Reset

            End Sub
            Public Property changedFlag As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return _changedFlag
                End Get
                Set(ByVal value As Boolean)
                    _changedFlag = value
                End Set
            End Property
            Public Property acquisitionMode As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return CByte(_acquisitionMode)
                End Get
                Set(ByVal value As Byte)
                End Set
            End Property
            ''' <summary>
            ''' Reports the stored code, which only the constructors and Initialize set.
            ''' </summary>
            Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    Return CByte(_gainIndex)
                End Get
                Set(ByVal value As Byte)
                End Set
            End Property
            ''' <summary>
            ''' Reports 0, the position of the only range.
            ''' </summary>
            Public Property InputRangeIndex As Integer Implements Channels.IIn.InputRangeIndex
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

                Set(ByVal value As String)

                    ' Same 5-character padding rule as for the analog channels.
                    If value.Length > 5 Then
                        _engineeringUnits = value.Substring(0, 5)
                    Else
                        If value.Length < 1 Then
                            _engineeringUnits = Space(5)
                        Else
                            _engineeringUnits = value & Space(5 - value.Length)
                        End If
                    End If
                End Set
            End Property

            Public Property euOffset As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(ByVal value As Double)
                    _euOffset = value
                End Set
            End Property

            Public Property euSlope As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(ByVal value As Double)
                    _euSlope = value
                End Set
            End Property

            Public Property mvFullScale As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return CByte(_mvFullScaleIndex)
                End Get

                Set(ByVal value As Byte)
                    _mvFullScaleIndex = value And 255
                End Set
            End Property

            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return CByte(_physicalChannel)
                End Get

                Set(ByVal value As Byte)
                    _physicalChannel = value And 255
                End Set
            End Property

            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return CByte(_thermocoupleIndex)
                End Get

                Set(ByVal value As Byte)
                    _thermocoupleIndex = (value And 255)
                End Set
            End Property

            Public Property windowOFfset As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(ByVal value As Single)
                    _windowOffset = value
                End Set
            End Property

            Public Property windowSlope As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return _windowSlope
                End Get
                Set(ByVal value As Single)
                    _windowSlope = value
                End Set
            End Property

            ''' <summary>
            ''' Reports True, as the frequency channel does, while the analog and digital channels
            ''' report False.
            ''' </summary>
            Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
                Get
                    Return True
                End Get
                Set(ByVal value As Boolean)

                End Set
            End Property

            Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)

                End Set
            End Property
        End Class
        ''' <summary>
        ''' A frequency input on port 2 with ten ranges from 0 to 10000 Hz down to 0 to 10 Hz. The
        ''' device constructors number it 9. Enabling it puts FindClosestInterval into its
        ''' decimation mode and lowers MaxThroughput.
        ''' </summary>
        Private Class DI4718bxFrequencyIn
            Implements Channels.IChannel, Channels.IIn, Channels.IFrequency, Channels.IDigital, IWelrovanChannel
            ''' <summary>
            ''' Channel number. The device constructors pass 9, the position that MaxThroughput
            ''' reads.
            ''' </summary>
            Dim _number As Integer
            Dim _dataRange As New Range(Of Double)(-32768.0, 32767.0)
            Dim _enabled As Boolean = False
            Dim _oversamplingFactor As Double = 0.0
            Dim _oversamplingMethod As KeyValuePair(Of Integer, String)
            Dim _sampleRate As Double = 1.0
            Dim _supportedTypes As New List(Of Type)
            Dim _available As Boolean = True

            ''' <summary>
            ''' Each constructor and Initialize replace this with a new 0 to 10000 Hz range.
            ''' </summary>
            Dim _inputRange As New Range(Of Double)(0.0, 65536.0)
            Dim _iODirection As Integer
            ''' <summary>
            ''' Default rate of 10000 Hz, which maps to gain code 3 in _frequencyIndex.
            ''' </summary>
            Dim _rate As Double = 10000.0
            ''' <summary>
            ''' Ten ranges from 10000 Hz down to 10 Hz. The constructors build them in the same
            ''' order as _possibleGainIndexes.
            ''' </summary>
            Dim _possibleFrequencyRanges As New List(Of Range(Of Double))
            Dim _annotation As String = " "

            Dim _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"},
                                                                                   {0, "Average/CIC"},
                                                                                   {1, "Max"},
                                                                                   {2, "Min"}}
            ''' <summary>
            ''' Maps a rate in Hz to its gain code. From 10000 Hz down to 10 Hz, the codes 3 to 12
            ''' match _possibleGainIndexes and _possibleFrequencyRanges by position.
            ''' </summary>
            Dim _frequencyIndex As New Dictionary(Of Integer, Integer) From
                {{50000, 1},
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
            Dim _units As String = "Hz"
            ''' <summary>
            ''' This channel reads port 2 only.
            ''' </summary>
            Dim _ports As New Range(Of Integer)(2, 2)
            Dim _changedFlag As Boolean = False
            Dim _windowSlope As Single = 1.0
            Dim _windowOffset As Single = 0.0
            Dim _euSlope As Double = 0.001220703125
            Dim _euOffset As Double = 0.0
            Dim _engineeringUnits As String = "Hz"
            Dim _physicalChannel As Integer = 1
            Dim _mvFullScaleIndex As Integer = 0
            ''' <summary>
            ''' Code 3 is the 0 to 10000 Hz range, which matches the default _rate of 10000.
            ''' </summary>
            Dim _gainIndex As Integer = 3
            Dim _acquisitionMode As Integer = DI4718bxModes.Frequency_IN
            Dim _thermocoupleIndex As Integer = 0
            Dim _newGainFlag As Boolean = False
            Dim myConstants As New Header.Constants
            Dim _baseFrequency As Double = 10.0 * 10000.0
            ''' <summary>
            ''' Position in both _possibleFrequencyRanges and _possibleGainIndexes. Position 0
            ''' selects 0 to 10000 Hz and gain code 3.
            ''' </summary>
            Dim _inputRangeIndex As Integer = 0

            ''' <summary>
            ''' Gain codes listed by position. For example, code 6 sits at position 3 and selects
            ''' the 0 to 1000 Hz range.
            ''' </summary>
            Dim _possibleGainIndexes As New List(Of Integer) From
                {3, 4, 5, 6, 7, 8, 9, 10, 11, 12}

            ''' <summary>
            ''' Builds the ten frequency ranges, then sets the default 0 to 10000 Hz range with gain
            ''' code 3 and physical channel equal to the number.
            ''' </summary>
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

                _supportedTypes.Add(GetType(DI4718bxFrequencyIn))
                _iODirection = 0 'input
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(0.0, 10000.0)


                _windowSlope = 1.0
                _windowOffset = 0.0
                ' 10000 / 16384 = 0.6103515625 Hz per count, with an offset of 10000 / 32768 =
                ' 0.30517578125.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2.0 * 16384.0)
                _engineeringUnits = "Hz"
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = 3
                _acquisitionMode = DI4718bxModes.Frequency_IN
                _thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' Without a number argument, _number stays 0, and so does the physical channel.
            ''' </summary>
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

                _supportedTypes.Add(GetType(DI4718bxFrequencyIn))
                _iODirection = 0 'input
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(0.0, 10000.0)


                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2.0 * 16384.0)
                _engineeringUnits = "Hz"
                _physicalChannel = Me.Number
                _mvFullScaleIndex = 0
                _gainIndex = 3
                _acquisitionMode = DI4718bxModes.Frequency_IN
                _thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' Restores the defaults and returns 0, or -1 after logging an exception. It does not
            ''' reset _rate or _inputRangeIndex. It also replaces _inputRange with a new object, so
            ''' a range obtained earlier from InputRange no longer follows this channel.
            ''' </summary>
            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize
                Dim returnCode As Integer = 0
                Try

                    _iODirection = 0         'input

                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRange = New Range(Of Double)(0.0, 10000.0)


                    _windowSlope = 1.0
                    _windowOffset = 0.0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384.0
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / (2.0 * 16384.0)
                    _engineeringUnits = "Hz"
                    _physicalChannel = Me.Number
                    _mvFullScaleIndex = 0
                    _gainIndex = 3
                    _acquisitionMode = DI4718bxModes.Frequency_IN
                    _thermocoupleIndex = 0
                Catch ex As Exception
                    returnCode = -1
                    logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return returnCode
            End Function
            Public ReadOnly Property DataRange As Range(Of Double) Implements Channels.IChannel.DataRange
                Get
                    Return _dataRange
                End Get
            End Property

            Public Property Enabled As Boolean Implements Channels.IChannel.Enabled
                Get
                    Return _enabled
                End Get
                Set(ByVal value As Boolean)
                    _enabled = value
                End Set
            End Property
            Public ReadOnly Property Number As Integer Implements Channels.IChannel.Number
                Get
                    Return _number
                End Get
            End Property
            Public Property OversamplingFactor As Double Implements Channels.IChannel.OversamplingFactor
                Get
                    Return _oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    _oversamplingFactor = value
                End Set
            End Property
            Public Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements Channels.IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = value
                End Set
            End Property
            Public Property Annotation As String Implements Channels.IChannel.Annotation
                Get
                    Return _annotation
                End Get
                Set(ByVal value As String)
                    _annotation = value
                End Set
            End Property
            Public Property Units As String Implements Channels.IChannel.Units
                Get
                    Return _units
                End Get
                Set(ByVal value As String)
                End Set
            End Property
            Public ReadOnly Property SupportedTypes As System.Collections.Generic.List(Of System.Type) Implements Channels.IChannel.SupportedTypes
                Get
                    Dim myList As List(Of Type)
                    myList = New List(Of Type)(_supportedTypes)
                    Return myList
                End Get
            End Property
            Public Property Direction As Integer Implements Channels.IDigital.Direction
                Get
                    Return _iODirection
                End Get
                Set(ByVal value As Integer)
                End Set
            End Property

            Public ReadOnly Property Available As Integer Implements Channels.IIn.Available
                Get
                    Return CInt(_available)
                End Get

            End Property

            ''' <summary>
            ''' The setter copies the bounds without updating _inputRangeIndex or the gain code.
            ''' </summary>
            Public Property InputRange As Range(Of Double) Implements Channels.IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _inputRange.Maximum = value.Maximum
                    _inputRange.Minimum = value.Minimum
                End Set
            End Property
            Public Property Ports As Range(Of Integer) Implements Channels.IDigital.Ports
                Get
                    Return _ports
                End Get
                Set(ByVal value As Range(Of Integer))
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


            Public Property Rate As Double Implements Channels.IFrequency.Rate
                Get
                    Return _rate
                End Get
                Set(ByVal value As Double)
                    _rate = value
                    ' The rate must be one of the table keys after rounding to an Integer. Any
                    ' other value makes the Dictionary lookup throw KeyNotFoundException. Only
                    ' _gainIndex is updated here.
                    _gainIndex = _frequencyIndex(CInt(_rate))

                End Set
            End Property


            ''' <summary>
            ''' Returns the same list object as PossibleInputRanges.
            ''' </summary>
            Public ReadOnly Property SupportedFrequencyRanges As List(Of Range(Of Double)) Implements Channels.IFrequency.SupportedFrequencyRanges
                Get
                    Return _possibleFrequencyRanges
                End Get
            End Property

            Public Property changedFlag As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return _changedFlag
                End Get
                Set(ByVal value As Boolean)
                    _changedFlag = value
                End Set
            End Property
            Public Property acquisitionMode As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return CByte(_acquisitionMode)
                End Get
                Set(ByVal value As Byte)
                End Set
            End Property
            Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    ' This reports the code at _inputRangeIndex, which setting Rate does not
                    ' change.
                    Return CByte(_possibleGainIndexes(_inputRangeIndex))
                End Get
                Set(ByVal value As Byte)
                    Dim isLegalGain As Boolean = False
                    Dim i As Integer = 0

                    ' Codes outside 3 to 12, including 1 and 2 from the rate table, fall back to
                    ' index 0, which is 0 to 10000 Hz.
                    _gainIndex = value And 65535
                    For i = 0 To _possibleGainIndexes.Count - 1

                        If _gainIndex = _possibleGainIndexes(i) Then
                            isLegalGain = True
                            Exit For
                        End If
                    Next

                    If isLegalGain Then
                        _inputRangeIndex = i

                    Else
                        _inputRangeIndex = 0
                    End If
                    ' Updates the current range in place. euSlope and euOffset keep their old
                    ' values.
                    _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                    _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
                End Set
            End Property
            ''' <summary>
            ''' Changing the index alters what gGainIndex reports, but it leaves _inputRange and
            ''' _gainIndex unchanged.
            ''' </summary>
            Public Property InputRangeIndex As Integer Implements Channels.IIn.InputRangeIndex
                Get
                    Return _inputRangeIndex
                End Get
                Set(ByVal index As Integer)
                    If index >= 0 And index < Me.PossibleInputRanges.Count Then
                        _inputRangeIndex = index
                    End If
                End Set
            End Property
            Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get

                Set(ByVal value As String)

                    ' Same 5-character padding rule as for the analog channels.
                    If value.Length > 5 Then
                        _engineeringUnits = value.Substring(0, 5)
                    Else
                        If value.Length < 1 Then
                            _engineeringUnits = Space(5)
                        Else
                            _engineeringUnits = value & Space(5 - value.Length)
                        End If
                    End If
                End Set
            End Property

            Public Property euOffset As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(ByVal value As Double)
                    _euOffset = value
                End Set
            End Property

            Public Property euSlope As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(ByVal value As Double)
                    _euSlope = value
                End Set
            End Property

            Public Property mvFullScale As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return CByte(_mvFullScaleIndex)
                End Get

                Set(ByVal value As Byte)
                    _mvFullScaleIndex = value And 255
                End Set
            End Property

            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return CByte(_physicalChannel)
                End Get

                Set(ByVal value As Byte)
                    _physicalChannel = value And 255
                End Set
            End Property

            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return CByte(_thermocoupleIndex)
                End Get
                Set(ByVal value As Byte)
                    _thermocoupleIndex = (value And 255)
                End Set
            End Property

            Public Property windowOFfset As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(ByVal value As Single)
                    _windowOffset = value
                End Set
            End Property

            Public Property windowSlope As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return _windowSlope
                End Get
                Set(ByVal value As Single)
                    _windowSlope = value
                End Set
            End Property

            ''' <summary>
            ''' Reports True, as the counter channel does.
            ''' </summary>
            Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
                Get
                    Return True
                End Get
                Set(ByVal value As Boolean)

                End Set
            End Property

            Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)

                End Set
            End Property

        End Class

    End Class
End Namespace
