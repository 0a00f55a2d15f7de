Imports System.Net.Sockets
Imports System.Net
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Storage
Imports WindowsApplication1.Pribero.Trigger
Imports WindowsApplication1.Pribero.Channels
Imports LibUsbDotNet.LibUsb
Imports LibUsbDotNet.Main

Namespace Pribero.Devices


    ''' <summary>
    ''' Device model for the DI-4008, reached either over USB through a LibUSBConnection or over
    ''' Ethernet through a UDPConnection. Its constructors lay out eight analog channels, one
    ''' digital, one frequency and one counter channel. The burst divider, decimation and averaging
    ''' fields together define the sample interval. The hardware revision, firmware revision and key
    ''' are read from the device on first use and then cached. Storage, trigger and timed-recording
    ''' settings are plain fields behind the IStorage, ITrigger and ITimedStorage properties.
    ''' </summary>
    Public Class DI4008
        Implements IDevice, IStorage, ITrigger, ITimedStorage

#Region "Constants"

        ''' <summary>
        ''' The model string that _ModelNumber holds by default and that the three USB constructors
        ''' set. The UDP constructor replaces it with "DI-4008E", so ModelNumber tells the two
        ''' transports apart.
        ''' </summary>
        Friend Const ModelName As String = "DI-4008"
        ''' <summary>
        ''' The 60 MHz base clock. One tick is 1/60000000 s, so 60000 ticks make 1 ms.
        ''' </summary>
        Friend Const BASE_CLOCK_FREQUENCY As Double = 60000000

        ''' <summary>
        ''' The sample interval is burst counter * decimation * averaging ticks of
        ''' BASE_CLOCK_FREQUENCY. These constants bound each factor for the interval search and for
        ''' SampleIntervalRange.
        ''' </summary>
        Friend Const MAX_BURST_COUNTER As Integer = 30000
        ''' <summary>
        ''' Also the first burst count that FindClosestInterval1 and FindClosestInterval3 try, and
        ''' the burst factor of the shortest interval that GetSampleIntervalRange reports.
        ''' FindClosestInterval instead starts its scan from its own local freqMin, which also holds
        ''' 10000, so changing this constant does not move that scan.
        ''' </summary>
        Friend Const MIN_BURST_COUNTER As Integer = 10000
        ''' <summary>
        ''' Bounds decimation in FindClosestInterval and GetSampleIntervalRange, and sets the
        ''' averaging size in FindClosestInterval1. FindClosestInterval1 also repeats the bound as a
        ''' literal 512 inside its loop, so a change here has to be made there as well.
        ''' </summary>
        Friend Const MAX_DEC_VALUE As Integer = 512
        Friend Const MIN_DEC_VALUE As Integer = 1
        ''' <summary>
        ''' Largest averaging value. FindClosestInterval also copies it into freqMax as the
        ''' 40000-per-second limit on total channel rate when a frequency channel is enabled, so
        ''' changing it moves that limit too.
        ''' </summary>
        Friend Const MAX_DECA_VALUE As Integer = 40000
        Friend Const MIN_DECA_VALUE As Integer = 1


        ''' <summary>
        ''' Total samples per second. MaxThroughput switches to the lower limit when the frequency
        ''' channel is enabled.
        ''' </summary>
        Friend Const MAX_THROUGHPUT As Double = 160000.0
        ''' <summary>
        ''' Returned by MaxThroughput when the frequency channel is enabled. FindClosestInterval
        ''' takes its own 40000 limit from MAX_DECA_VALUE, not from this constant, so the two have
        ''' to be changed separately.
        ''' </summary>
        Friend Const MAX_THROUGHPUT_WITH_RATE As Double = 40000.0

        Friend Const MIN_BURST_COUNTER_WITH_RATE As Integer = 10000
        ''' <summary>
        ''' Hardware thresholds are compared with the revision string parsed as hex: 80 is "50", 65
        ''' is "41" and 256 is "100".
        ''' </summary>
        Friend Const HARDWARE_REV_RECORD_ON_PU_SUPPORTED As Integer = 80
        ''' <summary>
        ''' The same value as MAX_DEC_VALUE (512). DecimationFactor clamps to it.
        ''' </summary>
        Friend Const _maxDecimationFactor As Integer = &H200
        Friend Const HARDWARE_REV_STAND_ALONE_SUPPORTED As Integer = 65
        Friend Const HARDWARE_REV_ETHERNET_SUPPORTED As Integer = 256
        ''' <summary>
        ''' Compared with the firmware string, which is the hex reply divided by 100.
        ''' </summary>
        Friend Const FIRMWARE_REV_UTC_SUPPORTED As Single = 1.39F

#End Region

#Region "Member Var"

        ''' <summary>
        ''' The accepted divider range, 375 to 65535, is set in every constructor. BurstRateDivider
        ''' ignores values outside it.
        ''' </summary>
        Friend _burstRateDividerRange As New Range(Of Integer)
        Private _Description As String
        Private _Running As Boolean
        ''' <summary>
        ''' The transport for every device query. FirmwareRev, HardwareRev, GetKey and
        ''' SendCommandWithEcho test its runtime type with TypeOf to pick the USB or the UDP branch.
        ''' EthernetSupported instead compares the exact type.
        ''' </summary>
        Public WithEvents _Connection As IConnection
        ''' <summary>
        ''' Created together with the object. Within this class it is read only by GetHardwareRev2,
        ''' which polls its Available count.
        ''' </summary>
        Public WithEvents _UDPListener As New UdpClient()
        Friend _commandBuffer() As Byte
        Private _acquiring As Boolean = False
        Private _DataBuffer As Int16()
        Private _asciData As String = ""
        ''' <summary>
        ''' Each constructor fills a new list. SerialNumber hands out this same list, so a caller's
        ''' additions or removals change this device's serials directly.
        ''' </summary>
        Friend _serialNumber As List(Of String)
        Private _dllName As String
        ''' <summary>
        ''' Device status code. The UDP constructor writes 0. GetSerialNumber writes 2 when its
        ''' outer handler catches an exception. The Status setter can write any value.
        ''' </summary>
        Friend _status As Integer = 0
        Private _ModelNumber As String = ModelName

        ''' <summary>
        ''' Key cache. While it holds an empty string, every Key read asks the device again through
        ''' GetKey.
        ''' </summary>
        Friend _key As String = ""
        ''' <summary>
        ''' Of the four channel ranges, only this one drives channel creation. The constructors' For
        ''' loop runs from its Minimum to its Maximum inclusive, so 0 to 7 gives eight analog
        ''' channels.
        ''' </summary>
        Private _analogChannelsRange As New Range(Of Integer)
        Private _digitalChannelsRange As New Range(Of Integer)
        Private _rateChannelsRange As New Range(Of Integer)
        Private _counterChannelsRange As New Range(Of Integer)
        ''' <summary>
        ''' The UDP constructor changes this to 10 ms, but the three counters below keep their
        ''' defaults. SampleInterval therefore still reads 60000 * 1 * 1 ticks, which is 1 ms, until
        ''' SetSampleInterval runs.
        ''' </summary>
        Private _sampleInterval As Double = 0.001
        ''' <summary>
        ''' SetSampleInterval writes this field directly and so bypasses the 512 clamp in
        ''' DecimationFactor. Its search keeps decimation within 1 to 512 for any candidate it
        ''' accepts.
        ''' </summary>
        Private _decimationFactor As Integer = 1
        ''' <summary>
        ''' Default of 60000 ticks. SetSampleInterval writes this field directly, so the 375 to
        ''' 65535 check in BurstRateDivider does not run for searched values. The search itself
        ''' picks burst counts from 10000 to 30000.
        ''' </summary>
        Private _burstrateDivider As Integer = 60000
        ''' <summary>
        ''' Also written directly by SetSampleInterval. The search can pick averaging values up to
        ''' MAX_DECA_VALUE (40000), which is above the 32767 cap that the AveragingCounter setter
        ''' applies.
        ''' </summary>
        Private _averagingCounter As Integer = 1
        ''' <summary>
        ''' &amp;H7FFF is 32767, the ceiling the AveragingCounter setter clamps to.
        ''' </summary>
        Private _maxAveragingCounter As Integer = &H7FFF
        ''' <summary>
        ''' Raw revision text from the device, cached on the first HardwareRev read.
        ''' StandaloneSupported, RecordOnPUSupported and EthernetSupported parse it as hex each time
        ''' they use it, so it is kept as text rather than converted once to a number.
        ''' </summary>
        Private _HardwareRev As String = ""
        Private _StandaloneFlag As Boolean = False
        Private _connectionType As System.Type
        Private _ethernetSupportedFlag As Boolean = False
        ''' <summary>
        ''' Default file format. It is stored and returned as set, with no device query.
        ''' </summary>
        Private _fileFormat As FileFormat = FileFormat.WHC
        Private _fileSize As Long = 0
        Private _recordingLength As Long = 0
        Private _recordingMode As RecordingMode
        ''' <summary>
        ''' Held as Integer while HeaderSize exposes a Long, so the Long is narrowed on assignment.
        ''' 1536 is the starting size.
        ''' </summary>
        Private _headerSize As Integer = 1536

        ''' <summary>
        ''' The trigger fields from here down to _triggerEnabled back the ITrigger properties as
        ''' plain storage. Nothing in this class checks them or sends them to the device.
        ''' </summary>
        Private _triggerChannel As Integer = 0
        Private _triggerIndex As Integer = 0
        Private _triggerHysteresis As Double = 0
        Private _triggerLevel As Double = 0
        Private _postTriggerLength As UInteger = 0
        Private _preTriggerLength As UInteger = 0
        Private _triggerReArm As Boolean = False
        Private _TriggerSlope As Integer = 0
        Private _triggerUnits As String = ""
        ''' <summary>
        ''' An Integer, not a Boolean. The Enabled property stores and returns it without
        ''' interpreting the value.
        ''' </summary>
        Private _triggerEnabled As Integer = 0
        ''' <summary>
        ''' Starts empty and is filled by each constructor from HYSTERESIS_VALUES.
        ''' PossibleHysteresisValues returns this list itself.
        ''' </summary>
        Private _possibleHysteresisValues As New List(Of Double)
        Private _remoteStorageEnabled As Integer = 0
        Private _remoteStorageLevel As Integer = 0
        Private _viewerAvailable As Boolean = False

        ''' <summary>
        ''' Firmware revision cache, filled on the first FirmwareRev read with the text
        ''' GetFirmwareRev builds. LocaltimeSupported parses that text as a number.
        ''' </summary>
        Private _firwareRev As String = ""
        ''' <summary>
        ''' Nothing in this class assigns it, so sampleIntervalMode reads 0.
        ''' </summary>
        Private _sampleIntervalMode As Integer = 0
        ''' <summary>
        ''' Recomputed on each RecordOnPUSupported read, as _StandaloneFlag and
        ''' _ethernetSupportedFlag are for their properties. These fields only keep the last result
        ''' and are not consulted before recomputing.
        ''' </summary>
        Private _recordOnPUSupportedFlag As Boolean = False
        ''' <summary>
        ''' Starts True and changes only through SyncSupported. No device query sets it.
        ''' </summary>
        Private _syncSupportedFlag As Boolean = True
        ''' <summary>
        ''' Each constructor sets both times to Now again, so the timed window starts at
        ''' construction time until a caller sets it.
        ''' </summary>
        Private _startDateTime As Date = Now
        Private _endDateTime As Date = Now
        Private _dailyRecordFlag As Boolean = False
        Private _timedStorageFlag As Boolean = False
        Private _UTCSupportFlag As Boolean = False
        ''' <summary>
        ''' Defaults to True and changes only through UTCFlag. It does not depend on UTCSupportFlag.
        ''' </summary>
        Private _UTCFlag As Boolean = True

        Private _recordOnPowerUpFlag As Boolean = False

        ''' <summary>
        ''' Owned by the device. Channels hands out copies of this list, while FindClosestInterval
        ''' and FindClosestInterval4 iterate the field itself. The channel objects are shared either
        ''' way, so enable flags set through a copy are seen here.
        ''' </summary>
        Private _Channels As New List(Of IChannel)

        ''' <summary>
        ''' Only the values are used. Constructors copy them, in enumeration order, into
        ''' _possibleHysteresisValues.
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


#End Region

#Region "AHU Constructors"

        ''' <summary>
        ''' Uses the given connection as is and keeps a single serial number.
        ''' </summary>
        Public Sub New(ByVal myConnection As WindowsApplication1.Pribero.Connections.LibUSBConnection, ByVal serialNumber As String, ByVal pid As Integer)
            ' The connection is stored as given. Nothing in this constructor opens it or talks to
            ' the device, so the revisions and the key are fetched on their first read.
            Me._Connection = myConnection
            Me._Description = ""
            Me._Running = False
            Me._acquiring = False
            ' A new single-entry list, owned by this device until SerialNumber's setter replaces
            ' it.
            Me._serialNumber = New List(Of String)
            Me._serialNumber.Add(serialNumber)
            Me._ModelNumber = ModelName
            ' Every constructor sets the same four channel ranges. Only this analog range is read
            ' back, by the For loop below.
            Me._analogChannelsRange = New Range(Of Integer)(0, 7)
            Me._digitalChannelsRange = New Range(Of Integer)(0, 6)
            Me._rateChannelsRange = New Range(Of Integer)(1, 1)
            Me._counterChannelsRange = New Range(Of Integer)(1, 1)
            ' The bounds that the BurstRateDivider setter checks. Each constructor sets them
            ' itself; the field declaration gives none.
            Me._burstRateDividerRange = New Range(Of Integer)(375, 65535)

            ' The timed-recording window starts at construction time, with daily and timed
            ' recording off.
            Me._startDateTime = Now
            Me._endDateTime = Now
            Me._dailyRecordFlag = False
            Me._timedStorageFlag = False


            Dim channelNumber As Integer
            Dim newChannel As IChannel

            ' After the loop VB leaves channelNumber at Maximum + 1, so the digital channel gets
            ' 8, the frequency channel 9 and the counter 10. MaxThroughput reads Channels(9) as
            ' the frequency channel, so this order must not change.
            For channelNumber = Me._analogChannelsRange.Minimum To Me._analogChannelsRange.Maximum
                ' Each analog channel takes its loop index as both Number and physical channel, so
                ' channel i sits at index i of _Channels.
                newChannel = New DI4008AnalogIn(channelNumber)
                Me._Channels.Add(newChannel)
            Next
            newChannel = New DI4008DigitalIn(channelNumber)
            Me._Channels.Add(newChannel)
            channelNumber += 1

            newChannel = New DI4008FrequencyIn(channelNumber)
            Me._Channels.Add(newChannel)
            channelNumber += 1

            newChannel = New DI4008CounterIn(channelNumber)
            Me._Channels.Add(newChannel)

            ' Cleared before filling, so the list holds exactly the 16 table values.
            Me._possibleHysteresisValues.Clear()
            For Each hysV As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
                Me._possibleHysteresisValues.Add(hysV.Value)
            Next
        End Sub

#End Region

#Region "libUSB constructor"
        ''' <summary>
        ''' serialNumber must hold at least one entry. The first opens the connection, and all
        ''' entries are copied into this device's own list.
        ''' </summary>
        Public Sub New(ByVal myUSBDevice As LibUsbDotNet.Main.UsbRegistry, ByVal serialNumber As List(Of String))
            ' The first entry both opens the LibUSBConnection and becomes the first stored serial.
            ' An empty list throws here, before any other field is set.
            Me._Connection = New LibUSBConnection(myUSBDevice, serialNumber.Item(0))
            Me._Description = ""
            Me._Running = False
            Me._acquiring = False
            Me._serialNumber = New List(Of String)
            ' Entries are copied one by one into a new list, so later changes to the caller's list
            ' do not reach this device.
            For Each sn As String In serialNumber
                Me._serialNumber.Add(sn)
            Next

            Me._ModelNumber = ModelName
            ' Ranges, divider bounds and timed-storage defaults are the same as in the first
            ' constructor.
            Me._analogChannelsRange = New Range(Of Integer)(0, 7)
            Me._digitalChannelsRange = New Range(Of Integer)(0, 6)
            Me._rateChannelsRange = New Range(Of Integer)(1, 1)
            Me._counterChannelsRange = New Range(Of Integer)(1, 1)
            Me._burstRateDividerRange = New Range(Of Integer)(375, 65535)
            Me._startDateTime = Now
            Me._endDateTime = Now
            Me._dailyRecordFlag = False
            Me._timedStorageFlag = False


            Dim channelNumber As Integer
            Dim newChannel As IChannel

            ' Same layout as the first constructor: analog 0 to 7, digital 8, frequency 9, counter
            ' 10. MaxThroughput depends on it.
            For channelNumber = Me._analogChannelsRange.Minimum To Me._analogChannelsRange.Maximum
                newChannel = New DI4008AnalogIn(channelNumber)
                Me._Channels.Add(newChannel)
            Next
            newChannel = New DI4008DigitalIn(channelNumber)
            Me._Channels.Add(newChannel)
            channelNumber += 1

            newChannel = New DI4008FrequencyIn(channelNumber)
            Me._Channels.Add(newChannel)
            channelNumber += 1

            newChannel = New DI4008CounterIn(channelNumber)
            Me._Channels.Add(newChannel)

            ' Same refill as the first constructor. The list is already empty from its field
            ' initializer when this runs.
            Me._possibleHysteresisValues.Clear()
            For Each hysV As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
                Me._possibleHysteresisValues.Add(hysV.Value)
            Next

        End Sub
#End Region

#Region "libUSB constructor"
        ''' <summary>
        ''' Builds its own LibUSBConnection from the registry entry and the one serial. It then sets
        ''' the same fields and channel layout as the list-taking constructor.
        ''' </summary>
        Public Sub New(ByVal myUSBDevice As LibUsbDotNet.Main.UsbRegistry, ByVal serialNumber As String)
            Me._Connection = New LibUSBConnection(myUSBDevice, serialNumber)
            Me._Description = ""
            Me._Running = False
            Me._acquiring = False
            Me._serialNumber = New List(Of String)
            ' Only this serial is stored.
            Me._serialNumber.Add(serialNumber)

            Me._ModelNumber = ModelName
            Me._analogChannelsRange = New Range(Of Integer)(0, 7)
            Me._digitalChannelsRange = New Range(Of Integer)(0, 6)
            Me._rateChannelsRange = New Range(Of Integer)(1, 1)
            Me._counterChannelsRange = New Range(Of Integer)(1, 1)
            Me._burstRateDividerRange = New Range(Of Integer)(375, 65535)
            Me._startDateTime = Now
            Me._endDateTime = Now
            Me._dailyRecordFlag = False
            Me._timedStorageFlag = False

            Dim channelNumber As Integer
            Dim newChannel As IChannel

            ' Same layout as the other constructors: analog 0 to 7, digital 8, frequency 9,
            ' counter 10.
            For channelNumber = Me._analogChannelsRange.Minimum To Me._analogChannelsRange.Maximum
                newChannel = New DI4008AnalogIn(channelNumber)
                Me._Channels.Add(newChannel)
            Next
            newChannel = New DI4008DigitalIn(channelNumber)
            Me._Channels.Add(newChannel)
            channelNumber += 1

            newChannel = New DI4008FrequencyIn(channelNumber)
            Me._Channels.Add(newChannel)
            channelNumber += 1

            newChannel = New DI4008CounterIn(channelNumber)
            Me._Channels.Add(newChannel)
            Me._possibleHysteresisValues.Clear()
            For Each hysV As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
                Me._possibleHysteresisValues.Add(hysV.Value)
            Next

        End Sub
#End Region

#Region "UDP Constructor"
        ''' <summary>
        ''' Ethernet variant. It reports model DI-4008E, defaults to a 10 ms interval and takes its
        ''' serial number from the connection. Any exception during setup is swallowed, leaving only
        ''' the fields set before it.
        ''' </summary>
        Public Sub New(ByVal myConnection As UDPConnection)


            Dim channelNumber As Integer
            Dim newChannel As IChannel

            ' Everything sits inside the Try. If a step throws after the first channels were
            ' added, the frequency channel may be absent, and MaxThroughput's read of Channels(9)
            ' then throws.
            Try
                Me._Connection = myConnection
                Me._Description = ""
                Me._Running = False
                Me._acquiring = False
                Me._ModelNumber = "DI-4008E"
                Me._serialNumber = New List(Of String)
                ' Taken from the connection's _SerialNumber field as it stands now. No "info 6"
                ' query is made here.
                Me._serialNumber.Add(myConnection._SerialNumber)
                ' Only the stored field changes. The counters keep 60000 * 1 * 1, so
                ' SampleInterval reads 1 ms until SetSampleInterval is called.
                Me._sampleInterval = 1 / 100
                Me._analogChannelsRange = New Range(Of Integer)(0, 7)
                Me._digitalChannelsRange = New Range(Of Integer)(0, 6)
                Me._rateChannelsRange = New Range(Of Integer)(1, 1)
                Me._counterChannelsRange = New Range(Of Integer)(1, 1)
                Me._burstRateDividerRange = New Range(Of Integer)(375, 65535)
                Me._status = 0

                Me._startDateTime = Now
                Me._endDateTime = Now
                Me._dailyRecordFlag = False
                Me._timedStorageFlag = False

                ' Same layout as the other constructors: analog 0 to 7, digital 8, frequency 9,
                ' counter 10.
                For channelNumber = Me._analogChannelsRange.Minimum To Me._analogChannelsRange.Maximum
                    newChannel = New DI4008AnalogIn(channelNumber)
                    Me._Channels.Add(newChannel)
                Next
                newChannel = New DI4008DigitalIn(channelNumber)
                Me._Channels.Add(newChannel)
                channelNumber += 1

                newChannel = New DI4008FrequencyIn(channelNumber)
                Me._Channels.Add(newChannel)
                channelNumber += 1

                newChannel = New DI4008CounterIn(channelNumber)
                Me._Channels.Add(newChannel)
                Me._possibleHysteresisValues.Clear()
                For Each hysV As KeyValuePair(Of Integer, Integer) In HYSTERESIS_VALUES
                    Me._possibleHysteresisValues.Add(hysV.Value)
                Next

            Catch ex As Exception
                Dim msg As String = ex.Message
            End Try

        End Sub

#End Region

#Region "Properties"
        ''' <summary>
        ''' Replacing the connection does not clear the cached firmware revision, hardware revision
        ''' or key.
        ''' </summary>
        Public Property Connection() As IConnection Implements IDevice.Connection
            Get
                Return Me._Connection
            End Get
            Set(ByVal value As IConnection)
                Me._Connection = value
            End Set
        End Property
        ''' <summary>
        ''' Private, so it is reachable only through an IDevice reference.
        ''' </summary>
        Private ReadOnly Property sampleIntervalMode() As Integer Implements IDevice.sampleIntervalMode
            Get
                Return Me._sampleIntervalMode
            End Get
        End Property
        ''' <summary>
        ''' Reads come from the counters through GetSampleInterval, so assigning this property alone
        ''' does not change what is read back. SetSampleInterval is what updates the counters.
        ''' </summary>
        Public Property SampleInterval() As Double Implements IDevice.SampleInterval
            Get
                Return Me.GetSampleInterval()
            End Get
            Set(ByVal value As Double)
                Me._sampleInterval = value
            End Set
        End Property
        Public ReadOnly Property SampleIntervalRange() As Range(Of Double) Implements IDevice.SampleIntervalRange
            Get
                ' Each read builds a new Range, so changing the bounds of a returned range does
                ' not affect later reads.
                Return Me.GetSampleIntervalRange()
            End Get
        End Property
        Public Property DecimationFactor() As Integer Implements IDevice.DecimationFactor

            Get
                Return Me._decimationFactor
            End Get
            Set(ByVal value As Integer)
                ' Values above 512 (&H200) are clamped to 512. Smaller values are stored
                ' unchanged.
                If value > _maxDecimationFactor Then
                    Me._decimationFactor = _maxDecimationFactor
                Else
                    ' There is no lower bound. 0 or a negative value is stored as given, and
                    ' GetSampleInterval then returns 0 or a negative interval.
                    Me._decimationFactor = value
                End If

            End Set
        End Property
        Public Property AveragingCounter() As Integer Implements IDevice.AveragingCounter

            Get
                Return Me._averagingCounter
            End Get
            Set(ByVal value As Integer)
                ' Only the upper bound is enforced: 40000 becomes 32767, while 0 or a negative
                ' value is stored unchanged.
                If (value > Me._maxAveragingCounter) Then
                    Me._averagingCounter = Me._maxAveragingCounter
                Else
                    Me._averagingCounter = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Not part of IDevice. This setter is the only place in the class that checks
        ''' _burstRateDividerRange.
        ''' </summary>
        Public Property BurstRateDivider() As Integer
            Get
                Return Me._burstrateDivider
            End Get
            Set(ByVal value As Integer)
                ' Values outside 375 to 65535 are ignored without notice, and the previous divider
                ' stays.
                If Me._burstRateDividerRange.ContainsValue(value) Then
                    Me._burstrateDivider = value
                End If
            End Set
        End Property
        Public ReadOnly Property IsRunning() As Boolean Implements IDevice.IsRunning
            Get
            End Get
        End Property
        ''' <summary>
        ''' Reevaluated on every read against the current HardwareRev text, which may query the
        ''' device when its cache is empty.
        ''' </summary>
        Public ReadOnly Property StandaloneSupported() As Boolean Implements IDevice.StandaloneSupported
            Get
                ' The revision string is parsed as hexadecimal. "41" is 65 and meets the
                ' stand-alone threshold; "40" is 64 and does not.
                If Val("&H" & Me.HardwareRev) >= DI4008.HARDWARE_REV_STAND_ALONE_SUPPORTED Then
                    Me._StandaloneFlag = True
                Else
                    Me._StandaloneFlag = False
                End If
                Return Me._StandaloneFlag
            End Get
        End Property
        ''' <summary>
        ''' Recomputed on every read. OrElse skips the HardwareRev read for an exact UDPConnection.
        ''' For other connections, reading HardwareRev in the condition may itself open and close
        ''' the connection before the "info E" exchange starts.
        ''' </summary>
        Public ReadOnly Property EthernetSupported() As Boolean Implements IDevice.EthernetSupported
            Get
                Dim wasConnected As Boolean = False
                ' Over UDP Ethernet is supported. Over USB it needs a hex revision of at least "100"
                ' (256). Over USB the device is also asked with "info E", and any "1" in the
                ' one-character reply counts as supported.
                If Me._Connection.GetType() Is GetType(UDPConnection) OrElse (Val("&H" & Me.HardwareRev) >= DI4008.HARDWARE_REV_ETHERNET_SUPPORTED) Then
                    ' Any connection that is not exactly UDPConnection is cast to
                    ' LibUSBConnection. A connection of any other type makes that cast throw.
                    If Me._Connection.GetType() Is GetType(UDPConnection) Then
                        Me._ethernetSupportedFlag = True
                    Else
                        ' Opens USB only if it is closed, and closes it again only in that case,
                        ' so the caller's connection state is left as it was.
                        If Not CType(_Connection, LibUSBConnection).IsConnected Then
                            CType(_Connection, LibUSBConnection).Connect()
                        Else
                            wasConnected = True
                        End If
                        Dim infoCmmd As String = "info E"
                        ' One reply character with a 200 ms wait. A failed exchange comes back
                        ' from SendCommandWithEcho as "", which holds no "1" and so counts as
                        ' unsupported.
                        Dim infoStr As String = SendCommandWithEcho(infoCmmd, 1, 200)
                        If infoStr.Contains("1") Then
                            Me._ethernetSupportedFlag = True
                        Else
                            Me._ethernetSupportedFlag = False
                        End If
                        If Not wasConnected Then
                            CType(_Connection, LibUSBConnection).Disconnect()

                        End If
                    End If
                Else
                    ' Reached for connections that are not exactly UDPConnection and whose
                    ' revision is below hex "100". No "info E" query is sent in that case.
                    Me._ethernetSupportedFlag = False
                End If
                Return Me._ethernetSupportedFlag
            End Get
        End Property
        ''' <summary>
        ''' Stored only. Nothing here checks the device.
        ''' </summary>
        Public Property SyncSupported() As Boolean

            Get
                Return Me._syncSupportedFlag
            End Get
            Set(ByVal value As Boolean)
                Me._syncSupportedFlag = value
            End Set
        End Property
        Public ReadOnly Property RecordOnPUSupported() As Boolean Implements IDevice.RecordOnPUSupported
            Get
                ' Also parsed as hex: record on power-up needs revision "50" (80) or above.
                If Val("&H" & Me.HardwareRev) >= DI4008.HARDWARE_REV_RECORD_ON_PU_SUPPORTED Then
                    Me._recordOnPUSupportedFlag = True
                Else
                    Me._recordOnPUSupportedFlag = False
                End If
                Return Me._recordOnPUSupportedFlag
            End Get
        End Property
        ''' <summary>
        ''' Returns and replaces the list itself, not a copy.
        ''' </summary>
        Public Property SerialNumber() As List(Of String) Implements IDevice.SerialNumber
            Get
                Return Me._serialNumber
            End Get
            Set(ByVal value As List(Of String))
                Me._serialNumber = value
            End Set
        End Property
        Public Property Status() As Integer Implements IDevice.Status
            Get
                Return Me._status
            End Get
            Set(ByVal value As Integer)
                Me._status = value
            End Set
        End Property
        Public ReadOnly Property Key() As String Implements IDevice.Key

            Get
                ' The key is fetched once and cached. An empty result is fetched again on the next
                ' read.
                If Me._key = "" Then
                    Me._key = Me.GetKey()
                End If
                Return Me._key
            End Get

        End Property
        ''' <summary>
        ''' The fixed 60 MHz clock. Every interval calculation in this class divides a tick product
        ''' by it.
        ''' </summary>
        Public ReadOnly Property BaseClockFrequency() As Double Implements IDevice.BaseClockFrequency
            Get
                Return BASE_CLOCK_FREQUENCY
            End Get
        End Property
        ''' <summary>
        ''' "DI-4008" from the USB constructors, "DI-4008E" from the UDP one.
        ''' </summary>
        Public ReadOnly Property ModelNumber() As String Implements IDevice.ModelNumber
            Get
                Return Me._ModelNumber
            End Get
        End Property
        ''' <summary>
        ''' The setter discards its value, so the revision can only come from the device.
        ''' </summary>
        Public Property FirmwareRev() As String Implements IDevice.FirmwareRev
            Get
                ' An empty cache triggers a device query on every read, so a failed read is
                ' retried next time. A "timeout" result is reset to empty for the same reason.
                If Me._firwareRev = "" Then
                    ' TypeOf also accepts subclasses, unlike the exact GetType comparison in
                    ' EthernetSupported.
                    If TypeOf (Me._Connection) Is LibUSBConnection Then
                        Me._firwareRev = GetFirmwareRev(CType(Me._Connection, LibUSBConnection))
                        If (Me._firwareRev = "timeout") Then
                            Me._firwareRev = ""
                        End If
                    ElseIf TypeOf (Me._Connection) Is UDPConnection Then
                        ' Only the USB result is screened for "timeout". The UDP result is cached
                        ' as returned.
                        Me._firwareRev = GetFirmwareRev(CType(Me._Connection, UDPConnection))
                    End If
                End If
                Return _firwareRev
            End Get
            Set(ByVal value As String)
            End Set
        End Property
        Public ReadOnly Property HardwareRev() As String Implements IDevice.HardwareRev
            Get
                ' Cached the same way as FirmwareRev. An empty or "timeout" result is queried
                ' again on the next read, and every feature check above reads this value.
                If Me._HardwareRev = "" Then
                    If TypeOf (Me._Connection) Is LibUSBConnection Then
                        Me._HardwareRev = GetHardwareRev(CType(Me._Connection, LibUSBConnection))
                        If (Me._HardwareRev = "timeout") Then
                            Me._HardwareRev = ""
                        End If
                    ElseIf TypeOf (Me._Connection) Is UDPConnection Then
                        ' As in FirmwareRev, only the USB result is screened for "timeout".
                        Me._HardwareRev = GetHardwareRev(CType(Me._Connection, UDPConnection))
                    End If
                End If
                Return Me._HardwareRev
            End Get
        End Property
        Public ReadOnly Property Channels() As List(Of IChannel) Implements IDevice.Channels
            Get
                ' Returns a new list on every read, so callers cannot add or remove channels. The
                ' channel objects themselves are shared with the device.
                Return New List(Of IChannel)(Me._Channels)
            End Get

        End Property
        Public Property FileFormat() As FileFormat Implements IStorage.FileFormat
            Get
                Return Me._fileFormat
            End Get
            Set(ByVal value As FileFormat)
                Me._fileFormat = value
            End Set
        End Property
        ''' <summary>
        ''' These storage properties, FileSize through RecordingMode, store what they are given,
        ''' with no range checks and no device query.
        ''' </summary>
        Public Property FileSize() As Long Implements IStorage.FileSize
            Get
                Return Me._fileSize
            End Get
            Set(ByVal value As Long)
                Me._fileSize = value
            End Set
        End Property
        ''' <summary>
        ''' Exposed as Long over an Integer field, so the value is narrowed on assignment.
        ''' </summary>
        Public Property HeaderSize() As Long Implements IStorage.HeaderSize
            Get
                Return Me._headerSize
            End Get
            Set(ByVal value As Long)
                Me._headerSize = value
            End Set
        End Property
        Public Property RecordingLength() As Long Implements IStorage.RecordingLength
            Get
                Return Me._recordingLength
            End Get
            Set(ByVal value As Long)
                Me._recordingLength = value
            End Set
        End Property
        Public Property RecordingMode() As RecordingMode Implements IStorage.RecordingMode
            Get
                Return Me._recordingMode
            End Get
            Set(ByVal value As RecordingMode)
                Me._recordingMode = value
            End Set
        End Property
        ''' <summary>
        ''' An Integer on ITrigger, stored without interpreting the value.
        ''' </summary>
        Public Property Enabled() As Integer Implements ITrigger.Enabled
            Get
                Return Me._triggerEnabled
            End Get
            Set(ByVal value As Integer)
                Me._triggerEnabled = value
            End Set
        End Property
        ''' <summary>
        ''' Not checked against the channel layout. Any Integer is stored.
        ''' </summary>
        Public Property ChannelNumber() As Integer Implements ITrigger.ChannelNumber
            Get
                Return Me._triggerChannel
            End Get
            Set(ByVal value As Integer)
                Me._triggerChannel = value
            End Set
        End Property
        ''' <summary>
        ''' Kept apart from ChannelNumber. Neither setter updates the other.
        ''' </summary>
        Public Property ChannelIndex() As Integer Implements ITrigger.ChannelIndex
            Get
                Return Me._triggerIndex
            End Get
            Set(ByVal value As Integer)
                Me._triggerIndex = value
            End Set
        End Property
        ''' <summary>
        ''' Not checked against PossibleHysteresisValues. Any Double is stored.
        ''' </summary>
        Public Property HysteresisValue() As Double Implements ITrigger.HysteresisValue
            Get
                Return Me._triggerHysteresis
            End Get
            Set(ByVal value As Double)
                Me._triggerHysteresis = value
            End Set
        End Property
        Public Property Level() As Double Implements ITrigger.Level
            Get
                Return Me._triggerLevel
            End Get
            Set(ByVal value As Double)
                Me._triggerLevel = value
            End Set
        End Property
        ''' <summary>
        ''' Pre- and post-trigger lengths are unsigned, so neither can hold a negative length.
        ''' </summary>
        Public Property PostTriggerLength() As UInteger Implements ITrigger.PostTriggerLength
            Get
                Return Me._postTriggerLength
            End Get
            Set(ByVal value As UInteger)
                Me._postTriggerLength = value
            End Set
        End Property
        Public Property PreTriggerLength() As UInteger Implements ITrigger.PreTriggerLength
            Get
                Return Me._preTriggerLength
            End Get
            Set(ByVal value As UInteger)
                Me._preTriggerLength = value
            End Set
        End Property
        Public Property ReArm() As Boolean Implements ITrigger.ReArm
            Get
                Return Me._triggerReArm
            End Get
            Set(ByVal value As Boolean)
                Me._triggerReArm = value
            End Set
        End Property
        ''' <summary>
        ''' Slope code stored as given. Nothing here checks its value.
        ''' </summary>
        Public Property Slope() As Integer Implements ITrigger.Slope
            Get
                Return Me._TriggerSlope
            End Get
            Set(ByVal value As Integer)
                Me._TriggerSlope = value
            End Set
        End Property
        Public Property Units() As String Implements ITrigger.Units
            Get
                ' Always reports "LSB", whatever was assigned.
                Return "LSB"
            End Get
            Set(ByVal value As String)
                ' The value goes to _triggerUnits, which the getter does not return.
                Me._triggerUnits = value
            End Set
        End Property
        Public ReadOnly Property PossibleHysteresisValues() As List(Of Double) Implements ITrigger.PossibleHysteresisValues
            Get
                ' Returns the live list, not a copy, so a caller's changes alter this device's
                ' hysteresis choices.
                Return Me._possibleHysteresisValues
            End Get
        End Property
        ''' <summary>
        ''' The remote-storage enable flag and level are plain Integers, stored without checks.
        ''' </summary>
        Public Property RemoteStorageEnabled() As Integer Implements IStorage.RemoteStorageEnabled
            Get
                Return Me._remoteStorageEnabled
            End Get
            Set(ByVal value As Integer)
                Me._remoteStorageEnabled = value
            End Set
        End Property
        Public Property RemoteStorageLevel() As Integer Implements IStorage.RemoteStorageLevel
            Get
                Return Me._remoteStorageLevel
            End Get
            Set(ByVal value As Integer)
                Me._remoteStorageLevel = value
            End Set
        End Property
        Public Property VeiwerAvailable() As Boolean Implements IStorage.VeiwerAvailable
            Get
                Return Me._viewerAvailable
            End Get
            Set(ByVal value As Boolean)
                Me._viewerAvailable = value
            End Set
        End Property

        ''' <summary>
        ''' Each read goes through Channels, which copies the list first. With fewer than ten
        ''' channels, the index 9 throws.
        ''' </summary>
        Public ReadOnly Property MaxThroughput() As Double Implements IStorage.MaxThroughput
            Get
                ' Index 9 is the frequency channel under the constructors' layout. Enabling it
                ' lowers the limit from 160000 to 40000.
                If Me.Channels(9).Enabled Then
                    Return MAX_THROUGHPUT_WITH_RATE
                Else
                    Return MAX_THROUGHPUT

                End If
            End Get
        End Property


        ''' <summary>
        ''' The timed window's start and end are stored as given, with no check that the end follows
        ''' the start.
        ''' </summary>
        Public Property StartDateTime() As Date Implements ITimedStorage.StartDateTime
            Get
                Return Me._startDateTime
            End Get
            Set(ByVal value As Date)
                Me._startDateTime = value
            End Set
        End Property
        Public Property endDateTime() As Date Implements ITimedStorage.endDateTime
            Get
                Return Me._endDateTime
            End Get
            Set(ByVal value As Date)
                Me._endDateTime = value
            End Set
        End Property
        Public Property DailyRecordFlag() As Boolean Implements ITimedStorage.DailyRecordFlag
            Get
                Return Me._dailyRecordFlag
            End Get
            Set(ByVal value As Boolean)
                Me._dailyRecordFlag = value
            End Set
        End Property
        Public Property TimedStorageFlag() As Boolean Implements ITimedStorage.TimedStorageFlag
            Get
                Return Me._timedStorageFlag
            End Get
            Set(ByVal value As Boolean)
                Me._timedStorageFlag = value
            End Set
        End Property
        ''' <summary>
        ''' Returns the flag last computed by LocaltimeSupported. It stays False until that property
        ''' has been read.
        ''' </summary>
        Public ReadOnly Property UTCSupportFlag() As Boolean Implements ITimedStorage.UTCSupportFlag
            Get
                Return Me._UTCSupportFlag

            End Get
        End Property
        ''' <summary>
        ''' Independent of UTCSupportFlag. A caller can set it True on firmware that
        ''' LocaltimeSupported reports as unsupported.
        ''' </summary>
        Public Property UTCFlag() As Boolean Implements ITimedStorage.UTCFlag
            Get
                Return Me._UTCFlag

            End Get
            Set(ByVal value As Boolean)

                Me._UTCFlag = value
            End Set
        End Property
        ''' <summary>
        ''' Stored only. RecordOnPUSupported reports separately whether the hardware revision allows
        ''' it.
        ''' </summary>
        Public Property RecordOnPowerUp As Boolean Implements IStorage.RecordOnPowerUp
            Get
                Return Me._recordOnPowerUpFlag
            End Get
            Set(ByVal value As Boolean)
                Me._recordOnPowerUpFlag = value
            End Set
        End Property
        Public ReadOnly Property LocaltimeSupported() As Boolean Implements IStorage.LocaltimeSupported
            Get
                ' The firmware string was built with ToString("F2") under the current culture, and
                ' Double.TryParse parses it under the same culture. This getter is also what
                ' refreshes _UTCSupportFlag, so UTCSupportFlag is current only after it has been
                ' read.
                Dim firmwareValue As Double
                ' A firmware text that does not parse as a number counts as unsupported. The
                ' Single 1.39F widens to a Double just below 1.39, so "1.39" passes while "1.38"
                ' gives False.
                If Double.TryParse(Me.FirmwareRev, firmwareValue) AndAlso firmwareValue >= FIRMWARE_REV_UTC_SUPPORTED Then
                    Me._UTCSupportFlag = True

                Else
                    Me._UTCSupportFlag = False
                End If
                Return Me._UTCSupportFlag
            End Get
        End Property


#End Region

#Region "Command Response"

        ''' <summary>
        ''' Reads the serial number over UDP with "info 6". It connects, writes, waits a second,
        ''' reads up to 16 bytes, then keeps the 8 characters that start 7 positions after the echo.
        ''' Every connection access casts to UDPConnection.
        ''' </summary>
        Private Function GetSerialNumber() As String

            Dim infoCommand As String = ""
            Dim out As String = ""
            Try
                infoCommand = "info 6"
                ' With ASCII each character is one byte, so the character count from Len matches
                ' the bytes written.
                Dim infob() As Byte = System.Text.Encoding.ASCII.GetBytes(infoCommand)

                Try
                    ' Connects without first checking whether the connection was already open.
                    CType(Me._Connection, UDPConnection).Connect()
                    CType(Me._Connection, UDPConnection).Write(infob, 0, Len(infoCommand))
                    ' A fixed one-second wait, then a single read. Only what has arrived by then,
                    ' up to 16 bytes, is parsed.
                    Threading.Thread.Sleep(1000)
                    Dim recBuffer(15) As Byte
                    Dim byteCount As Integer = CType(Me._Connection, UDPConnection).Read(recBuffer, 0, 16)
                    infoCommand = System.Text.Encoding.ASCII.GetString(recBuffer, 0, byteCount)
                    ' 12 characters pass this test, but Substring needs 8 characters after offset
                    ' 7, which is 15 in all when the echo sits at the start. A shorter reply
                    ' throws, and the inner handler returns "".
                    If (Len(infoCommand) >= 12) Then
                        Try
                            Dim sno As Integer = infoCommand.IndexOf("info 6")
                            infoCommand = infoCommand.Substring(sno + 7, 8)
                        Catch ex As Exception
                            infoCommand = ""
                        End Try
                    Else
                        infoCommand = ""
                    End If
                    out = infoCommand
                Catch ex As Exception
                    ' The log text names the method that threw, followed by the message and the
                    ' stack trace, and is passed to SaveToLogFile with logFileName. The same
                    ' pattern recurs in the handlers below.
                    logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                ' Runs after the inner handler, so the connection is closed whether or not the
                ' exchange failed. It is also closed when it was already open before the call.
                CType(Me._Connection, UDPConnection).Disconnect()
                GetSerialNumber = out
            Catch ex As Exception
                ' Over USB the casts to UDPConnection fail. The cast on the Disconnect line sits
                ' outside the inner Try, so this handler is reached: status becomes 2 and the
                ' method returns "".
                Me._status = 2
                GetSerialNumber = CType(out, String)
            End Try
        End Function

        ''' <summary>
        ''' Routes the command to the handler for the current transport. Any other connection type,
        ''' or an exception, yields an empty string; the exception is also logged.
        ''' </summary>
        Public Function SendCommandWithEcho(ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String Implements IDevice.SendCommandWithEcho
            Dim out As String = ""

            Try
                If (TypeOf (Me._Connection) Is UDPConnection) Then
                    ' TypeOf lets subclasses of either connection type take these branches. The
                    ' SendCommandEcho result is returned unchanged.
                    out = SendCommandEcho(CType(Me._Connection, UDPConnection), command, returnLength, timeout)
                ElseIf TypeOf (Me._Connection) Is LibUSBConnection Then
                    out = SendCommandEcho(CType(Me._Connection, LibUSBConnection), command, returnLength, timeout)
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)

            End Try
            Return CType(out, String)
        End Function
        ''' <summary>
        ''' Reads up to command length + returnLength bytes and expects the reply to begin with the
        ''' echoed command and one separator. Example: "info 3" with 2 gives tlen 8, and the answer
        ''' starts at offset 7. Returns "" when not connected or when fewer than tlen characters
        ''' arrive.
        ''' </summary>
        Private Function SendCommandWithEcho1(ByVal myConnection As LibUSBConnection, ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String

            Dim out As String = ""
            Dim buffer(512) As Byte
            Dim bytesRead As Integer
            Dim returnString As String = ""

            Dim commandString As String = command
            Dim tlen As Integer = command.Length + returnLength
            Dim cmmdb() As Byte = System.Text.Encoding.ASCII.GetBytes(commandString)
            Try
                If (CType(Me._Connection, LibUSBConnection).IsConnected) Then
                    CType(Me._Connection, LibUSBConnection).Write(cmmdb, 0, Len(commandString))

                    ' A single read of at most tlen bytes. A reply split across reads arrives
                    ' short and fails the length test below.
                    bytesRead = CType(Me._Connection, LibUSBConnection).Read(buffer, 0, tlen)
                    returnString = System.Text.Encoding.ASCII.GetString(buffer, 0, bytesRead)
                    If (Len(returnString) >= tlen) Then
                        ' The offset just past the echo and the separator. Everything after it
                        ' becomes the answer.
                        Dim si As Integer = returnString.IndexOf(commandString) + commandString.Length + 1
                        If (si > 0) Then
                            ' tlen becomes the count of characters after the answer offset, so the
                            ' Substring below takes the rest of the reply.
                            tlen = returnString.Length - si
                        End If
                        ' Without the echo the result is "", even when enough characters arrived.
                        If returnString.IndexOf(commandString) >= 0 Then out = returnString.Substring(si, tlen) Else out = ""
                    Else
                        out = ""
                    End If
                End If

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim msg As String = ex.Message
            End Try
            SendCommandWithEcho1 = CType(out, String)
        End Function

        ''' <summary>
        ''' Sends "info 3" through the echo handler and strips spaces, nulls and carriage returns
        ''' from the answer. Opens USB only if it is closed and closes it only in that case. Returns
        ''' "" on any exception.
        ''' </summary>
        Private Function GetHardwareRev(ByVal myConnection As LibUSBConnection) As String

            Dim bytesRead As Integer
            Dim buffer(512) As Byte
            Dim commandString As String = "info 3"
            Dim commandBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(commandString)
            Dim wasOpen As Boolean = False
            Try
                If (Not CType(Me._Connection, LibUSBConnection).IsConnected) Then
                    CType(Me._Connection, LibUSBConnection).Connect()
                Else
                    wasOpen = True
                End If
                ' Two reply characters within 100 ms. SendCommandWithEcho catches its own
                ' exceptions, so a failed exchange comes back as "" instead of reaching the
                ' handler below.
                commandString = SendCommandWithEcho(commandString, 2, 100)
                ' Trim runs first and removes only whitespace at the ends. Null characters and
                ' carriage returns anywhere in the text are removed by the next two lines.
                commandString = commandString.Trim
                commandString = commandString.Replace(vbNullChar, "")
                commandString = commandString.Replace(vbCr, "")


                If (Not wasOpen) Then
                    CType(Me._Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                commandString = ""
            End Try

            GetHardwareRev = commandString
        End Function
        ''' <summary>
        ''' Direct-read form of the USB revision query. It reads up to 12 bytes and takes the
        ''' revision exactly as the UDP version does.
        ''' </summary>
        Private Function GetHardwareRev3(ByVal myConnection As LibUSBConnection) As String

            Dim bytesRead As Integer
            Dim buffer(512) As Byte
            Dim commandString As String = "info 3"
            Dim commandBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(commandString)
            Dim wasOpen As Boolean = False
            Try
                If (Not CType(Me._Connection, LibUSBConnection).IsConnected) Then
                    CType(Me._Connection, LibUSBConnection).Connect()
                Else
                    wasOpen = True
                End If

                ' Writes the command bytes and reads the reply directly, instead of going through
                ' SendCommandWithEcho.
                CType(Me._Connection, LibUSBConnection).Write(commandBytes, 0, Len(commandString))

                bytesRead = CType(Me._Connection, LibUSBConnection).Read(buffer, 0, 12)
                commandString = System.Text.Encoding.ASCII.GetString(buffer, 0, bytesRead)
                ' At least 9 characters are needed, the length of "info 3" plus a separator and
                ' two revision characters.
                If (Len(commandString) >= 9) Then
                    Try
                        Dim si As Integer = commandString.IndexOf("info 3")
                        ' The same offset rule as the UDP query: start of the echo plus 7, two
                        ' characters.
                        commandString = commandString.Substring(si + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        commandString = ""
                    End Try

                Else
                    commandString = ""
                End If

                If (Not wasOpen) Then
                    CType(Me._Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception


                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)

                commandString = ""
            End Try

            GetHardwareRev3 = commandString
        End Function

        ''' <summary>
        ''' UDP revision query. On a closed connection it connects to port 51235 and first sends
        ''' "port" followed by the local UDP port number. Each reply is awaited by polling Available
        ''' for up to 200 ms.
        ''' </summary>
        Private Function GetHardwareRev(ByVal myConnection As UDPConnection) As String

            Dim bytesRead As Integer

            Dim buffer(512) As Byte
            Dim commandString As String = "info 3"
            Dim commandBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(commandString)
            Dim wasOpen As Boolean = False

            ' Any address and port 0. It is replaced by the socket's real local endpoint after
            ' Connect.
            Dim priberoEP As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)

            ' dBuffer(512) holds 513 bytes.
            Dim dBuffer(512) As Byte


            Try
                If (Not myConnection.IsConnected) Then
                    wasOpen = False
                    ' The port is set before Connect so the connection is opened on it.
                    myConnection.Port = 51235
                    myConnection.Connect()
                    ' The local port is read after Connect, once the socket has been bound.
                    priberoEP = myConnection._UDPSocket.Client.LocalEndPoint
                    commandString = "port " & priberoEP.Port.ToString()
                    commandBytes = System.Text.Encoding.ASCII.GetBytes(commandString)
                    myConnection.Write(commandBytes, 0, Len(commandString))

                Else
                    wasOpen = True
                End If

                ' Each wait below lasts up to 200 ms, timed by a Stopwatch that is restarted just
                ' before that wait's write.
                Dim timeout As Integer = 200
                Dim sw As New Stopwatch
                sw.Restart()
                ' On a fresh connection commandBytes still holds the "port" command, so it is sent
                ' a second time here. On an already open connection it holds "info 3", which is
                ' sent here and again after the first wait.
                CType(Me._Connection, UDPConnection).Write(commandBytes, 0, Len(commandString))
                Dim readLen As Integer

                ' Polls until at least 9 bytes are waiting or 200 ms have passed. Setting timeout
                ' to 0 ends the loop after a single read.
                While sw.ElapsedMilliseconds < timeout
                    ' Available is polled without sleeping, so the loop spins for up to 200 ms.
                    readLen = CType(Me._Connection, UDPConnection).Available
                    If readLen >= 9 Then
                        bytesRead = CType(Me._Connection, UDPConnection).Read(dBuffer, 0, readLen)
                        ' The whole 513-byte buffer is decoded, not only bytesRead bytes, so the
                        ' text carries trailing null characters and any bytes left from earlier
                        ' reads. Only the two characters after the echo are kept later.
                        commandString = System.Text.Encoding.ASCII.GetString(dBuffer)
                        timeout = 0
                    End If
                End While
                ' The first wait's reply is discarded here. Only the reply to this "info 3" is
                ' parsed.
                commandString = "info 3"
                commandBytes = System.Text.Encoding.ASCII.GetBytes(commandString)
                myConnection.Write(commandBytes, 0, Len(commandString))
                ' Reset because the first loop sets timeout to 0 once it reads.
                timeout = 200
                sw.Restart()

                ' If 9 bytes do not arrive during this wait, commandString stays the 6-character
                ' "info 3", so the length test below gives "".
                While sw.ElapsedMilliseconds < timeout
                    readLen = CType(Me._Connection, UDPConnection).Available
                    If readLen >= 9 Then
                        bytesRead = CType(Me._Connection, UDPConnection).Read(dBuffer, 0, readLen)
                        commandString = System.Text.Encoding.ASCII.GetString(dBuffer)
                        timeout = 0
                    End If
                End While


                ' The revision is the two characters 7 positions after "info 3": the 6-character
                ' echo plus one separator. Example: "info 3 50" gives "50", which the feature
                ' checks read as hex 80.
                If (Len(commandString) >= 9) Then
                    Try
                        Dim si As Integer = commandString.IndexOf("info 3")
                        commandString = commandString.Substring(si + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        commandString = ""
                    End Try

                Else
                    commandString = ""
                End If

                If (Not wasOpen) Then
                    ' Closes only a connection this call opened.
                    myConnection.Disconnect()
                End If
            Catch ex As Exception


                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)

                commandString = ""
            End Try

            GetHardwareRev = commandString
        End Function
        ''' <summary>
        ''' The same exchange as the UDP GetHardwareRev, except the first wait polls
        ''' _UDPListener.Available instead of the connection.
        ''' </summary>
        Private Function GetHardwareRev2(ByVal myConnection As UDPConnection) As String

            Dim bytesRead As Integer

            Dim buffer(512) As Byte
            Dim commandString As String = "info 3"
            Dim commandBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(commandString)
            Dim wasOpen As Boolean = False

            Dim priberoEP As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)

            Dim dBuffer(512) As Byte
            Try
                If (Not myConnection.IsConnected) Then
                    wasOpen = False
                    myConnection.Port = 51235
                    myConnection.Connect()
                    priberoEP = myConnection._UDPSocket.Client.LocalEndPoint
                    commandString = "port " & priberoEP.Port.ToString()
                    commandBytes = System.Text.Encoding.ASCII.GetBytes(commandString)
                    myConnection.Write(commandBytes, 0, Len(commandString))

                Else
                    wasOpen = True
                End If

                Dim timeout As Integer = 200
                Dim sw As New Stopwatch
                sw.Restart()
                CType(Me._Connection, UDPConnection).Write(commandBytes, 0, Len(commandString))
                Dim readLen As Integer

                While sw.ElapsedMilliseconds < timeout
                    readLen = _UDPListener.Available
                    If readLen >= 9 Then
                        bytesRead = CType(Me._Connection, UDPConnection).Read(dBuffer, 0, readLen)
                        commandString = System.Text.Encoding.ASCII.GetString(dBuffer)
                        timeout = 0
                    End If
                End While
                commandString = "info 3"
                commandBytes = System.Text.Encoding.ASCII.GetBytes(commandString)
                myConnection.Write(commandBytes, 0, Len(commandString))

                sw.Restart()
                While sw.ElapsedMilliseconds < timeout
                    readLen = CType(Me._Connection, UDPConnection).Available
                    If readLen >= 9 Then
                        bytesRead = CType(Me._Connection, UDPConnection).Read(dBuffer, 0, readLen)
                        commandString = System.Text.Encoding.ASCII.GetString(dBuffer)
                        timeout = 0
                    End If
                End While


                If (Len(commandString) >= 9) Then
                    Try
                        Dim si As Integer = commandString.IndexOf("info 3")
                        commandString = commandString.Substring(si + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        commandString = ""
                    End Try

                Else
                    commandString = ""
                End If

            Catch ex As Exception


                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)

                ' Unlike the other revision queries, a failure here returns the exception message
                ' instead of "".
                commandString = ex.Message
            End Try


            GetHardwareRev2 = commandString
        End Function
        ''' <summary>
        ''' Sends "info 2" over UDP and turns the hex reply into a two-decimal version string. Opens
        ''' the connection only if it is closed and closes it only in that case. Returns "" on any
        ''' exception.
        ''' </summary>
        Private Function GetFirmwareRev(ByVal myConnection As UDPConnection) As String

            Dim bytesRead As Integer
            Dim buffer(512) As Byte
            Dim commandString As String = "info 2"
            Dim commandBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(commandString)
            Dim wasOpen As Boolean = False
            Try
                ' Uses Me._Connection rather than the parameter. FirmwareRev passes that same
                ' object.
                If (Not CType(Me._Connection, UDPConnection).IsConnected) Then
                    CType(Me._Connection, UDPConnection).Connect()
                Else
                    wasOpen = True
                End If
                ' Two reply characters within 200 ms. A failed exchange comes back as "" from
                ' SendCommandWithEcho.
                commandString = SendCommandWithEcho(commandString, 2, 200)
                commandString = commandString.Trim
                commandString = commandString.Replace(vbNullChar, "")
                commandString = commandString.Replace(vbCr, "")
                ' The firmware reply is hex hundredths. Example: "8B" is 139 and becomes "1.39",
                ' which meets FIRMWARE_REV_UTC_SUPPORTED. The text is formatted with the current
                ' culture.
                commandString = (Val("&H" & commandString) / 100.0).ToString("F2")
                ' Closes only a connection this call opened.
                If (Not wasOpen) Then
                    CType(Me._Connection, UDPConnection).Disconnect()
                End If
            Catch ex As Exception

                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)

                commandString = ""
            End Try
            GetFirmwareRev = commandString
        End Function
        ''' <summary>
        ''' USB form of the firmware query, with the same conversion and the same open/close rule,
        ''' except that an empty or "timeout" reply is returned unconverted. Returns "" on any
        ''' exception.
        ''' </summary>
        Private Function GetFirmwareRev(ByVal myConnection As LibUSBConnection) As String

            Dim bytesRead As Integer
            Dim buffer(512) As Byte
            Dim commandString As String = "info 2"
            Dim commandBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(commandString)
            Dim wasOpen As Boolean = False
            Try
                If (Not CType(Me._Connection, LibUSBConnection).IsConnected) Then
                    CType(Me._Connection, LibUSBConnection).Connect()
                Else
                    wasOpen = True
                End If
                ' The same 2-character, 200 ms query as the UDP form.
                commandString = SendCommandWithEcho(commandString, 2, 200)
                commandString = commandString.Trim
                commandString = commandString.Replace(vbNullChar, "")
                commandString = commandString.Replace(vbCr, "")
                If commandString <> "" AndAlso commandString <> "timeout" Then
                    commandString = (Val("&H" & commandString) / 100.0).ToString("F2")
                End If

                If (Not wasOpen) Then
                    CType(Me._Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                commandString = ""

            End Try

            GetFirmwareRev = commandString
        End Function

        ''' <summary>
        ''' Sends "info 4" and expects 16 characters back. Only a USB connection is opened here, and
        ''' only if it is closed; a UDP connection is used as it stands. Returns "" on any
        ''' exception.
        ''' </summary>
        Private Function GetKey() As String

            Dim buffer(512) As Byte
            Dim out As String = "info 4"
            Dim outb() As Byte = System.Text.Encoding.ASCII.GetBytes(out)
            Dim wasOpen As Boolean = False
            Dim infoStr As String = ""

            Try
                If (TypeOf (Me._Connection) Is LibUSBConnection) Then
                    If (Not CType(Me._Connection, LibUSBConnection).IsConnected) Then
                        CType(Me._Connection, LibUSBConnection).Connect()
                    Else
                        wasOpen = True
                    End If
                End If

                ' Sixteen characters within 200 ms. SendCommandWithEcho catches its own exceptions
                ' and returns "", which Key caches as empty and so asks for again on its next
                ' read.
                infoStr = SendCommandWithEcho(out, 16, 200)

                If (TypeOf (Me._Connection) Is LibUSBConnection) Then
                    ' Closes only a USB connection this call opened.
                    If wasOpen Then
                        ' do nothing

                    Else
                        CType(Me._Connection, LibUSBConnection).Disconnect()

                    End If
                End If

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                ' Reached when connecting, disconnecting or a cast fails. Key then retries on its
                ' next read.
                infoStr = ""

            End Try

            GetKey = infoStr
        End Function

        ''' <summary>
        ''' Direct-read form of the key query over USB. It takes the 16 characters starting 7
        ''' positions after the "info 4" echo.
        ''' </summary>
        Private Function GetKey1() As String

            Dim wasOpen As Boolean = False
            Dim bytesRead As Integer
            Dim buffer(512) As Byte
            Dim infoString As String = "info 4"
            Dim commandBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(infoString)

            Try
                If (Not CType(Me._Connection, LibUSBConnection).IsConnected) Then
                    wasOpen = False
                    CType(Me._Connection, LibUSBConnection).Connect()
                Else
                    wasOpen = True
                End If

                CType(Me._Connection, LibUSBConnection).Write(commandBytes, 0, Len(infoString))
                bytesRead = CType(Me._Connection, LibUSBConnection).Read(buffer, 0, 5)
                infoString = System.Text.Encoding.ASCII.GetString(buffer, 0, bytesRead)

                If (Len(infoString) >= 24) Then
                    Try
                        Dim sno As Integer = infoString.IndexOf("info 4")
                        infoString = infoString.Substring(sno + 7, 16)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        infoString = ""

                    End Try
                Else
                    infoString = ""
                End If

                If (Not wasOpen) Then
                    CType(Me._Connection, LibUSBConnection).Disconnect()
                End If

            Catch ex As Exception

                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                infoString = ""

            End Try

            GetKey1 = infoString

        End Function

#End Region

#Region "Sample Interval Control"
        ''' <summary>
        ''' The interval is derived from the three counters, not read from _sampleInterval: burst
        ''' divider * decimation * averaging / 60 MHz. The defaults 60000 * 1 * 1 give 1 ms.
        ''' </summary>
        Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval

            ' Starts at 0, which is what the method returns if a step throws.
            Dim out As Double = 0
            Dim srate As Double = 0
            Try
                ' Accumulated in a Double so the product cannot overflow Integer. The largest
                ' product the setters allow, 65535 * 512 * 32767, is about 1.1e12.
                srate = _burstrateDivider
                srate *= _decimationFactor
                srate *= _averagingCounter
                ' Turns ticks into seconds. Example: 30000 * 2 * 1 ticks give 0.001 s.
                srate /= BASE_CLOCK_FREQUENCY
                out = srate
            Catch ex As Exception

                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)

                Dim msg As String = ex.Message
            End Try

            Return out

        End Function

        ''' <summary>
        ''' Searches for the burst count, decimation and averaging values whose product, in 60 MHz
        ''' clock ticks, comes closest to the requested interval. It returns the achieved interval
        ''' in seconds and hands the three counters back by reference. It returns -5 when the
        ''' interval is longer than the largest reachable product and -1 if anything throws. On -5
        ''' the by-reference outputs are never assigned.
        ''' </summary>
        Private Function FindClosestInterval(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
            Dim srate As Double = 0
            Dim bestDec As Long
            Dim bestDeca As Long
            Dim bestCounter As Long
            Dim desiredCounter As Double
            Dim actualCounter As Long
            Dim bestActualCounter As Double
            Dim count As Long
            Dim analogCount As Integer = 0
            Dim err As Double
            Dim errBest As Double
            Dim countersSum As Double = 0.0R
            Dim actualThroughputBin As Double = 0.0R
            Dim actualThroughputCont As Double = 0.0R
            Dim actualSampleIntervalCont As Double = 0.0R
            ' A working copy. The storage-mode floor and the frequency-channel limit raise it
            ' without changing the argument.
            Dim desInterval As Double = desiredInterval
            Dim myConstants As New Header.Constants
            Dim burstCounter As Integer
            Dim decaLimit As Integer
            Dim decimationCounter As Integer
            ' Set while scanning the channels. It switches on the total-rate test inside the
            ' search.
            Dim isFreqChannel As Boolean = False
            Dim freqMin As Integer = 10000
            ' Read only by the frequency-channel tests, which run only when isFreqChannel is set,
            ' and that also replaces it with 40000. The 160000 default therefore does not take
            ' part in the search.
            Dim freqMax As Integer = 160000
            ' The same value as MAX_THROUGHPUT, but a separate local, so changing that constant
            ' does not change this search.
            Dim throughputLimit As Integer = 160000
            ' Counts enabled channels of every type, including the digital and counter channels,
            ' for the frequency-channel rate test.
            Dim totalEnabledChannels As Double = 0.0
            Try
                ' Two counts are kept. Enabled analog channels feed the throughput test, and all
                ' enabled channels feed the frequency-channel rate test. An enabled frequency
                ' channel also makes freqMax 40000, which only the rate limit uses; the
                ' burst-count scan still starts at 10000.
                For Each iv As IChannel In _Channels
                    If (iv.Enabled) Then
                        If (TypeOf (iv) Is IAnalogVoltage) Then
                            analogCount += 1
                        End If
                        If (TypeOf (iv) Is IFrequency) Then
                            isFreqChannel = True
                            freqMin = 10000
                            freqMax = MAX_DECA_VALUE
                        End If
                        totalEnabledChannels += 1
                    End If
                Next

                ' With file storage mode 0, a request shorter than 1 ms is raised to 1 ms before
                ' the search. Candidates below 1 ms are also skipped inside the loop.
                If (myHeader.FileStorageMode = 0) Then
                    If desInterval < 0.001 Then
                        desInterval = 0.001
                    End If
                End If
                ' With a frequency channel enabled, the total channel rate may not exceed freqMax.
                ' Example: 10 channels at 0.1 ms would be 100000 per second, so the interval is
                ' lengthened to 10 / 40000 = 0.25 ms.
                If (isFreqChannel) Then
                    If (freqMax < (1.0 / desInterval) * totalEnabledChannels) Then
                        desInterval = totalEnabledChannels / freqMax
                    End If
                End If


                ' The target in clock ticks. Example: 1 ms at 60 MHz is 60000 ticks.
                desiredCounter = desInterval * BASE_CLOCK_FREQUENCY

                ' Starts at 30000 * 512 * 40000 = 614400000000 ticks, the largest product of the
                ' class limits, which is 10240 s. A longer request cannot be built and returns -5.
                ' Any real candidate has a smaller error, so the first valid one always replaces
                ' this start value.
                errBest = 614400000000.0
                If (desiredCounter > errBest) Then
                    Return -5
                End If

                ' The outer loop scans burst counts upward from freqMin to MAX_BURST_COUNTER. Only
                ' a strictly smaller error replaces the best, so among equal errors the earliest,
                ' lowest burst count is kept.
                For count = freqMin To MAX_BURST_COUNTER
                    ' The smallest averaging value that keeps decimation at or below 512 for this
                    ' burst count, floored at 1. Example: 60000 ticks with count 10000 gives
                    ' floor(60000 / 5120000) = 0, which is raised to 1.
                    burstCounter = Math.Floor(desiredCounter / (MAX_DEC_VALUE * count))
                    If (burstCounter < MIN_DECA_VALUE) Then
                        burstCounter = MIN_DECA_VALUE
                    End If
                    ' The largest averaging value that still leaves a decimation of at least 1.
                    ' Example: 60000 ticks with count 10000 gives 6.
                    decaLimit = Math.Ceiling(desiredCounter / (MIN_DEC_VALUE * count))


                    ' If even the smallest usable averaging value exceeds 40000, this burst count
                    ' cannot reach the interval, so it is skipped.
                    If (burstCounter > MAX_DECA_VALUE) Then
                        Continue For
                    End If

                    ' Only eleven averaging values are tried per burst count, starting at the
                    ' lower bound. Larger averaging values are not searched.
                    For decimationCounter = burstCounter To burstCounter + 10
                        ' For averaging values above decaLimit the exact decimation would be below
                        ' 1, and values above 40000 exceed the averaging limit, so both are
                        ' skipped.
                        If (decimationCounter > MAX_DECA_VALUE Or decimationCounter > decaLimit) Then
                            Continue For
                        End If
                        ' The decimation that best fits the remaining ticks. Continuing the
                        ' example: 60000 / (10000 * 1) rounds to 6, giving exactly 60000 ticks and
                        ' zero error.
                        actualCounter = Math.Round(desiredCounter / (count * decimationCounter))
                        ' Rounding can land at 0 when less than half a burst of ticks remains per
                        ' averaging step. Example: 4000 ticks with count 10000 and averaging 1
                        ' give 0.4, which rounds to 0, so the candidate is dropped.
                        If (actualCounter > MAX_DEC_VALUE) Then
                            Continue For
                        End If
                        If (actualCounter < MIN_DEC_VALUE) Then
                            Continue For
                        End If
                        actualThroughputBin = BASE_CLOCK_FREQUENCY / (decimationCounter * actualCounter * count) * analogCount
                        ' The interval of this candidate in seconds, used only by the storage-mode
                        ' test below. The same value is computed again after it.
                        actualSampleIntervalCont = (decimationCounter * actualCounter * count) / BASE_CLOCK_FREQUENCY

                        If (myHeader.FileStorageMode = 0) Then
                            If (actualSampleIntervalCont < 0.001) Then
                                Continue For
                            End If
                        End If
                        ' Throughput is clock / burst count, times the number of enabled analog
                        ' channels, and must stay within 160000. Example: count 10000 with 8
                        ' analog channels gives 6000 * 8 = 48000.
                        actualThroughputCont = BASE_CLOCK_FREQUENCY / count * analogCount
                        actualSampleIntervalCont = (count * actualCounter * decimationCounter) / BASE_CLOCK_FREQUENCY
                        ' This test depends only on the burst count, so for a given count every
                        ' averaging value passes or fails together.
                        If (actualThroughputCont > throughputLimit) Then
                            Continue For
                        End If
                        ' The candidate's full tick product, compared with desiredCounter.
                        countersSum = (count * actualCounter * decimationCounter)
                        ' With a frequency channel, enabled channels * clock / product ticks must
                        ' stay at or below freqMax. Example: 10 channels at 150000 ticks give
                        ' 4000.
                        If (isFreqChannel) Then
                            ' The variable is reused here to hold a rate in samples per second,
                            ' not an interval.
                            actualSampleIntervalCont = totalEnabledChannels * BASE_CLOCK_FREQUENCY / countersSum
                            If (actualSampleIntervalCont > freqMax) Then
                                Continue For
                            End If
                        End If
                        ' The error is in ticks. An exact 60000-tick product for a 1 ms request
                        ' gives 0.
                        err = Math.Abs(countersSum - desiredCounter)
                        If (err < errBest) Then
                            ' The three best values stay 0 from their declarations if no candidate
                            ' passes every test.
                            bestCounter = count
                            bestDec = actualCounter
                            errBest = err
                            bestActualCounter = countersSum
                            bestDeca = decimationCounter
                            ' An exact match ends only the inner loop. The outer loop keeps
                            ' scanning, but no later candidate can beat a zero error.
                            If (err = 0) Then
                                Exit For
                            End If
                        End If
                    Next
                Next
                ' With no accepted candidate these outputs are 0, and srate below is 0 / 60e6 = 0.
                srCounter = bestCounter
                dec = bestDec
                deca = bestDeca
                ' The achieved interval in seconds. It differs from the request whenever no exact
                ' product exists or the request was raised above.
                srate = (bestCounter * bestDec * bestDeca) / BASE_CLOCK_FREQUENCY
            Catch ex As Exception
                ' The by-reference outputs are assigned only after the loops, so this path leaves
                ' them as the caller passed them.
                srate = -1
                Dim msg As String = ex.Message
            End Try
            Return srate


        End Function
        ''' <summary>
        ''' Alternative search. It walks decimation from 512 down to 1, picks the smallest averaging
        ''' value that keeps the burst count at or below 3000, then rounds the burst count. It uses
        ''' local burst limits 375 to 3000 instead of the class constants, and skips candidates over
        ''' 160000 throughput.
        ''' </summary>
        Private Function FindClosestInterval4(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
            Dim srate As Double = 0
            Dim bestDec As Long
            Dim bestDeca As Long
            Dim bestCounter As Long
            Dim desiredCounter As Double
            Dim bestActualCounter As Double
            Dim count As Long
            Dim decimationCounter As Long
            Dim decaCounter As Long
            Dim analogCount As Integer = 0
            Dim err As Double
            Dim errBest As Double
            Dim countersSum As Double = 0.0R
            Dim actualThroughputBin As Double = 0.0R
            Dim actualThroughputCont As Double = 0.0R
            Dim actualSampleIntervalCont As Double = 0.0R
            ' A local Integer copy of the clock, equal to BASE_CLOCK_FREQUENCY.
            Dim clockFrequency As Integer = 60000000
            Dim maxBurstCounter As Integer = 3000
            Dim minBurstCounter As Integer = 375
            Dim maxDec As Integer = 512
            Dim maxDeca As Integer = MAX_DECA_VALUE
            Dim throughputLimit As Double = MAX_THROUGHPUT

            Try
                If (myHeader.FileStorageMode = 0) Then
                    If desiredInterval < 0.001 Then
                        ' The message appears, but the search continues. Candidates under 1 ms are
                        ' dropped by the storage-mode test below.
                        MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
                    End If

                End If
                ' Only enabled analog channels count here. This search has no frequency-channel
                ' test.
                For Each iv As IChannel In _Channels
                    If (iv.Enabled) Then
                        If (TypeOf (iv) Is IAnalogVoltage) Then
                            analogCount += 1
                        End If

                    End If
                Next
                desiredCounter = desiredInterval * clockFrequency


                ' Starts at 3000 * 512 * 40000 = 61440000000 ticks, the largest product under
                ' these local limits, which is 1024 s. A longer request returns -5.
                errBest = CDbl(maxBurstCounter) * CDbl(maxDec) * maxDeca
                If (desiredCounter > errBest) Then
                    Return -5
                End If

                ' Decimation counts down, so the largest decimation that yields a valid burst
                ' count is tried first.
                For decimationCounter = maxDec To 1 Step -1
                    ' The smallest averaging that keeps the burst count at or below 3000. Example:
                    ' 60000 ticks at decimation 512 give ceiling(60000 / 1536000) = 1.
                    decaCounter = Math.Ceiling(desiredCounter / (maxBurstCounter * decimationCounter))
                    ' Continuing with one enabled analog channel at 1 ms: decimations above 160
                    ' give burst counts below 375 or throughput above 160000. For example, 161
                    ' gives 373 and about 160858 per second. Decimation 160 gives exactly 375, and
                    ' 375 * 160 * 1 = 60000 matches with zero error, which ends the scan.
                    count = Math.Round(desiredCounter / (decimationCounter * decaCounter))
                    actualThroughputBin = clockFrequency / (decaCounter * decimationCounter * count) * analogCount
                    actualSampleIntervalCont = (decaCounter * decimationCounter * count) / clockFrequency

                    If (myHeader.FileStorageMode = 0) Then
                        If (actualSampleIntervalCont < 0.001) Then
                            Continue For
                        End If
                    End If
                    ' With one analog channel this rejects burst counts below 375, since 60e6 /
                    ' 375 is exactly 160000.
                    actualThroughputCont = clockFrequency / count * analogCount
                    actualSampleIntervalCont = (count * decimationCounter * decaCounter) / clockFrequency
                    If (actualThroughputCont > MAX_THROUGHPUT) Then
                        Continue For
                    End If
                    ' A burst count above 3000 ends the scan; one below 375 only skips this
                    ' decimation.
                    If (count > maxBurstCounter) Then
                        Exit For
                    End If
                    If (count < minBurstCounter) Then
                        Continue For
                    End If

                    countersSum = count * decimationCounter * decaCounter
                    err = Math.Abs(countersSum - desiredCounter)
                    If (err < errBest) Then
                        bestCounter = count
                        bestDec = decimationCounter
                        errBest = err
                        bestActualCounter = countersSum
                        bestDeca = decaCounter
                        ' With a single loop, an exact match here ends the whole search.
                        If (err = 0) Then
                            Exit For
                        End If
                    End If


                Next
                srCounter = bestCounter
                dec = bestDec
                deca = bestDeca
                ' If no decimation passed the tests, the outputs and the result are 0.
                srate = (bestCounter * bestDec * bestDeca) / clockFrequency
            Catch ex As Exception
                srate = -1
                Dim msg As String = ex.Message
            End Try
            Return srate


        End Function

        ''' <summary>
        ''' A simpler search over decimation 512 down to 1, with burst counts from 375 to 3000 and
        ''' no throughput or storage checks.
        ''' </summary>
        Private Function FindClosestInterval2(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
            Dim srate As Double = 0
            Dim bestDec As Long
            Dim bestDeca As Long
            Dim bestCounter As Long
            Dim desiredCounter As Double
            Dim actualCounter As Double
            Dim bestActualCounter As Double
            Dim count As Long
            Dim analogCount As Integer = 0
            Dim err As Double
            Dim errBest As Double
            Dim countersSum As Double
            Dim clockFrequency As Integer = 60000000
            Dim maxBurstCounter As Integer = 3000
            Dim minBurstCounter As Integer = 375
            Dim maxDec As Integer = 512
            Dim maxDeca As Integer = MAX_DECA_VALUE

            Try
                ' Uses the local clock. This search has no storage-mode or throughput tests.
                desiredCounter = desiredInterval * clockFrequency


                ' Same upper bound as FindClosestInterval4: 3000 * 512 * 40000 = 61440000000
                ' ticks.
                errBest = CDbl(maxBurstCounter) * CDbl(maxDec) * maxDeca
                If (desiredCounter > errBest) Then
                    Return -5
                End If

                ' Here count holds the decimation, walking from 512 down to 1. bestDec takes its
                ' value.
                For count = maxDec To 1 Step -1
                    ' The smallest averaging that keeps the burst count at or below 3000.
                    actualCounter = Math.Ceiling(desiredCounter / (maxBurstCounter * count))
                    ' The burst count that best fits the remaining ticks.
                    bestActualCounter = Math.Round(desiredCounter / (count * actualCounter))
                    If (bestActualCounter > maxBurstCounter) Then
                        Exit For
                    End If
                    If (bestActualCounter < minBurstCounter) Then
                        Continue For
                    End If
                    ' Example at 1 ms: decimations 512 to 161 give burst counts under 375.
                    ' Decimation 160 gives 375 * 160 * 1 = 60000, an exact match that ends the
                    ' scan.
                    countersSum = bestActualCounter * count * actualCounter
                    err = Math.Abs(countersSum - desiredCounter)
                    If (err < errBest) Then
                        bestCounter = bestActualCounter
                        bestDec = count
                        errBest = err
                        bestDeca = actualCounter
                        If (err = 0) Then
                            Exit For
                        End If
                    End If
                Next
                srCounter = bestCounter
                dec = bestDec
                deca = bestDeca
                srate = (bestCounter * bestDec * bestDeca) / clockFrequency
            Catch ex As Exception
                srate = -1
                Dim msg As String = ex.Message
            End Try
            Return srate


        End Function

        ''' <summary>
        ''' Fixes averaging first, as the smallest value that lets 512 * 30000 cover the request.
        ''' For each burst count it then tries the decimation just below and just above the
        ''' remaining ticks. Returns -2 when averaging would have to exceed 40000.
        ''' </summary>
        Private Function FindClosestInterval1(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double


            Dim srate As Double = 0
            Dim aux As Long
            Dim bestDec As Long
            Dim bestDeca As Long
            Dim bestCount As Long
            Dim decaCount As Long
            Dim desiredCount As Double
            Dim auxCount As Double
            Dim bestAuxCount As Double
            Dim errBest As Double
            Dim count As Long
            Dim analogCount As Integer = 0
            Try
                ' The target in clock ticks.
                desiredCount = desiredInterval * BASE_CLOCK_FREQUENCY
                ' The \ operator converts both operands to Long before dividing, so a fractional
                ' tick count is rounded to a whole number first.
                decaCount = desiredCount \ (MAX_DEC_VALUE * MAX_BURST_COUNTER)
                ' Rounds the integer quotient up when it is not exact. Example: 60000 ticks give
                ' 60000 \ 15360000 = 0, which is not the exact 0.0039, so averaging becomes 1.
                If decaCount <> (desiredCount / (MAX_DEC_VALUE * MAX_BURST_COUNTER)) Then
                    decaCount += 1
                End If
                If decaCount > MAX_DECA_VALUE Then
                    srate = -2
                Else
                    ' Averaging is fixed before the scan and is not revisited.
                    bestDeca = decaCount
                    ' The remaining ticks to split between burst count and decimation.
                    desiredCount /= decaCount
                    ' errBest starts at 0, so firstTime forces the first candidate to be accepted.
                    Dim firstTime As Boolean = True
                    ' Scans every burst count from 10000 to 30000. At 1 ms the first count, 10000,
                    ' already gives decimation 6 with zero error, and the strict comparisons keep
                    ' that result.
                    For count = MIN_BURST_COUNTER To MAX_BURST_COUNTER

                        ' Floor decimation for this burst count, e.g. 60000 \ 10000 = 6. The next
                        ' step also tries 7.
                        aux = desiredCount \ count
                        ' Decimation is limited to 512, the same as MAX_DEC_VALUE.
                        If aux > 512 Then
                            'next count if dec is too big
                            Continue For
                        End If
                        'compute the closest counter
                        auxCount = count * aux
                        Dim currentError As Double = Math.Abs(auxCount - desiredCount)
                        If (currentError < errBest Or firstTime) Then
                            firstTime = False
                            bestCount = count
                            bestDec = aux
                            errBest = currentError
                            bestAuxCount = auxCount
                        End If
                        aux += 1
                        If aux > 512 Then
                            'next count if dec is too big
                            Continue For
                        End If

                        ' The upper neighbour can win. Example: count 10001 gives 60000 \ 10001 =
                        ' 5, product 50005 and error 9995, while decimation 6 gives 60006 and
                        ' error 6.
                        auxCount = count * aux
                        currentError = Math.Abs(auxCount - desiredCount)
                        If (currentError < errBest Or currentError = -1) Then
                            bestCount = count
                            bestDec = aux
                            errBest = currentError
                            bestAuxCount = auxCount
                        End If


                    Next
                End If
                srCounter = bestCount
                dec = bestDec
                deca = bestDeca
                'calculate sampling interval
                srate = (bestCount * bestDec * bestDeca) / BASE_CLOCK_FREQUENCY
            Catch ex As Exception
                srate = -1
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim msg As String = ex.Message
            End Try
            Return srate
        End Function
        Private Function FindClosestInterval3(ByVal desiredInterval As Double, ByVal srCounter As Integer, ByVal dec As Integer, ByVal deca As Integer) As Double


            Dim srate As Double = 0
            Dim count As Long
            Dim decValue As Long
            Dim decaValue As Long
            Dim auxCount As Double
            Dim bestCount As Long
            Dim bestDec As Long
            Dim bestDeca As Long
            Dim bestAuxCount As Double
            Dim errBest As Double
            Dim analogCount As Integer = 0
            Try
                Dim currentError As Double
                Dim desiredCount As Double = desiredInterval * BASE_CLOCK_FREQUENCY
                count = MIN_BURST_COUNTER
                decValue = MIN_DEC_VALUE
                decaValue = MIN_DECA_VALUE
                auxCount = count * decValue * decaValue
                ' errBest starts 100 ticks above the error of the smallest product, so the first
                ' count, which has exactly that error, is accepted.
                errBest = Math.Abs(auxCount - desiredCount) + 100.0
                For count = MIN_BURST_COUNTER To MAX_BURST_COUNTER
                    auxCount = count * decValue * decaValue
                    currentError = Math.Abs(auxCount - desiredCount)
                    If currentError < errBest Then
                        bestCount = count
                        bestDec = decValue
                        bestDeca = decaValue
                        errBest = currentError
                        bestAuxCount = auxCount
                    Else
                        srCounter = bestCount
                        dec = decValue
                        deca = decaValue
                        Return auxCount

                    End If
                Next
            Catch ex As Exception
                Dim msg As String = ex.Message
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)

                srate = -1
            End Try
            Return srate
        End Function

        ''' <summary>
        ''' Applies the closest achievable interval to the burst divider, decimation and averaging
        ''' fields, and returns the interval actually set. It returns -1 when the request fails the
        ''' throughput check up front or an exception occurs. It returns 0 when the throughput check
        ''' after the search fails; in that case the counters keep their previous values.
        ''' </summary>
        Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval
            Dim out As Double = 0
            Dim count As Long
            ' count, Dec and Deca are Long, while FindClosestInterval takes ByRef Integer
            ' parameters. VB passes them through temporary Integer copies and writes the results
            ' back after the call.
            Dim Dec As Long
            Dim Deca As Long
            Dim converted As Double
            Dim prevSampleInterval As Double = 0.0R
            Dim desiredInterval As Double = Interval
            Dim actualThroughputBin As Double
            ' Counts enabled channels of every type, not only analog ones.
            Dim totalEnabledChannels As Integer

            Try
                ' Counts over the Channels copy. The enable flags live on the shared channel
                ' objects, so the count is current.
                For Each c As IChannel In Channels
                    If (c.Enabled) Then
                        totalEnabledChannels += 1
                    End If
                Next
                ' Rejects the request before any search when enabled channels / interval exceeds
                ' 160000 per second. Example: 11 channels at 50 µs is 220000, so -1 is returned.
                If totalEnabledChannels / Interval > DI4008.MAX_THROUGHPUT Then
                    ' A zero Interval with channels enabled divides to infinity and returns here.
                    ' With no channels enabled, 0 / 0 is NaN, which fails the comparison, so the
                    ' search still runs.
                    Return -1
                End If
                ' The interval passed on is the caller's value. Any adjustment the search makes
                ' shows up only in the returned interval.
                converted = FindClosestInterval(Interval, count, Dec, Deca)
                ' When the search returns -5 or -1, or accepts no candidate, count, Dec and Deca
                ' are 0. The throughput below is then infinite, and the method returns 0 with the
                ' fields unchanged. With no channel enabled, those zeros are written to the fields
                ' instead.
                If (totalEnabledChannels > 0) Then
                    ' Throughput from the counters actually found. Example: 11 channels at 60000
                    ' ticks gives 60e6 * 11 / 60000 = 11000 per second.
                    actualThroughputBin = BASE_CLOCK_FREQUENCY * totalEnabledChannels / (count * Dec * Deca)
                Else
                    ' With no channel enabled, throughput stays 0 after this message, so the new
                    ' counters are still applied below.
                    MsgBox("no channels enabled")
                End If
                ' The fields are written only after this check, so a rejected interval leaves the
                ' previous counter settings in place.
                If (actualThroughputBin <= MAX_THROUGHPUT) Then
                    Me._burstrateDivider = count
                    Me._decimationFactor = Dec
                    Me._averagingCounter = Deca
                    out = converted
                    ' _sampleInterval mirrors the achieved interval, but SampleInterval keeps
                    ' reading the three counters just written.
                    Me._sampleInterval = converted
                    prevSampleInterval = Me._decimationFactor * Me._averagingCounter
                Else
                    ' Also reached after a failed search, as traced above; the method then returns
                    ' 0.
                    MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
                End If
            Catch ex As Exception


                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)

                ' FindClosestInterval handles its own exceptions and reports them as -1 through
                ' converted, so this handler covers the counting, throughput and assignment steps.
                Return -1
            End Try

            Return out
        End Function

        ''' <summary>
        ''' Bounds built from the class constants. The longest interval is 30000 * 40000 * 512 /
        ''' 60e6 = 10240 s; the shortest is 10000 * 1 * 1 / 60e6, about 0.167 ms.
        ''' </summary>
        Private Function GetSampleIntervalRange() As Range(Of Double)
            Dim out As New Range(Of Double)
            Dim value As Double
            Try
                ' CDbl makes the whole product Double, since 30000 * 40000 * 512 would overflow
                ' Integer.
                value = CDbl(MAX_BURST_COUNTER) * MAX_DECA_VALUE * MAX_DEC_VALUE / BASE_CLOCK_FREQUENCY
                out.Maximum = value

                value = CDbl(MIN_BURST_COUNTER) * MIN_DEC_VALUE * MIN_DECA_VALUE / BASE_CLOCK_FREQUENCY
                out.Minimum = value
            Catch ex As Exception


                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)


                Dim msg As String = ex.Message
            End Try
            ' A new instance on every call.
            Return out
        End Function
#End Region

#Region "classes"


#Region "DI4008AnalogIn"
        ''' <summary>
        ''' One thermocouple input with a signed 16-bit data range. By default it is type J, with
        ''' thermocouple index 2 and input range THERMOCOUPLE_RANGES item 2; these three defaults
        ''' must stay consistent with each other.
        ''' </summary>
        Private Class DI4008AnalogIn
            Implements IChannel, IAnalogVoltage, IIn, ISensor, IWelrovanChannel, IThermocouple

            ''' <summary>
            ''' Set only by the constructor. Number has no setter.
            ''' </summary>
            Private _number As Integer
            ''' <summary>
            ''' DataRange returns this instance itself.
            ''' </summary>
            Private _dataRange As New Range(Of Double)(-32768, 32767)
            ''' <summary>
            ''' Off by default. FindClosestInterval and SetSampleInterval count only enabled
            ''' channels.
            ''' </summary>
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1.0R
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            ''' <summary>
            ''' Replaced by each constructor and by Initialize. InputRange's getter rewrites its
            ''' bounds in place from the selected entry.
            ''' </summary>
            Private _inputRange As Range(Of Double)
            ''' <summary>
            ''' The eight thermocouple ranges from THERMOCOUPLE_RANGES, copied into new Range
            ''' objects.
            ''' </summary>
            Private _possibleInputRanges As New List(Of Range(Of Double))
            Private _sensorInputRange As New Range(Of Double)
            Private _sensorOutputRange As New Range(Of Double)
            Private _sensorOutputUnits As String = "DegC"
            Private _sensorInputUnits As String = "DegC"
            Private _annotation As String = " "
            ''' <summary>
            ''' The default reporting method is chosen by position with ElementAt(1), not by key, so
            ''' reordering these entries changes the default.
            ''' </summary>
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {
                {8, "Last Point"},
                {0, "Average/CIC"},
                {1, "Max"},
                {2, "Min"}
            }
            ''' <summary>
            ''' Keys are thermocouple indexes. Index 2 maps to J, which matches the default
            ''' _thermocoupleIndex and input range.
            ''' </summary>
            Private _possibleTCTypes As New Dictionary(Of Integer, TCType) From {
                {0, TCType.B},
                {1, TCType.E},
                {2, TCType.J},
                {3, TCType.K},
                {4, TCType.R},
                {5, TCType.S},
                {6, TCType.T},
                {7, TCType.N}
                }
            ''' <summary>
            ''' _units ("DegC") and _engineeringUnits ("degC") are separate fields, read and written
            ''' by Units and engineeringUnits respectively.
            ''' </summary>
            Private _units As String = "DegC"
            Private _m As Double = 1.0R
            Private _b As Double = 0.0R
            ''' <summary>
            ''' Set True by every constructor and by Initialize. Only changedFlag clears it.
            ''' </summary>
            Private _changedFlag As Boolean = False

            Private _windowSlope As Single = 1.0F
            Private _windowOffset As Single = 0.0F
            ''' <summary>
            ''' Replaced in every constructor, which recomputes both values from the input range
            ''' before any property can read them.
            ''' </summary>
            Private _euSlope As Double = (_sensorInputRange.Maximum - _sensorInputRange.Minimum) * 2.0R / 32768.0R
            Private _euOffset As Double = (_sensorInputRange.Maximum + _sensorInputRange.Minimum) / 2.0R
            Private _engineeringUnits As String = "degC"
            ''' <summary>
            ''' Replaced by the channel number in every constructor.
            ''' </summary>
            Private _physicalChannel As Integer = 1
            Private _mvFullScaleIndex As Integer = 1
            Private _gainIndex As Integer = 0
            Private _acquisitionMode As Integer = 1
            Private _thermocoupleIndex As Integer = 0
            ''' <summary>
            ''' Kept apart from _thermocoupleIndex: Type and thermocoupleType read different fields.
            ''' </summary>
            Private _thermocoupleType As TCType = TCType.J
            Private _inputRangeIndex As Integer = 0
            Private _possibleGainIndexes As New List(Of Integer)({&H0})

            ''' <summary>
            ''' Builds one analog channel. The device constructors pass 0 to 7.
            ''' </summary>
            Public Sub New(ByVal number As Integer)
                Me._number = number
                ' Ranges are added in the same order as THERMOCOUPLE_RANGES, so InputRangeIndex n
                ' selects entry n of that table.
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(0).Minimum, Module1.THERMOCOUPLE_RANGES.Item(0).Maximum))
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(1).Minimum, Module1.THERMOCOUPLE_RANGES.Item(1).Maximum))
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(2).Minimum, Module1.THERMOCOUPLE_RANGES.Item(2).Maximum))
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(3).Minimum, Module1.THERMOCOUPLE_RANGES.Item(3).Maximum))
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(4).Minimum, Module1.THERMOCOUPLE_RANGES.Item(4).Maximum))
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(5).Minimum, Module1.THERMOCOUPLE_RANGES.Item(5).Maximum))
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(6).Minimum, Module1.THERMOCOUPLE_RANGES.Item(6).Maximum))
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(7).Minimum, Module1.THERMOCOUPLE_RANGES.Item(7).Maximum))
                Me._supportedTypes.Add(GetType(DI4008AnalogIn))
                ' Position 1 of the reporting modes, which is "Average/CIC" with key 0.
                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)

                ' New channels start flagged as changed.
                Me._changedFlag = True
                ' Entry 2 of the table, built as a new Range so the THERMOCOUPLE_RANGES entries
                ' are not shared with this channel.
                Me._inputRange = New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(2).Minimum, Module1.THERMOCOUPLE_RANGES.Item(2).Maximum)

                Me._windowSlope = 1.0F
                Me._windowOffset = 0.0F
                ' Engineering-unit scaling from the input range: slope = span / 16384 and offset =
                ' (max + min) / 32768.
                Me._euSlope = (Me._inputRange.Maximum - Me._inputRange.Minimum) / 16384.0R
                Me._euOffset = (Me._inputRange.Maximum + Me._inputRange.Minimum) / 32768.0R
                Me._engineeringUnits = "degC"
                ' The same value as Number. Under the device layout this is 0 to 7.
                Me._physicalChannel = number
                Me._mvFullScaleIndex = 1
                Me._gainIndex = 0
                Me._acquisitionMode = 0
                ' Index 2 maps to J in _possibleTCTypes, matching the type set next.
                Me._thermocoupleIndex = 2
                Me._thermocoupleType = TCType.J
                ' The bounds are copied into the sensor ranges' own instances, so later changes to
                ' _inputRange do not move them.
                Me._sensorInputRange.Maximum = Me._inputRange.Maximum
                Me._sensorInputRange.Minimum = Me._inputRange.Minimum
                Me._sensorOutputRange.Maximum = Me._inputRange.Maximum
                Me._sensorOutputRange.Minimum = Me._inputRange.Minimum
                ' Both sensor unit strings follow the engineering units, "degC".
                Me._sensorInputUnits = Me._engineeringUnits
                Me._sensorOutputUnits = Me._engineeringUnits
            End Sub

            Public Sub New()
                ' Number reads _number, which is still 0 here, so the parameterless constructor
                ' gives channel 0 and physical channel 0.
                Me._number = Number
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(0).Minimum, Module1.THERMOCOUPLE_RANGES.Item(0).Maximum))
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(1).Minimum, Module1.THERMOCOUPLE_RANGES.Item(1).Maximum))
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(2).Minimum, Module1.THERMOCOUPLE_RANGES.Item(2).Maximum))
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(3).Minimum, Module1.THERMOCOUPLE_RANGES.Item(3).Maximum))
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(4).Minimum, Module1.THERMOCOUPLE_RANGES.Item(4).Maximum))
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(5).Minimum, Module1.THERMOCOUPLE_RANGES.Item(5).Maximum))
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(6).Minimum, Module1.THERMOCOUPLE_RANGES.Item(6).Maximum))
                Me._possibleInputRanges.Add(New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(7).Minimum, Module1.THERMOCOUPLE_RANGES.Item(7).Maximum))
                Me._supportedTypes.Add(GetType(DI4008AnalogIn))
                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)

                Me._changedFlag = True
                Me._inputRange = New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(2).Minimum, Module1.THERMOCOUPLE_RANGES.Item(2).Maximum)

                Me._windowSlope = 1.0F
                Me._windowOffset = 0.0F
                Me._euSlope = (Me._inputRange.Maximum - Me._inputRange.Minimum) / 16384.0R
                Me._euOffset = (Me._inputRange.Maximum + Me._inputRange.Minimum) / 32768.0R
                Me._engineeringUnits = "degC"
                Me._physicalChannel = Number
                Me._mvFullScaleIndex = 1
                Me._gainIndex = 0
                Me._acquisitionMode = 0
                Me._thermocoupleIndex = 2
                Me._thermocoupleType = TCType.J
                Me._sensorInputRange.Maximum = Me._inputRange.Maximum
                Me._sensorInputRange.Minimum = Me._inputRange.Minimum
                Me._sensorOutputRange.Maximum = Me._inputRange.Maximum
                Me._sensorOutputRange.Minimum = Me._inputRange.Minimum
                Me._sensorInputUnits = Me._engineeringUnits
                Me._sensorOutputUnits = Me._engineeringUnits
            End Sub

            ''' <summary>
            ''' Restores the constructor defaults, but not the number, enable flag, annotation,
            ''' units, input range index or the lists of possible values. Returns 0, or -1 when a
            ''' step throws.
            ''' </summary>
            Public Function Initialize() As Integer Implements IChannel.Initialize
                Dim outVar As Integer = 0
                Try
                    Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
                    Me._changedFlag = True
                    ' A new instance, so a Range obtained from InputRange before this call no
                    ' longer tracks the channel.
                    Me._inputRange = New Range(Of Double)(Module1.THERMOCOUPLE_RANGES.Item(2).Minimum, Module1.THERMOCOUPLE_RANGES.Item(2).Maximum)

                    Me._windowSlope = 1.0F
                    Me._windowOffset = 0.0F
                    Me._euSlope = (Me._inputRange.Maximum - Me._inputRange.Minimum) / 16384.0R
                    Me._euOffset = (Me._inputRange.Maximum + Me._inputRange.Minimum) / 32768.0R
                    Me._engineeringUnits = "degC"
                    ' Number still holds the constructor value.
                    Me._physicalChannel = Me.Number
                    Me._mvFullScaleIndex = 1
                    Me._gainIndex = 0
                    Me._acquisitionMode = 0
                    Me._thermocoupleIndex = 2
                    Me._thermocoupleType = TCType.J
                    Me._sensorInputRange.Maximum = Me._inputRange.Maximum
                    Me._sensorInputRange.Minimum = Me._inputRange.Minimum
                    Me._sensorOutputRange.Maximum = Me._inputRange.Maximum
                    Me._sensorOutputRange.Minimum = Me._inputRange.Minimum
                    Me._sensorInputUnits = Me._engineeringUnits
                    Me._sensorOutputUnits = Me._engineeringUnits
                Catch ex As Exception
                    outVar = -1
                    logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                    SaveToLogFile(logFileName, logText)

                End Try
                Return outVar
            End Function

            Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
                Get
                    Return Me._dataRange
                End Get
            End Property
            Public Property Enabled() As Boolean Implements IChannel.Enabled
                Get
                    Return Me._enabled
                End Get
                Set(ByVal value As Boolean)
                    Me._enabled = value
                End Set
            End Property
            Public ReadOnly Property Number() As Integer Implements IChannel.Number
                Get
                    Return Me._number
                End Get
            End Property
            Public Property OversamplingFactor() As Double Implements IChannel.OversamplingFactor
                Get
                    Return Me._oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    Me._oversamplingFactor = value
                End Set
            End Property
            ''' <summary>
            ''' Any pair is accepted, not only entries of PossibleReportingMethods.
            ''' </summary>
            Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
                Get
                    Return Me._oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    Me._oversamplingMethod = value
                End Set
            End Property
            Public Property Annotation() As String Implements IChannel.Annotation
                Get
                    Return Me._annotation
                End Get
                Set(ByVal value As String)
                    Me._annotation = value
                End Set
            End Property
            Public Property Units() As String Implements IChannel.Units
                Get
                    Return Me._units
                End Get
                Set(ByVal value As String)
                    ' Units are cut to 5 characters, e.g. "Kelvin" becomes "Kelvi".
                    If value.Count > 5 Then
                        Dim outValue As String = value.Substring(0, 5)
                        Me._units = outValue
                    Else
                        Me._units = value
                    End If

                End Set
            End Property
            Public ReadOnly Property SupportedTypes() As List(Of Type) Implements IChannel.SupportedTypes
                Get
                    Dim out As New List(Of Type)(Me._supportedTypes)
                    Return out
                End Get
            End Property
            ''' <summary>
            ''' _available is a Boolean, and VB converts True to -1 for this Integer property.
            ''' </summary>
            Public ReadOnly Property Available() As Integer Implements IIn.Available
                Get
                    Return Me._available
                End Get
            End Property
            Public Property InputRangeIndex() As Integer Implements IIn.InputRangeIndex
                Get
                    Return Me._inputRangeIndex
                End Get
                Set(ByVal value As Integer)
                    ' An out-of-range index is ignored and the previous one kept. Valid indexes
                    ' are 0 to 7 for the eight thermocouple ranges.
                    If (value >= 0 And value < PossibleInputRanges.Count) Then
                        Me._inputRangeIndex = value
                    End If
                End Set
            End Property
            Public Property InputRange() As Range(Of Double) Implements IIn.InputRange
                Get
                    ' Refreshes and returns the same Range instance, so callers holding it see
                    ' changes made through InputRangeIndex. Assignments to this property are
                    ' ignored.
                    Me._inputRange.Maximum = PossibleInputRanges.Item(Me._inputRangeIndex).Maximum
                    Me._inputRange.Minimum = PossibleInputRanges.Item(Me._inputRangeIndex).Minimum
                    Return Me._inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                End Set
            End Property
            ''' <summary>
            ''' The live list. Its Count bounds InputRangeIndex, so adding or removing entries
            ''' changes which indexes are accepted.
            ''' </summary>
            Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
                Get
                    Return Me._possibleInputRanges
                End Get
            End Property
            ''' <summary>
            ''' The live dictionary. Changing it changes what ElementAt(1) picks in Initialize.
            ''' </summary>
            Public ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
                Get
                    Return Me._possibleOversamplingModes
                End Get

            End Property
            Public Property SensorInputRange() As Range(Of Double) Implements ISensor.SensorInputRange
                Get
                    Return Me._sensorInputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    ' Copies the bounds into the existing instance instead of replacing it, so
                    ' earlier references see the new values.
                    Me._sensorInputRange.Maximum = value.Maximum
                    Me._sensorInputRange.Minimum = value.Minimum
                End Set
            End Property
            Public Property SensorOutputRange() As Range(Of Double) Implements ISensor.SensorOutputRange
                Get
                    Return Me._sensorOutputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    ' Copied into the existing instance, as with SensorInputRange.
                    Me._sensorOutputRange.Maximum = value.Maximum
                    Me._sensorOutputRange.Minimum = value.Minimum
                End Set
            End Property
            ''' <summary>
            ''' The setter ignores its value. Reads return "degC" from construction.
            ''' </summary>
            Public Property SensorOutputUnits() As String Implements ISensor.SensorOutputUnits
                Get

                    Return Me._sensorOutputUnits
                End Get
                Set(ByVal value As String)
                End Set
            End Property
            ''' <summary>
            ''' Writes are likewise ignored, and reads return "degC".
            ''' </summary>
            Public Property SensorUnits() As String Implements ISensor.SensorUnits
                Get
                    Return Me._sensorInputUnits
                End Get
                Set(ByVal value As String)
                End Set
            End Property
            Public Property m() As Double Implements ISensor.m
                Get
                    Return Me._m
                End Get
                Set(ByVal value As Double)
                    Me._m = value
                End Set
            End Property
            Public Property b() As Double Implements ISensor.b
                Get

                    Return Me._b

                End Get
                Set(ByVal value As Double)
                    Me._b = value
                End Set
            End Property
            Public Property changedFlag() As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return Me._changedFlag
                End Get
                Set(ByVal value As Boolean)
                    Me._changedFlag = value
                End Set
            End Property
            ''' <summary>
            ''' The interface passes a Byte, which is stored in an Integer field.
            ''' </summary>
            Public Property acquisitionMode() As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return Me._acquisitionMode
                End Get
                Set(ByVal value As Byte)
                    Me._acquisitionMode = value And 255
                End Set
            End Property
            Public Property gGainIndex() As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    Return Me._gainIndex
                End Get
                Set(ByVal value As Byte)
                    Dim i As Integer = 0
                    Me._gainIndex = value And 65535
                    For i = 0 To Me._possibleGainIndexes.Count - 1
                        If Me._gainIndex = Me._possibleGainIndexes.Item(i) Then
                            Exit For
                        End If
                    Next
                    Me._inputRangeIndex = i
                    Me._inputRange.Minimum = PossibleInputRanges.Item(Me._inputRangeIndex).Minimum
                    Me._inputRange.Maximum = PossibleInputRanges.Item(Me._inputRangeIndex).Maximum

                End Set
            End Property

            Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return Me._engineeringUnits
                End Get
                Set(ByVal value As String)
                    ' Always stored as exactly 5 characters. Longer text is cut and shorter text
                    ' is right-padded, e.g. "Hz" becomes "Hz   "; an empty value becomes five
                    ' spaces.
                    If value.Length > 5 Then
                        Me._engineeringUnits = value.Substring(0, 5)
                    ElseIf value.Length < 1 Then
                        Me._engineeringUnits = Space(5)
                    Else
                        Me._engineeringUnits = value & Space(5 - value.Length)
                    End If

                End Set
            End Property
            Public Property euOffset As Double Implements IWelrovanChannel.euOffset
                Get
                    Return Me._euOffset

                End Get
                Set(ByVal value As Double)
                    Me._euOffset = value
                End Set
            End Property
            Public Property euSlope As Double Implements IWelrovanChannel.euSlope
                Get
                    Return Me._euSlope

                End Get
                Set(ByVal value As Double)
                    Me._euSlope = value
                End Set
            End Property
            ''' <summary>
            ''' Returns _mvFullScaleIndex, which the constructors set to 1 for this channel type.
            ''' </summary>
            Public Property mvFullScale As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return Me._mvFullScaleIndex

                End Get
                Set(ByVal value As Byte)
                    Me._mvFullScaleIndex = value And 255
                End Set
            End Property
            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return Me._physicalChannel

                End Get
                Set(ByVal value As Byte)
                    Me._physicalChannel = value And 255
                End Set
            End Property
            ''' <summary>
            ''' Reads and writes _thermocoupleIndex only. Type reads _thermocoupleType, so setting
            ''' one does not update the other.
            ''' </summary>
            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return Me._thermocoupleIndex

                End Get
                Set(ByVal value As Byte)
                    Me._thermocoupleIndex = value And 255
                End Set
            End Property

            Public Property windowOFfset As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return Me._windowOffset
                End Get
                Set(ByVal value As Single)
                    Me._windowOffset = value
                End Set
            End Property
            Public Property windowSlope As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return Me._windowSlope

                End Get
                Set(ByVal value As Single)
                    Me._windowSlope = value
                End Set
            End Property
            ''' <summary>
            ''' Constant False. Writes are ignored.
            ''' </summary>
            Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)
                    'do nothing
                End Set
            End Property
            Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)
                    'do nothing
                End Set
            End Property
            ''' <summary>
            ''' Constant False. Writes are ignored.
            ''' </summary>
            Public Property unipolarFlag As Boolean Implements IAnalogVoltage.unipolarFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)
                    'do nothing
                End Set
            End Property
            ''' <summary>
            ''' The live dictionary, not a copy.
            ''' </summary>
            Public ReadOnly Property SupportedThermocoupleTypes As Dictionary(Of Integer, TCType) Implements IThermocouple.SupportedThermocoupleTypes
                Get
                    Return Me._possibleTCTypes
                End Get
            End Property
            ''' <summary>
            ''' Accepts any TCType without updating _thermocoupleIndex.
            ''' </summary>
            Public Property Type As TCType Implements IThermocouple.Type
                Get
                    Return Me._thermocoupleType
                End Get
                Set(value As TCType)
                    Me._thermocoupleType = value
                End Set
            End Property
        End Class
#End Region

#Region "DI4008DigitalIn"
        ''' <summary>
        ''' A digital port input reported in LSB, with ports 0 to 6 and input range -128 to 128.
        ''' </summary>
        Private Class DI4008DigitalIn
            Implements IChannel, IDigital, IIn, IWelrovanChannel
            ''' <summary>
            ''' Set by the numbered constructor only.
            ''' </summary>
            Private _number As Integer
            ''' <summary>
            ''' Returned by DataRange as this same instance.
            ''' </summary>
            Private _priberoRange As New Range(Of Double)(-32768, 32767)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1.0R
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            ''' <summary>
            ''' Constructors and Initialize copy the bounds of _possibleInputRanges(0) into this
            ''' instance rather than replacing it.
            ''' </summary>
            Private _inputRange As New Range(Of Double)(-128, 128)
            Private _possibleInputRanges As New List(Of Range(Of Double))

            ''' <summary>
            ''' Set to IODirection.READ by every constructor and by Initialize.
            ''' </summary>
            Private _iODirection As Integer = 0
            Private _annotation As String = " "
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {
                {8, "Last Point"},
                {0, "Average/CIC"},
                {1, "Max"},
                {2, "Min"}
            }
            ''' <summary>
            ''' Five characters including padding, the width that engineeringUnits enforces.
            ''' </summary>
            Private _units As String = "LSB  "
            ''' <summary>
            ''' Ports can replace this instance with the caller's own.
            ''' </summary>
            Private _ports As New Range(Of Integer)(0, 6)
            Private _changedFlag As Boolean = False

            Private _windowSlope As Single = 1.0F
            Private _windowOffset As Single = 0.0F
            ''' <summary>
            ''' Replaced in every constructor, which derives slope and offset from the input range.
            ''' </summary>
            Private _euSlope As Double = 20.0R / 16384.0R
            Private _euOffset As Double = 0.0R
            Private _engineeringUnits As String = "LSB  "
            ''' <summary>
            ''' Replaced by the channel number. The device passes 8.
            ''' </summary>
            Private _physicalChannel As Integer = 9
            Private _mvFullScaleIndex As Integer = 0
            Private _gainIndex As Integer = &H0
            Private _acquisitionMode As Integer = &H28
            Private _thermocoupleIndex As Integer = 0

            ''' <summary>
            ''' Builds the digital channel. The device constructors pass 8.
            ''' </summary>
            Public Sub New(ByVal number As Integer)
                Me._number = number
                Me._possibleInputRanges.Add(New Range(Of Double)(-128, 128))
                Me._supportedTypes.Add(GetType(DI4008DigitalIn))
                Me._iODirection = IODirection.READ

                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
                Me._changedFlag = True

                Me._inputRange.Maximum = Me._possibleInputRanges.Item(0).Maximum
                Me._inputRange.Minimum = Me._possibleInputRanges.Item(0).Minimum
                Me._windowSlope = 1.0F
                Me._windowOffset = 0.0F
                ' With -128 to 128 the slope is 256 / 16384 = 0.015625 and the offset is 0.
                Me._euSlope = (Me._inputRange.Maximum - Me._inputRange.Minimum) / 16384.0R
                Me._euOffset = (Me._inputRange.Maximum + Me._inputRange.Minimum) / 32768.0R
                Me._engineeringUnits = "LSB  "
                ' The same value as Number. The device layout gives 8.
                Me._physicalChannel = number
                Me._mvFullScaleIndex = 0
                Me._gainIndex = 0
                ' 40 is the same value as the &H28 used in the field initializer and in
                ' Initialize.
                Me._acquisitionMode = 40
                Me._thermocoupleIndex = 0
            End Sub

            ''' <summary>
            ''' _number is never set here, so Number, and with it the physical channel, is 0.
            ''' </summary>
            Public Sub New()
                Me._possibleInputRanges.Add(New Range(Of Double)(-128, 128))
                Me._supportedTypes.Add(GetType(DI4008DigitalIn))
                Me._iODirection = IODirection.READ

                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
                Me._changedFlag = True

                Me._inputRange.Maximum = Me._possibleInputRanges.Item(0).Maximum
                Me._inputRange.Minimum = Me._possibleInputRanges.Item(0).Minimum
                Me._windowSlope = 1.0F
                Me._windowOffset = 0.0F
                Me._euSlope = (Me._inputRange.Maximum - Me._inputRange.Minimum) / 16384.0R
                Me._euOffset = (Me._inputRange.Maximum + Me._inputRange.Minimum) / 32768.0R
                Me._engineeringUnits = "LSB  "
                Me._physicalChannel = Me.Number
                Me._mvFullScaleIndex = 0
                Me._gainIndex = 0
                Me._acquisitionMode = 40
                Me._thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' Keeps the same _inputRange instance and copies bounds into it, unlike the analog and
            ''' frequency channels, whose Initialize replaces it.
            ''' </summary>
            Public Function Initialize() As Integer Implements IChannel.Initialize
                Dim outVar As Integer = 0
                Try
                    Me._iODirection = IODirection.READ
                    Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
                    Me._changedFlag = True
                    Me._inputRange.Maximum = Me._possibleInputRanges.Item(0).Maximum
                    Me._inputRange.Minimum = Me._possibleInputRanges.Item(0).Minimum
                    Me._windowSlope = 1.0F
                    Me._windowOffset = 0.0F
                    Me._euSlope = (Me._inputRange.Maximum - Me._inputRange.Minimum) / 16384.0R
                    Me._euOffset = (Me._inputRange.Maximum + Me._inputRange.Minimum) / 32768.0R
                    Me._engineeringUnits = "LSB  "
                    Me._physicalChannel = Me.Number
                    Me._mvFullScaleIndex = 0
                    Me._gainIndex = &H0
                    Me._acquisitionMode = &H28
                    Me._thermocoupleIndex = 0
                Catch ex As Exception
                    outVar = -1
                    logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                    SaveToLogFile(logFileName, logText)

                End Try
                Return outVar
            End Function

            Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
                Get
                    Return Me._priberoRange
                End Get
            End Property
            Public Property Enabled() As Boolean Implements IChannel.Enabled
                Get
                    Return Me._enabled
                End Get
                Set(ByVal value As Boolean)
                    Me._enabled = value
                End Set
            End Property
            Public ReadOnly Property Number() As Integer Implements IChannel.Number
                Get
                    Return Me._number
                End Get
            End Property
            Public Property OversamplingFactor() As Double Implements IChannel.OversamplingFactor
                Get
                    Return Me._oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    Me._oversamplingFactor = value
                End Set
            End Property
            Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
                Get
                    Return Me._oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    Me._oversamplingMethod = value
                End Set
            End Property
            Public Property Annotation() As String Implements IChannel.Annotation
                Get
                    Return Me._annotation
                End Get
                Set(ByVal value As String)
                    Me._annotation = value
                End Set
            End Property
            ''' <summary>
            ''' Writes are ignored. Reads return "LSB  ".
            ''' </summary>
            Public Property Units() As String Implements IChannel.Units
                Get
                    Return Me._units
                End Get
                Set(ByVal value As String)
                End Set
            End Property

            Public ReadOnly Property SupportedTypes() As List(Of Type) Implements IChannel.SupportedTypes
                Get
                    Dim out As New List(Of Type)(Me._supportedTypes)
                    Return out
                End Get
            End Property
            ''' <summary>
            ''' Settable here, unlike on the counter and frequency channels.
            ''' </summary>
            Public Property Direction() As Integer Implements IDigital.Direction
                Get
                    Return Me._iODirection
                End Get
                Set(ByVal value As Integer)
                    Me._iODirection = value
                End Set
            End Property
            Public ReadOnly Property Available() As Integer Implements IIn.Available
                Get
                    Return Me._available
                End Get
            End Property
            ''' <summary>
            ''' Copies any bounds into the existing instance without checking them against
            ''' PossibleInputRanges.
            ''' </summary>
            Public Property InputRange() As Range(Of Double) Implements IIn.InputRange
                Get
                    Return Me._inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    Me._inputRange.Maximum = value.Maximum
                    Me._inputRange.Minimum = value.Minimum
                End Set
            End Property
            ''' <summary>
            ''' Stores the caller's instance, not a copy.
            ''' </summary>
            Public Property Ports() As Range(Of Integer) Implements IDigital.Ports
                Get
                    Return Me._ports
                End Get
                Set(ByVal value As Range(Of Integer))
                    Me._ports = value
                End Set
            End Property
            Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
                Get
                    Return Me._possibleInputRanges
                End Get
            End Property
            Public ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
                Get
                    Return Me._possibleOversamplingModes
                End Get

            End Property

            Public Property changedFlag() As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return Me._changedFlag
                End Get
                Set(ByVal value As Boolean)
                    Me._changedFlag = value
                End Set
            End Property
            ''' <summary>
            ''' Writes are ignored. Reads return the mode set at construction.
            ''' </summary>
            Public Property acquisitionMode() As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return Me._acquisitionMode
                End Get
                Set(ByVal value As Byte)

                End Set
            End Property
            ''' <summary>
            ''' Stored without any lookup. This channel has no gain list.
            ''' </summary>
            Public Property gGainIndex() As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    Return Me._gainIndex
                End Get
                Set(ByVal value As Byte)
                    Me._gainIndex = value And 65535
                End Set
            End Property

            ''' <summary>
            ''' Always 0. Writes are ignored.
            ''' </summary>
            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                Get
                    Return 0
                End Get
                Set(value As Integer)

                End Set
            End Property
            Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return Me._engineeringUnits
                End Get
                Set(ByVal value As String)
                    ' Padded or cut to exactly 5 characters, as for the analog channel.
                    If value.Length > 5 Then
                        Me._engineeringUnits = value.Substring(0, 5)
                    ElseIf value.Length < 1 Then
                        Me._engineeringUnits = Space(5)
                    Else
                        Me._engineeringUnits = value & Space(5 - value.Length)
                    End If

                End Set
            End Property
            Public Property euOffset As Double Implements IWelrovanChannel.euOffset
                Get
                    Return Me._euOffset

                End Get
                Set(ByVal value As Double)
                    Me._euOffset = value
                End Set
            End Property
            Public Property euSlope As Double Implements IWelrovanChannel.euSlope
                Get
                    Return Me._euSlope

                End Get
                Set(ByVal value As Double)
                    Me._euSlope = value
                End Set
            End Property
            Public Property mvFullScale As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return Me._mvFullScaleIndex

                End Get
                Set(ByVal value As Byte)
                    Me._mvFullScaleIndex = value And 255
                End Set
            End Property

            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return Me._physicalChannel

                End Get
                Set(ByVal value As Byte)
                    Me._physicalChannel = value And 255
                End Set
            End Property
            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return Me._thermocoupleIndex

                End Get
                Set(ByVal value As Byte)
                    Me._thermocoupleIndex = value And 255
                End Set
            End Property
            Public Property windowOFfset As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return Me._windowOffset
                End Get
                Set(ByVal value As Single)
                    Me._windowOffset = value
                End Set
            End Property
            Public Property windowSlope As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return Me._windowSlope

                End Get
                Set(ByVal value As Single)
                    Me._windowSlope = value
                End Set
            End Property
            Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)
                    'do nothing
                End Set
            End Property
            Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)
                    'do nothing
                End Set
            End Property

        End Class
#End Region

#Region "DI4008CounterIn"
        ''' <summary>
        ''' A counter input with range 0 to 65536. Assignments to Direction, gGainIndex, InputRange,
        ''' Units and acquisitionMode are ignored, and useNewRangeFlag always reads True.
        ''' </summary>
        Private Class DI4008CounterIn
            Implements IChannel, IDigital, IIn, ICounter, IWelrovanChannel

            ''' <summary>
            ''' Number from the numbered constructor. The device layout gives 10.
            ''' </summary>
            Private _number As Integer
            Private _dataRange As New Range(Of Double)(-32768, 32767)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1.0R
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            ''' <summary>
            ''' 0 to 65536, the single entry of _possibleInputRanges.
            ''' </summary>
            Private _inputRange As New Range(Of Double)(0, 65536)
            Private _possibleInputRanges As New List(Of Range(Of Double))

            Private _iODirection As Integer
            ''' <summary>
            ''' Starts as "Cnts", unlike the single space on the other channel types.
            ''' </summary>
            Private _annotation As String = "Cnts"
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {
                {8, "Last Point"},
                {0, "Average/CIC"},
                {1, "Max"},
                {2, "Min"}
            }
            ''' <summary>
            ''' Empty, and Units cannot change it, while engineeringUnits reads "Cnts".
            ''' </summary>
            Private _units As String = ""
            ''' <summary>
            ''' Port range 3 to 3. Ports can replace it.
            ''' </summary>
            Private _ports As New Range(Of Integer)(3, 3)
            Private _changedFlag As Boolean = False

            Private _windowSlope As Single = 1.0F
            Private _windowOffset As Single = 0.0F
            Private _euSlope As Double = 20.0R / 16384.0R
            Private _euOffset As Double = 0.0R
            Private _engineeringUnits As String = "Cnts"
            Private _physicalChannel As Integer = 1
            Private _mvFullScaleIndex As Integer = 0
            ''' <summary>
            ''' Set again by every constructor and by Initialize. gGainIndex's setter ignores
            ''' writes, so the value is kept.
            ''' </summary>
            Private _gainIndex As Integer = &H10
            Private _acquisitionMode As Integer = &H66
            Private _thermocoupleIndex As Integer = 0

            ''' <summary>
            ''' Builds the counter channel. The device constructors pass 10.
            ''' </summary>
            Public Sub New(ByVal number As Integer)
                Me._number = number
                Me._possibleInputRanges.Add(New Range(Of Double)(0, 65536))
                Me._supportedTypes.Add(GetType(DI4008CounterIn))
                ' Position 1, "Average/CIC".
                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
                Me._iODirection = IODirection.READ
                Me._changedFlag = True
                Me._inputRange.Maximum = Me._possibleInputRanges.Item(0).Maximum
                Me._inputRange.Minimum = Me._possibleInputRanges.Item(0).Minimum
                Me._windowSlope = 1.0F
                Me._windowOffset = 0.0F
                ' 0 to 65536 gives a slope of 65536 / 16384 = 4 and an offset of 65536 / 32768 =
                ' 2.
                Me._euSlope = (Me._inputRange.Maximum - Me._inputRange.Minimum) / 16384.0R
                Me._euOffset = (Me._inputRange.Maximum + Me._inputRange.Minimum) / 32768.0R
                Me._engineeringUnits = "Cnts"
                ' The same as Number.
                Me._physicalChannel = number
                Me._mvFullScaleIndex = 0
                Me._gainIndex = &H10
                Me._acquisitionMode = &H66
                Me._thermocoupleIndex = 0
            End Sub

            ''' <summary>
            ''' Without a number argument, Number stays 0 and the physical channel is 0.
            ''' </summary>
            Public Sub New()
                Me._possibleInputRanges.Add(New Range(Of Double)(0, 65536))
                Me._supportedTypes.Add(GetType(DI4008CounterIn))
                Me._iODirection = IODirection.READ
                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
                Me._changedFlag = True
                Me._inputRange.Maximum = Me._possibleInputRanges.Item(0).Maximum
                Me._inputRange.Minimum = Me._possibleInputRanges.Item(0).Minimum
                Me._windowSlope = 1.0F
                Me._windowOffset = 0.0F
                Me._euSlope = (Me._inputRange.Maximum - Me._inputRange.Minimum) / 16384.0R
                Me._euOffset = (Me._inputRange.Maximum + Me._inputRange.Minimum) / 32768.0R
                Me._engineeringUnits = "Cnts"
                Me._physicalChannel = Me.Number
                Me._mvFullScaleIndex = 0
                Me._gainIndex = &H10
                Me._acquisitionMode = &H66
                Me._thermocoupleIndex = 0
            End Sub
            ''' <summary>
            ''' Restores the constructor defaults and copies the bounds into the existing
            ''' _inputRange. Returns 0, or -1 when a step throws.
            ''' </summary>
            Public Function Initialize() As Integer Implements IChannel.Initialize
                Dim outVar As Integer = 0
                Try
                    Me._iODirection = IODirection.READ
                    Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
                    Me._changedFlag = True
                    Me._inputRange.Maximum = Me._possibleInputRanges.Item(0).Maximum
                    Me._inputRange.Minimum = Me._possibleInputRanges.Item(0).Minimum
                    Me._windowSlope = 1.0F
                    Me._windowOffset = 0.0F
                    Me._euSlope = (Me._inputRange.Maximum - Me._inputRange.Minimum) / 16384.0R
                    Me._euOffset = (Me._inputRange.Maximum + Me._inputRange.Minimum) / 32768.0R
                    Me._engineeringUnits = "Cnts"
                    Me._physicalChannel = Me.Number
                    Me._mvFullScaleIndex = 0
                    Me._gainIndex = &H10
                    Me._acquisitionMode = &H66
                    Me._thermocoupleIndex = 0
                Catch ex As Exception
                    outVar = -1
                    logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                    SaveToLogFile(logFileName, logText)

                End Try
                Return outVar
            End Function

            Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
                Get
                    Return Me._dataRange
                End Get
            End Property
            Public Property Enabled() As Boolean Implements IChannel.Enabled
                Get
                    Return Me._enabled
                End Get
                Set(ByVal value As Boolean)
                    Me._enabled = value
                End Set
            End Property
            Public ReadOnly Property Number() As Integer Implements IChannel.Number
                Get
                    Return Me._number
                End Get
            End Property
            Public Property OversamplingFactor() As Double Implements IChannel.OversamplingFactor
                Get
                    Return Me._oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    Me._oversamplingFactor = value
                End Set
            End Property
            Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
                Get
                    Return Me._oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    Me._oversamplingMethod = value
                End Set
            End Property
            Public Property Annotation() As String Implements IChannel.Annotation
                Get
                    Return Me._annotation
                End Get
                Set(ByVal value As String)
                    Me._annotation = value
                End Set
            End Property
            Public Property Units() As String Implements IChannel.Units
                Get
                    Return Me._units
                End Get
                Set(ByVal value As String)
                End Set
            End Property

            Public ReadOnly Property SupportedTypes() As List(Of Type) Implements IChannel.SupportedTypes
                Get
                    Dim out As New List(Of Type)(Me._supportedTypes)
                    Return out
                End Get
            End Property
            Public Property Direction() As Integer Implements IDigital.Direction
                Get
                    Return Me._iODirection
                End Get
                Set(ByVal value As Integer)
                End Set
            End Property
            ''' <summary>
            ''' True becomes -1 for this Integer property.
            ''' </summary>
            Public ReadOnly Property Available() As Integer Implements IIn.Available
                Get
                    Return Me._available
                End Get
            End Property
            ''' <summary>
            ''' Returns the live instance. Writes are ignored.
            ''' </summary>
            Public Property InputRange() As Range(Of Double) Implements IIn.InputRange
                Get
                    Return Me._inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                End Set
            End Property
            Public Property Ports() As Range(Of Integer) Implements IDigital.Ports
                Get
                    Return Me._ports
                End Get
                Set(ByVal value As Range(Of Integer))
                    Me._ports = value
                End Set
            End Property
            Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
                Get
                    Return Me._possibleInputRanges
                End Get
            End Property
            Public ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
                Get
                    Return Me._possibleOversamplingModes
                End Get

            End Property
            Public Sub Reset() Implements ICounter.Reset
            End Sub

            Public Property changedFlag() As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return Me._changedFlag
                End Get
                Set(ByVal value As Boolean)
                    Me._changedFlag = value
                End Set
            End Property
            Public Property acquisitionMode() As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return Me._acquisitionMode
                End Get
                Set(ByVal value As Byte)

                End Set
            End Property
            Public Property gGainIndex() As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    Return Me._gainIndex
                End Get
                Set(ByVal value As Byte)
                End Set
            End Property

            ''' <summary>
            ''' Always 0. Writes are ignored.
            ''' </summary>
            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                Get
                    Return 0
                End Get
                Set(value As Integer)

                End Set
            End Property
            Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return Me._engineeringUnits
                End Get
                Set(ByVal value As String)
                    If value.Length > 5 Then
                        Me._engineeringUnits = value.Substring(0, 5)
                    ElseIf value.Length < 1 Then
                        Me._engineeringUnits = Space(5)
                    Else
                        Me._engineeringUnits = value & Space(5 - value.Length)
                    End If

                End Set
            End Property
            Public Property euOffset As Double Implements IWelrovanChannel.euOffset
                Get
                    Return Me._euOffset

                End Get
                Set(ByVal value As Double)
                    Me._euOffset = value
                End Set
            End Property
            Public Property euSlope As Double Implements IWelrovanChannel.euSlope
                Get
                    Return Me._euSlope

                End Get
                Set(ByVal value As Double)
                    Me._euSlope = value
                End Set
            End Property
            Public Property mvFullScale As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return Me._mvFullScaleIndex

                End Get
                Set(ByVal value As Byte)
                    Me._mvFullScaleIndex = value And 255
                End Set
            End Property
            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return Me._physicalChannel

                End Get
                Set(ByVal value As Byte)
                    Me._physicalChannel = value And 255
                End Set
            End Property
            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return Me._thermocoupleIndex

                End Get
                Set(ByVal value As Byte)
                    Me._thermocoupleIndex = value And 255
                End Set
            End Property
            Public Property windowOFfset As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return Me._windowOffset

                End Get
                Set(ByVal value As Single)
                    Me._windowOffset = value
                End Set
            End Property
            Public Property windowSlope As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return Me._windowSlope

                End Get
                Set(ByVal value As Single)
                    Me._windowSlope = value
                End Set
            End Property
            ''' <summary>
            ''' Constant True, unlike on the analog and digital channels.
            ''' </summary>
            Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
                Get
                    Return True
                End Get
                Set(ByVal value As Boolean)
                    'do nothing
                End Set
            End Property
            Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)
                    'do nothing
                End Set
            End Property

        End Class
#End Region

#Region "DI4008Frequency In"
        ''' <summary>
        ''' Frequency input in Hz. Its input ranges are the frequency ranges, and the gain index
        ''' follows Rate or gGainIndex.
        ''' </summary>
        Private Class DI4008FrequencyIn
            Implements IChannel, IIn, IFrequency, IDigital, IWelrovanChannel

            Private _number As Integer
            Private _dataRange As New Range(Of Double)(-32768, 32767)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1.0R
            Private _supportedTypes As New List(Of Type)
            Private _available As Boolean = True
            ''' <summary>
            ''' Replaced by a new 0 to 10000 instance in every constructor and in Initialize.
            ''' </summary>
            Private _inputRange As New Range(Of Double)(0, 65536)

            Private _iODirection As Integer
            ''' <summary>
            ''' 10000 Hz maps to gain 3 in _frequencyIndex, which is the default _gainIndex, and
            ''' range index 0 is 0 to 10000, so the three defaults agree.
            ''' </summary>
            Private _rate As Double = 10000.0R
            ''' <summary>
            ''' Ten ranges, in the order of the positions in _possibleGainIndexes.
            ''' </summary>
            Private _possibleFrequencyRanges As New List(Of Range(Of Double))
            Private _annotation As String = " "
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {
            {8, "Last Point"},
            {0, "Average/CIC"},
            {1, "Max"},
            {2, "Min"}
            }
            ''' <summary>
            ''' Maps a Rate in Hz to the gain index that Rate writes. Only these twelve rates are
            ''' accepted.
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
            ''' <summary>
            ''' Port range 2 to 2. Ports can replace it.
            ''' </summary>
            Private _ports As New Range(Of Integer)(2, 2)
            Private _changedFlag As Boolean = False

            Private _windowSlope As Single = 1.0F
            Private _windowOffset As Single = 0.0F
            Private _euSlope As Double = 20.0R / 16384.0R
            Private _euOffset As Double = 0.0R
            Private _engineeringUnits As String = "Hz"
            Private _physicalChannel As Integer = 1
            Private _mvFullScaleIndex As Integer = 0
            Private _gainIndex As Integer = &H3
            Private _acquisitionMode As Integer = &H65
            Private _thermocoupleIndex As Integer = 0

            Private _newGainFlag As Boolean = False
            Private myConstants As New Header.Constants

            Private _baseFrequency As Double = 100000.0R
            ''' <summary>
            ''' Index 0 selects 0 to 10000, consistent with the default gain &amp;H3 at position 0.
            ''' </summary>
            Private _inputRangeIndex As Integer = 0
            ''' <summary>
            ''' A gain's position in this list is the input range index chosen by gGainIndex.
            ''' </summary>
            Private _possibleGainIndexes As New List(Of Integer)({&H3, &H4, &H5, &H6, &H7, &H8, &H9, &HA, &HB, &HC})

            ''' <summary>
            ''' Builds the frequency channel. The device constructors pass 9.
            ''' </summary>
            Public Sub New(ByVal number As Integer)
                Me._number = number

                ' The descending order pairs each range with the gain at the same position.
                ' Example: Rate 1000 gives gain 6, which sits at position 3 of
                ' _possibleGainIndexes, and entry 3 here is 0 to 1000.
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
                Me._supportedTypes.Add(GetType(DI4008FrequencyIn))
                Me._iODirection = IODirection.READ

                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
                Me._changedFlag = True
                ' A new instance, not an entry of _possibleFrequencyRanges.
                Me._inputRange = New Range(Of Double)(0, 10000)
                Me._windowSlope = 1.0F
                Me._windowOffset = 0.0F
                ' 0 to 10000 gives a slope of 10000 / 16384 = 0.6103515625 and an offset of 10000
                ' / 32768 = 0.30517578125.
                Me._euSlope = (Me._inputRange.Maximum - Me._inputRange.Minimum) / 16384.0R
                Me._euOffset = (Me._inputRange.Maximum + Me._inputRange.Minimum) / 32768.0R
                Me._engineeringUnits = "Hz"
                ' The same as Number. The device layout gives 9.
                Me._physicalChannel = number
                Me._mvFullScaleIndex = 0
                Me._gainIndex = &H3
                Me._acquisitionMode = &H65
                Me._thermocoupleIndex = 0

            End Sub

            Public Sub New()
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
                Me._supportedTypes.Add(GetType(DI4008FrequencyIn))
                Me._iODirection = IODirection.READ

                Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
                Me._changedFlag = True
                Me._inputRange = New Range(Of Double)(0, 10000)
                Me._windowSlope = 1.0F
                Me._windowOffset = 0.0F
                Me._euSlope = (Me._inputRange.Maximum - Me._inputRange.Minimum) / 16384.0R
                Me._euOffset = (Me._inputRange.Maximum + Me._inputRange.Minimum) / 32768.0R
                Me._engineeringUnits = "Hz"
                Me._physicalChannel = Me.Number
                Me._mvFullScaleIndex = 0
                Me._gainIndex = &H3
                Me._acquisitionMode = &H65
                Me._thermocoupleIndex = 0

            End Sub
            Public Function Initialize() As Integer Implements IChannel.Initialize
                Dim outVar As Integer = 0
                Try
                    Me._iODirection = IODirection.READ

                    Me._oversamplingMethod = Me._possibleOversamplingModes.ElementAt(1)
                    Me._changedFlag = True
                    ' A new instance, so a Range obtained earlier from InputRange no longer tracks
                    ' the channel. _rate and _inputRangeIndex are not reset.
                    Me._inputRange = New Range(Of Double)(0, 10000)
                    Me._windowSlope = 1.0F
                    Me._windowOffset = 0.0F
                    Me._euSlope = (Me._inputRange.Maximum - Me._inputRange.Minimum) / 16384.0R
                    Me._euOffset = (Me._inputRange.Maximum + Me._inputRange.Minimum) / 32768.0R
                    Me._engineeringUnits = "Hz"
                    Me._physicalChannel = Me.Number
                    Me._mvFullScaleIndex = 0
                    Me._gainIndex = &H3
                    Me._acquisitionMode = &H65
                    Me._thermocoupleIndex = 0
                Catch ex As Exception
                    outVar = -1
                    logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                    SaveToLogFile(logFileName, logText)

                End Try
                Return outVar
            End Function

            Public ReadOnly Property DataRange() As Range(Of Double) Implements IChannel.DataRange
                Get
                    Return Me._dataRange
                End Get
            End Property
            Public Property Enabled() As Boolean Implements IChannel.Enabled
                Get
                    Return Me._enabled
                End Get
                Set(ByVal value As Boolean)
                    Me._enabled = value
                End Set
            End Property
            Public ReadOnly Property Number() As Integer Implements IChannel.Number
                Get
                    Return Me._number
                End Get
            End Property
            Public Property OversamplingFactor() As Double Implements IChannel.OversamplingFactor
                Get
                    Return Me._oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    Me._oversamplingFactor = value
                End Set
            End Property
            Public Property OversamplingMethod() As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
                Get
                    Return Me._oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    Me._oversamplingMethod = value
                End Set
            End Property
            Public Property Annotation() As String Implements IChannel.Annotation
                Get
                    Return Me._annotation
                End Get
                Set(ByVal value As String)
                    Me._annotation = value
                End Set
            End Property
            ''' <summary>
            ''' Writes are ignored. Reads return "Hz".
            ''' </summary>
            Public Property Units() As String Implements IChannel.Units
                Get
                    Return Me._units
                End Get
                Set(ByVal value As String)
                End Set
            End Property

            Public ReadOnly Property SupportedTypes() As List(Of Type) Implements IChannel.SupportedTypes
                Get
                    Dim out As New List(Of Type)(Me._supportedTypes)
                    Return out
                End Get
            End Property
            ''' <summary>
            ''' Writes are ignored. Reads return IODirection.READ from construction.
            ''' </summary>
            Public Property Direction() As Integer Implements IDigital.Direction
                Get
                    Return Me._iODirection
                End Get
                Set(ByVal value As Integer)
                End Set
            End Property
            Public ReadOnly Property Available() As Integer Implements IIn.Available
                Get
                    Return Me._available
                End Get
            End Property
            ''' <summary>
            ''' The getter returns the instance as is, without refreshing it from InputRangeIndex.
            ''' The setter copies any bounds into it.
            ''' </summary>
            Public Property InputRange() As Range(Of Double) Implements IIn.InputRange
                Get
                    Return Me._inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    Me._inputRange.Maximum = value.Maximum
                    Me._inputRange.Minimum = value.Minimum
                End Set
            End Property
            Public Property Ports() As Range(Of Integer) Implements IDigital.Ports
                Get
                    Return Me._ports
                End Get
                Set(ByVal value As Range(Of Integer))
                    Me._ports = value
                End Set
            End Property
            Public ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
                Get
                    ' PossibleInputRanges and SupportedFrequencyRanges return the same list, so
                    ' InputRangeIndex indexes _possibleFrequencyRanges.
                    Return Me._possibleFrequencyRanges
                End Get
            End Property
            Public ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
                Get
                    Return Me._possibleOversamplingModes
                End Get

            End Property
            Public Property Rate() As Double Implements IFrequency.Rate

                Get
                    Return Me._rate
                End Get
                Set(ByVal value As Double)
                    Me._rate = value
                    ' CInt rounds the rate before the lookup. A rate that is not a table key
                    ' throws KeyNotFoundException. Example: 1000 sets gain index 6.
                    Me._gainIndex = Me._frequencyIndex(CInt(Me._rate))
                End Set
            End Property
            ''' <summary>
            ''' The same list as PossibleInputRanges.
            ''' </summary>
            Public ReadOnly Property SupportedFrequencyRanges() As List(Of Range(Of Double)) Implements IFrequency.SupportedFrequencyRanges
                Get
                    Return Me._possibleFrequencyRanges
                End Get
            End Property
            Public Property changedFlag() As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return Me._changedFlag
                End Get
                Set(ByVal value As Boolean)
                    Me._changedFlag = value
                End Set
            End Property
            Public Property acquisitionMode() As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return Me._acquisitionMode
                End Get
                Set(ByVal value As Byte)

                End Set
            End Property
            Public Property gGainIndex() As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    ' Reads come from the selected range index. Example: index 3 returns gain 6.
                    Return Me._possibleGainIndexes.Item(Me._inputRangeIndex)
                End Get
                Set(ByVal value As Byte)
                    Dim validGainValue As Boolean = False
                    Dim i As Integer = 0
                    ' The written gain is stored even when it is not in the list. Only the range
                    ' index falls back.
                    Me._gainIndex = value And 65535
                    For i = 0 To Me._possibleGainIndexes.Count - 1
                        If Me._gainIndex = Me._possibleGainIndexes.Item(i) Then
                            validGainValue = True
                            Exit For
                        End If
                    Next
                    ' An unlisted gain falls back to range index 0 (0 to 10000 Hz). Example: gain
                    ' 3 sits at position 0 and selects 0 to 10000 Hz.
                    If validGainValue Then
                        Me._inputRangeIndex = i
                    Else
                        Me._inputRangeIndex = 0
                    End If
                    ' The bounds are copied into the existing instance.
                    Me._inputRange.Minimum = PossibleInputRanges.Item(Me._inputRangeIndex).Minimum
                    Me._inputRange.Maximum = PossibleInputRanges.Item(Me._inputRangeIndex).Maximum

                End Set
            End Property

            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                Get
                    Return Me._inputRangeIndex
                End Get
                Set(value As Integer)
                    ' An out-of-range index is ignored and the previous one kept.
                    If (value >= 0 And value < PossibleInputRanges.Count) Then
                        ' Only the index changes. _inputRange's bounds are updated by the
                        ' gGainIndex setter, not here.
                        Me._inputRangeIndex = value
                    End If
                End Set
            End Property
            Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return Me._engineeringUnits
                End Get
                Set(ByVal value As String)
                    If value.Length > 5 Then
                        Me._engineeringUnits = value.Substring(0, 5)
                    ElseIf value.Length < 1 Then
                        Me._engineeringUnits = Space(5)
                    Else
                        Me._engineeringUnits = value & Space(5 - value.Length)
                    End If

                End Set
            End Property
            Public Property euOffset As Double Implements IWelrovanChannel.euOffset
                Get
                    Return Me._euOffset

                End Get
                Set(ByVal value As Double)
                    Me._euOffset = value
                End Set
            End Property
            Public Property euSlope As Double Implements IWelrovanChannel.euSlope
                Get
                    Return Me._euSlope

                End Get
                Set(ByVal value As Double)
                    Me._euSlope = value
                End Set
            End Property
            Public Property mvFullScale As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return Me._mvFullScaleIndex

                End Get
                Set(ByVal value As Byte)
                    Me._mvFullScaleIndex = value And 255
                End Set
            End Property
            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return Me._physicalChannel

                End Get
                Set(ByVal value As Byte)
                    Me._physicalChannel = value And 255
                End Set
            End Property
            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return Me._thermocoupleIndex

                End Get
                Set(ByVal value As Byte)
                    Me._thermocoupleIndex = value And 255
                End Set
            End Property
            Public Property windowOFfset As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return Me._windowOffset

                End Get
                Set(ByVal value As Single)
                    Me._windowOffset = value
                End Set
            End Property
            Public Property windowSlope As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return Me._windowSlope

                End Get
                Set(ByVal value As Single)
                    Me._windowSlope = value
                End Set
            End Property
            ''' <summary>
            ''' Constant True, as on the counter channel.
            ''' </summary>
            Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
                Get
                    Return True
                End Get
                Set(ByVal value As Boolean)
                    'do nothing
                End Set
            End Property
            Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)
                    'do nothing
                End Set
            End Property
        End Class

#End Region


#End Region

    End Class


End Namespace
