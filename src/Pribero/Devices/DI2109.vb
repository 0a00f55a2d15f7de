' Models a data-acquisition unit on a LibUsbDotNet USB link or a UDP link and serves it through
' the device, storage, trigger and timed-storage interfaces. The constructors store the connection
' and build eleven channel objects numbered 0 to 10: eight analog inputs, then one digital, one
' frequency and one counter input. Revision, key and support queries send ASCII "info" commands
' through SendCommandWithEcho, opening the link first when it is closed, and the revision and key
' properties cache the first non-empty answer. The sample interval comes from three integer
' counters over a 120 MHz clock, and SetSampleInterval picks those counters through
' FindClosestInterval before storing them.
Imports System.Threading
Imports System.Threading.Thread
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Xml.Serialization
Imports LibUsbDotNet
Imports LibUsbDotNet.Main
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.Pribero.Trigger
Imports WindowsApplication1.Pribero.Math
Imports WindowsApplication1.Pribero.Storage
Imports WindowsApplication1.Pribero.Devices


Namespace Pribero.Devices
    ''' <summary>
    ''' One object carries every interface, so storage, trigger and timed-storage settings sit in
    ''' plain fields of this class, and code holding the device reaches them by casting it to the
    ''' matching interface. Apart from the revision and support checks, the properties below store
    ''' and return values without talking to the hardware.
    ''' </summary>
    Public Class DI2109
        Implements IDevice, IStorage, ITrigger, Pribero.Storage.ITimedStorage

        'define constants
        Friend Const ModelName As String = "DI-2108P"
        ''' <summary>
        ''' The backslash is integer division, so the literal is converted to a Long, divided by 1
        ''' and widened back to Double, leaving 120,000,000. Every interval formula in this class
        ''' divides a counter product by this value, which turns clock ticks into seconds.
        ''' </summary>
        Friend Const BASE_CLOCK_FREQUENCY As Double = 120000000.0 \ 1
        ''' <summary>
        ''' FindClosestInterval loops the burst counter between these two bounds when no frequency
        ''' channel is enabled. At the lower bound one channel is sampled at 120,000,000 / 750 =
        ''' 160,000 per second, which matches MAX_THROUGHPUT.
        ''' </summary>
        Friend Const MAX_BURST_COUNTER As Integer = 6000
        Friend Const MIN_BURST_COUNTER As Integer = 750
        ''' <summary>
        ''' The decimation factor must lie from 1 to 512 in the interval search. The shortest
        ''' reachable interval uses every minimum, 750 x 1 x 1 / 120,000,000 = 6.25 microseconds, as
        ''' GetSampleIntervalRange reports.
        ''' </summary>
        Friend Const MAX_DEC_VALUE As Integer = 512
        Friend Const MIN_DEC_VALUE As Integer = 1
        ''' <summary>
        ''' The averaging counter must lie from 1 to 40,000. With every maximum the product is 6000
        ''' x 512 x 40000 = 1.2288e11 clock ticks, or 1024 seconds, the longest interval the search
        ''' and GetSampleIntervalRange accept.
        ''' </summary>
        Friend Const MAX_DECA_VALUE As Integer = 40000
        Friend Const MIN_DECA_VALUE As Integer = 1
        ''' <summary>
        ''' Aggregate samples per second over all enabled channels. SetSampleInterval rejects a
        ''' request when enabled channels divided by the interval exceeds it: 11 channels at 50
        ''' microseconds give 220,000 and are refused.
        ''' </summary>
        Friend Const MAX_THROUGHPUT As Double = 160000.0 \ 1
        ''' <summary>
        ''' MaxThroughput reports this lower cap whenever the frequency channel is enabled. The
        ''' search uses MAX_DECA_VALUE, which holds the same 40,000, as its aggregate cap in that
        ''' case.
        ''' </summary>
        Friend Const MAX_THROUGHPUT_WITH_RATE As Double = 40000.0 \ 1
        ''' <summary>
        ''' Used as the lowest burst counter once any frequency channel is enabled. At 3000 a single
        ''' channel runs at 120,000,000 / 3000 = 40,000 samples per second.
        ''' </summary>
        Friend Const MIN_BURST_COUNTER_WITH_RATE As Integer = 3000
        ''' <summary>
        ''' The hardware revision string is parsed as hexadecimal before this comparison, so 80 is
        ''' &amp;H50: a revision reading "50" passes and "4F", which is 79, does not.
        ''' </summary>
        Friend Const HARDWARE_REV_RECORD_ON_PU_SUPPORTED As Integer = 80
        Friend Const HARDWARE_REV_ETHERNET_SUPPORTED As Integer = 256
        Friend Const FIRMWARE_REV_UTC_SUPPORTED As Single = 1.39
        ''' <summary>
        ''' DecimationFactor clamps values above this limit; it equals MAX_DEC_VALUE, the limit the
        ''' interval search applies.
        ''' </summary>
        Friend Const _maxDecimationFactor As Integer = 512
        ''' <summary>
        ''' Uses the same hexadecimal comparison and threshold as the record-on-power-up check, so
        ''' both properties give the same answer for any revision string.
        ''' </summary>
        Friend Const HARDWARE_REV_STAND_ALONE_SUPPORTED As Integer = 80


        ''' <summary>
        ''' Each constructor replaces this with 375 to 65535, and the BurstRateDivider setter drops
        ''' values the range does not contain. SetSampleInterval writes the divider field directly,
        ''' so this range does not gate the search result.
        ''' </summary>
        Friend _burstRateDividerRange As New Range(Of Integer)
        Dim _Description As String
        Dim _Running As Boolean
        ''' <summary>
        ''' Holds either a LibUSBConnection or a UDPConnection; the methods below test its runtime
        ''' type and cast before every transport-specific call, so other IConnection types get no
        ''' hardware queries.
        ''' </summary>
        Public WithEvents _Connection As IConnection
        ''' <summary>
        ''' Created with the object; GetHardwareRev2 polls its Available count during its first
        ''' wait, while every other read goes through _Connection.
        ''' </summary>
        Public WithEvents _UDPListener As New UdpClient
        Friend _commandBuffer() As Byte
        Dim _acquiring As Boolean = False
        Dim _DataBuffer() As Int16
        Dim _asciData As String = ""


        'public properties
        Friend _serialNumber As List(Of String)
        Dim _dllName As String
        ''' <summary>
        ''' Plain status code exposed through Status; the UDP constructor sets it to 0 and
        ''' GetSerialNumber sets it to 2 when its outer handler catches an exception.
        ''' </summary>
        Friend _status As Integer = 0
        Dim _ModelNumber As String = ModelName
        ''' <summary>
        ''' Cache for Key: while it holds an empty string, each read of Key calls GetKey again.
        ''' </summary>
        Friend _key As String = ""
        Dim _analogChannelsRange As New Range(Of Integer)
        Dim _digitalChannelsRange As New Range(Of Integer)
        Dim _rateChannelsRange As New Range(Of Integer)
        Dim _counterChannelsRange As New Range(Of Integer)
        ''' <summary>
        ''' SampleInterval stores requests here, yet its getter recomputes from the three counters,
        ''' so the value read back depends on _burstrateDivider, _decimationFactor and
        ''' _averagingCounter.
        ''' </summary>
        Dim _sampleInterval As Double = 1 / 1000.0
        Dim _decimationFactor As Integer = 1
        ''' <summary>
        ''' With the default decimation and averaging of 1, this divider gives 60000 / 120,000,000 =
        ''' 0.0005 seconds as the initial sample interval.
        ''' </summary>
        Dim _burstrateDivider As Integer = 60000
        Dim _averagingCounter As Integer = 1
        ''' <summary>
        ''' Clamp used by the AveragingCounter setter; SetSampleInterval writes averaging values
        ''' from its search straight into the field, where the search allows up to 40,000.
        ''' </summary>
        Dim _maxAveragingCounter As Integer = 32767
        ''' <summary>
        ''' Cache for HardwareRev, filled on the first read that gets a non-empty answer; the
        ''' support checks parse it as hexadecimal.
        ''' </summary>
        Dim _HardwareRev As String = ""
        Dim _StandaloneFlag As Boolean = False
        Dim _connectionType As Type
        Dim _ethernetSupportedFlag As Boolean = False
        Dim _fileFormat As FileFormat = Pribero.Storage.FileFormat.WHC
        Dim _fileSize As Long = 0
        Dim _recordingLength As Long = 0
        Dim _recordingMode As RecordingMode
        Dim _headerSize As Integer = 1536
        Dim _triggerChannel As Integer = 0
        Dim _triggerIndex As Integer = 0
        Dim _triggerHysteresis As Double = 0
        Dim _triggerLevel As Double = 0.0
        Dim _postTriggerLength As UInt32 = 0
        Dim _preTriggerLength As UInt32 = 0
        Dim _triggerReArm As Boolean = False
        Dim _TriggerSlope As Integer = 0
        Dim _triggerUnits As String = ""
        Dim _triggerEnabled As Integer = 0
        Dim _remoteStorageEnabled As Integer = 0
        Dim _remoteStorageLevel As Integer = 0
        ''' <summary>
        ''' Filled from HYSTERESIS_VALUES in each constructor and handed out by reference through
        ''' PossibleHysteresisValues, so changes made by a caller show up here.
        ''' </summary>
        Dim _possibleHysteresisValues As New List(Of Double)
        Dim _viewerAvailable As Boolean = False
        ''' <summary>
        ''' Cache for FirmwareRev, holding the two-decimal string made by GetFirmwareRev; it stays
        ''' empty, and the device is asked again, until a reply arrives.
        ''' </summary>
        Dim _firwareRev As String = ""
        Dim _sampleIntervalMode As Integer = (1)
        Dim _recordOnPUSupportedFlag As Boolean = False
        Dim _syncSupportedFlag As Boolean = True
        ''' <summary>
        ''' Both dates are taken when the object is constructed, because field initializers run at
        ''' the start of every constructor.
        ''' </summary>
        Dim _startDateTime As DateTime = Now()
        Dim _endDateTime As DateTime = Now()
        Dim _dailyRecordFlag As Boolean = False
        Dim _timedStorageFlag As Boolean = False
        ''' <summary>
        ''' Set only by LocaltimeSupported, so UTCSupportFlag reads False until LocaltimeSupported
        ''' has been evaluated at least once.
        ''' </summary>
        Dim _UTCSupportFlag As Boolean = False
        Dim _UTCFlag As Boolean = True
        Dim _recordOnPowerUpFlag As Boolean = False


        ''' <summary>
        ''' Order matters: indexes 0 to 7 are analog, 8 digital, 9 frequency and 10 counter, and
        ''' MaxThroughput reads index 9 directly.
        ''' </summary>
        Dim _Channels As List(Of IChannel) = New List(Of IChannel)


        ''' <summary>
        ''' Sixteen entries keyed 0 to 15; the constructors copy the values, converted to Double,
        ''' into _possibleHysteresisValues.
        ''' </summary>
        Private HYSTERESIS_VALUES As New Dictionary(Of Integer, Integer)() From {{0, 0}, _
                                                                                 {1, 16}, _
                                                                                 {2, 32}, _
                                                                                 {3, 48}, _
                                                                                 {4, 64}, _
                                                                                 {5, 96}, _
                                                                                 {6, 144}, _
                                                                                 {7, 208}, _
                                                                                 {8, 304}, _
                                                                                 {9, 448}, _
                                                                                 {10, 640}, _
                                                                                 {11, 928}, _
                                                                                 {12, 1344}, _
                                                                                 {13, 1592}, _
                                                                                 {14, 2816}, _
                                                                                 {15, 4080}}

        ''' <summary>
        ''' Builds the USB device from a registry entry and a list of serial numbers; the connection
        ''' is opened on the first entry, so an empty list raises an index error before any field is
        ''' set.
        ''' </summary>
        Sub New(ByVal myUSBDevice As UsbRegistry, ByVal serialNumber As List(Of String))
            'initialize usb connection
            _Connection = New LibUSBConnection(myUSBDevice, serialNumber(0))

            _Description = ""
            _Running = False
            _acquiring = False
            ' Copying into a fresh list keeps later changes to the caller's list out of this
            ' device.
            _serialNumber = New List(Of String)
            For Each serial In serialNumber
                _serialNumber.Add(serial)
            Next
            _ModelNumber = ModelName
            ' Analog channels 0 to 7 drive the loop below, so changing the maximum changes how
            ' many analog channels exist and shifts the numbers of the three channels after them.
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            _digitalChannelsRange = New Range(Of Integer)(0, 6)
            _rateChannelsRange = New Range(Of Integer)(1, 1)
            _counterChannelsRange = New Range(Of Integer)(1, 1)
            ' The divider range is set the same way in all three constructors.
            _burstRateDividerRange = New Range(Of Integer)(375, 65535)


            'add all of the channels
            Dim i As Integer
            ' After the loop ends the For variable holds Maximum + 1, here 8, which numbers the
            ' next channel.
            For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                Dim anaChan As New DI2108PAnalogIn(i)
                _Channels.Add(anaChan)
            Next

            ' The digital channel gets number 8, continuing straight after the last analog
            ' channel.
            Dim diChan As New DI2108PDigitalIn(i)
            _Channels.Add(diChan)
            i = i + 1

            ' Number 9 goes to the frequency channel, the index MaxThroughput reads.
            Dim freqChan As New DI2108PFrequencyIn(i)
            _Channels.Add(freqChan)
            i = i + 1

            ' The counter channel is last, with number 10.
            Dim cntrIn As New DI2108PCounterIn(i)
            _Channels.Add(cntrIn)

            ' Clearing first keeps the list at sixteen entries even if it already held values.
            _possibleHysteresisValues.Clear()
            For Each kvp In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(kvp.Value)
            Next
        End Sub

        ''' <summary>
        ''' Builds the USB device from a single serial string and also reads the serial number
        ''' straight from the device descriptor.
        ''' </summary>
        Sub New(ByVal myUSBDevice As UsbRegistry, ByVal serialNumber As String)
            _Connection = New LibUSBConnection(myUSBDevice, serialNumber)

            _Description = ""
            _Running = False
            _acquiring = False

            'get serial number
            Dim tmpDevice As UsbDevice
            ' Open hands back a LibUsbDotNet UsbDevice through its ByRef argument, and its
            ' descriptor supplies the serial string.
            myUSBDevice.Open(tmpDevice)
            Dim deviceSerialNumber As String = tmpDevice.Info.SerialString

            ' A serial shorter than eight characters leaves _serialNumber unassigned (Nothing); a
            ' longer one keeps only its first eight characters, such as "ABCD1234" from
            ' "ABCD1234XYZ".
            If deviceSerialNumber.Length < 8 Then
            Else
                _serialNumber = New List(Of String)
                _serialNumber.Add(deviceSerialNumber.Substring(0, 8))
            End If
            ' The temporary handle is closed here, before the channels are built.
            tmpDevice.Close()


            _ModelNumber = ModelName
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            _digitalChannelsRange = New Range(Of Integer)(0, 6)
            _rateChannelsRange = New Range(Of Integer)(1, 1)
            _counterChannelsRange = New Range(Of Integer)(1, 1)
            _burstRateDividerRange = New Range(Of Integer)(375, 65535)


            'add all of the channels
            Dim i As Integer
            ' Same numbering as the other constructors: eight analog channels, then 8 digital, 9
            ' frequency, 10 counter.
            For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                Dim anaChan As New DI2108PAnalogIn(i)
                _Channels.Add(anaChan)
            Next

            Dim diChan As New DI2108PDigitalIn(i)
            _Channels.Add(diChan)
            i = i + 1

            Dim freqChan As New DI2108PFrequencyIn(i)
            _Channels.Add(freqChan)
            i = i + 1

            Dim cntrIn As New DI2108PCounterIn(i)
            _Channels.Add(cntrIn)

            _possibleHysteresisValues.Clear()
            For Each kvp In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(kvp.Value)
            Next

        End Sub

        ''' <summary>
        ''' Builds the device for a UDP link, taking the serial number from the connection object
        ''' instead of querying hardware.
        ''' </summary>
        Sub New(ByVal myConnection As UDPConnection)
            Dim i As Integer
            'add all of the channels
            Try
                ' Everything runs inside one Try, so an exception at any step stops construction
                ' there and leaves later fields, including the channel list, partly filled.
                _Connection = myConnection

                _Description = ""
                _Running = False
                _acquiring = False
                ' The UDP unit reports a different model string from the USB constructors, which
                ' use the ModelName constant.
                _ModelNumber = "DI-2108PE"
                _serialNumber = New List(Of String)
                _serialNumber.Add(myConnection._SerialNumber)
                ' This sets only the stored request; SampleInterval still reads back from the
                ' counters, 0.0005 seconds with the defaults.
                _sampleInterval = 1 / 100.0
                _analogChannelsRange = New Range(Of Integer)(0, 7)
                _digitalChannelsRange = New Range(Of Integer)(0, 6)
                _rateChannelsRange = New Range(Of Integer)(1, 1)
                _counterChannelsRange = New Range(Of Integer)(1, 1)
                _burstRateDividerRange = New Range(Of Integer)(375, 65535)

                _status = 0

                ' Channel numbering matches the USB constructors, 0 to 10.
                For i = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                    Dim anaChan As New DI2108PAnalogIn(i)
                    _Channels.Add(anaChan)
                Next

                Dim diChan As New DI2108PDigitalIn(i)
                _Channels.Add(diChan)
                i = i + 1

                Dim freqChan As New DI2108PFrequencyIn(i)
                _Channels.Add(freqChan)
                i = i + 1

                Dim cntrIn As New DI2108PCounterIn(i)
                _Channels.Add(cntrIn)

                _possibleHysteresisValues.Clear()
                For Each kvp In HYSTERESIS_VALUES
                    _possibleHysteresisValues.Add(kvp.Value)
                Next
            Catch e As System.Exception
                ' The message is captured in a local and nothing more is done, so the caller gets
                ' an object with no error raised.
                Dim estring As String = e.Message
            End Try

        End Sub

        '##################################################################################################
        'FUNCTION:  Constructor
        'INPUTS:    None
        'OUTPUTS:   None
        'NOTES:     Creates the DI2108P device object
        '##################################################################################################

        Public Property Connection As IConnection Implements IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(ByVal value As IConnection)
                _Connection = value
            End Set
        End Property

        ''' <summary>
        ''' The getter derives the interval from the current counters, while the setter stores the
        ''' raw request; call SetSampleInterval to change the counters.
        ''' </summary>
        Public Property SampleInterval() As Double Implements IDevice.SampleInterval
            Get
                Return GetSampleInterval()
            End Get
            Set(ByVal value As Double)
                ' Stores the value without recalculating counters, so a following read can return
                ' a different number.
                _sampleInterval = value
            End Set
        End Property

        ''' <summary>
        ''' Recomputed on every read from the counter limits: 6.25 microseconds to 1024 seconds.
        ''' </summary>
        Public ReadOnly Property SampleIntervalRange() As Range(Of Double) Implements IDevice.SampleIntervalRange
            Get
                Return GetSampleIntervalRange()
            End Get
        End Property

        ''' <summary>
        ''' The setter caps at 512 but does not raise low values, so zero or negatives are stored as
        ''' given.
        ''' </summary>
        Public Property DecimationFactor() As Integer Implements IDevice.DecimationFactor
            Get
                Return _decimationFactor
            End Get
            Set(ByVal value As Integer)
                ' Example: setting 600 stores 512; setting 300 stores 300.
                If value > _maxDecimationFactor Then
                    _decimationFactor = _maxDecimationFactor
                Else
                    _decimationFactor = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Caps at 32767 and keeps smaller values, including zero and negatives, unchanged.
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
        ''' Reads and writes the burst-rate divider that GetSampleInterval multiplies first.
        ''' </summary>
        Public Property BurstRateDivider() As Integer
            Get
                Return _burstrateDivider
            End Get
            Set(ByVal value As Integer)
                ' Values the range rejects leave the previous divider in place without any error.
                If _burstRateDividerRange.ContainsValue(value) Then
                    _burstrateDivider = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the constant False; no field feeds it.
        ''' </summary>
        Public ReadOnly Property IsRunning() As Boolean Implements IDevice.IsRunning
            Get
                Return False
            End Get
        End Property

        '###############################################################################################
        'FUNCTION:  StandaloneSupported
        'INPUTS:    none
        'OUTPUTS:   true or false depending on support for standalone operation
        'NOTES:     none
        '###############################################################################################
        Public ReadOnly Property StandaloneSupported() As Boolean Implements IDevice.StandaloneSupported
            Get
                ' Reading HardwareRev may query the device the first time. Example: revision "5A"
                ' is 90, which is at least 80, so the flag becomes True.
                If Val("&H" & HardwareRev) >= HARDWARE_REV_STAND_ALONE_SUPPORTED Then
                    _StandaloneFlag = True
                Else
                    _StandaloneFlag = False
                End If
                Return _StandaloneFlag
            End Get
        End Property

        ''' <summary>
        ''' A UDP link counts as Ethernet-capable at once; a USB link is asked only when its
        ''' hardware revision reaches the threshold.
        ''' </summary>
        Public ReadOnly Property EthernetSupported() As Boolean Implements IDevice.EthernetSupported
            Get
                Dim previouslyConnectedFlag As Boolean = False
                ' Over USB the threshold 256 is &H100, so a revision must read at least "100" in
                ' hex.
                If _Connection.GetType Is GetType(UDPConnection) OrElse Val("&H" & HardwareRev) >= HARDWARE_REV_ETHERNET_SUPPORTED Then
                    ' The type test is repeated inside to split the UDP answer from the USB query
                    ' that follows.
                    If _Connection.GetType Is GetType(UDPConnection) Then
                        _ethernetSupportedFlag = True
                    Else
                        ' Remembers whether the link was already open so the query closes only a
                        ' link it opened itself.
                        If Not CType(_Connection, LibUSBConnection).IsConnected Then
                            CType(_Connection, LibUSBConnection).Connect()
                        Else
                            previouslyConnectedFlag = True
                        End If
                        Dim sentCommand As String = "info E"
                        Dim response As String
                        ' Asks for one reply character with a 200 ms timeout; any "1" anywhere in
                        ' the returned text counts as support.
                        response = SendCommandWithEcho(sentCommand, 1, 200)
                        ' An empty reply, as SendCommandWithEcho returns after a logged exception,
                        ' makes the flag False.
                        If response.Contains("1") Then
                            _ethernetSupportedFlag = True
                        Else
                            _ethernetSupportedFlag = False
                        End If
                        ' Restores the previous connection state so callers that hold the link
                        ' open keep it open.
                        If Not previouslyConnectedFlag Then
                            CType(_Connection, LibUSBConnection).Disconnect()
                        End If
                    End If
                Else
                    _ethernetSupportedFlag = False
                End If
                Return _ethernetSupportedFlag
            End Get
        End Property

        Public Property SyncSupported() As Boolean
            Get
                Return _syncSupportedFlag
            End Get
            Set(ByVal value As Boolean)
                _syncSupportedFlag = value
            End Set
        End Property

        ''' <summary>
        ''' Same hexadecimal test as StandaloneSupported, with threshold 80 (&amp;H50).
        ''' </summary>
        Public ReadOnly Property RecordOnPUSupported() As Boolean Implements IDevice.RecordOnPUSupported
            Get
                If Val("&H" & HardwareRev) >= HARDWARE_REV_RECORD_ON_PU_SUPPORTED Then
                    _recordOnPUSupportedFlag = True
                Else
                    _recordOnPUSupportedFlag = False
                End If
                Return _recordOnPUSupportedFlag
            End Get
        End Property

        '##################################################################################################
        'FUNCTION:  IDevice.SerialNumber
        'INPUTS:    None
        'OUTPUTS:   String - value of the property
        'NOTES:     Returns the device's serial numberproperty
        '##################################################################################################
        Public Property SerialNumber() As List(Of String) Implements IDevice.SerialNumber
            Get
                ' Returns the internal list itself, so changes made by a caller alter this
                ' device's serial numbers.
                Return _serialNumber
            End Get
            Set(ByVal value As List(Of String))
                _serialNumber = value
            End Set
        End Property


        '##################################################################################################
        'FUNCTION:  IDevice.Status
        'INPUTS:    None
        'OUTPUTS:   Long - value of the property
        'NOTES:     Returns the device's Status 
        '##################################################################################################
        Public Property Status() As Integer Implements IDevice.Status
            Get
                Return _status
            End Get
            Set(ByVal Value As Integer)
                _status = Value
            End Set
        End Property


        '##################################################################################################
        'FUNCTION:  IDevice.Key
        'INPUTS:    None
        'OUTPUTS:   String - value of the property
        'NOTES:     Returns the device's Key property
        '##################################################################################################
        Public ReadOnly Property Key() As String Implements IDevice.Key
            Get
                ' A failed query returns an empty string, which is not cached, so the next read of
                ' Key tries again.
                If _key = "" Then
                    _key = GetKey()
                End If
                Return _key
            End Get
        End Property

        '##################################################################################################
        'FUNCTION:  IDevice.BaseClockFrequency
        'INPUTS:    None
        'OUTPUTS:   Double - value of the property
        'NOTES:     Returns the device's BaseClockFrequency property
        '##################################################################################################
        Public ReadOnly Property BaseClockFrequency() As Double Implements IDevice.BaseClockFrequency
            Get
                Return BASE_CLOCK_FREQUENCY
            End Get
        End Property

        '##################################################################################################
        'FUNCTION:  IDevice.ModelNumber
        'INPUTS:    None
        'OUTPUTS:   String - value of the property
        'NOTES:     Returns the device's ModelNumber property 
        '##################################################################################################
        Public ReadOnly Property ModelNumber() As String Implements IDevice.ModelNumber
            Get
                Return _ModelNumber
            End Get
        End Property

        '##################################################################################################
        'FUNCTION:  IDevice.FirmwareRev
        'INPUTS:    None
        'OUTPUTS:   String - value of the property
        'NOTES:     Returns the device's Firmware Revision 
        '##################################################################################################
        Public Property FirmwareRev() As String Implements IDevice.FirmwareRev
            Get
                ' The value is fetched once per device object; later reads return the cached
                ' string without contacting the hardware.
                Dim timeoutExtension As Integer = 3
                If _firwareRev = "" Then
                    If TypeOf _Connection Is LibUSBConnection Then
                        _firwareRev = GetFirmwareRev(CType(_Connection, LibUSBConnection))
                        ' A USB reply of "timeout" is treated as no answer, so a later read asks
                        ' again.
                        If _firwareRev = "timeout" Then
                            _firwareRev = ""
                        End If
                    ElseIf TypeOf _Connection Is UDPConnection Then
                        _firwareRev = GetFirmwareRev(CType(_Connection, UDPConnection))
                    End If

                End If
                Return _firwareRev
            End Get
            Set(ByVal value As String)

            End Set
        End Property

        '##################################################################################################
        'FUNCTION:  IDevice.HardwareRev
        'INPUTS:    None
        'OUTPUTS:   String - value of the property
        'NOTES:     Returns the device's Hardware Revision 
        '##################################################################################################
        Public ReadOnly Property HardwareRev() As String Implements IDevice.HardwareRev
            Get
                Dim timeoutExtension As Integer = 3
                ' Cached like FirmwareRev; a USB "timeout" reply is cleared so the next read asks
                ' the device again.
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

        '##################################################################################################
        'FUNCTION:  IDevice.Channels
        'INPUTS:    none
        'OUTPUTS:   List of the Channel objects
        'NOTES:     Returns a list object of the device's Channel objects
        '##################################################################################################
        Public ReadOnly Property Channels() As List(Of IChannel) Implements IDevice.Channels
            Get
                ' Returns a new list so callers cannot add or remove channels, but the channel
                ' objects are shared: setting Enabled on one changes this device.
                Return New List(Of IChannel)(_Channels)
            End Get
        End Property


        '##################################################################################################
        'FUNCTION:  IStorage.FileFormat
        'INPUTS:    none
        'OUTPUTS:   format of the data file
        'NOTES:     Gets and Sets the format of the Data Log file
        '##################################################################################################
        Public Property FileFormat() As FileFormat Implements IStorage.FileFormat
            Get
                Return _fileFormat
            End Get
            Set(ByVal value As FileFormat)
                _fileFormat = value
            End Set
        End Property

        Public Property FileSize As Long Implements IStorage.FileSize
            Get
                Return _fileSize
            End Get
            Set(ByVal value As Long)
                _fileSize = value
            End Set
        End Property

        ''' <summary>
        ''' The Long value is narrowed into an Integer field, so a value outside Integer range
        ''' raises an overflow error when stored.
        ''' </summary>
        Public Property HeaderSize As Long Implements IStorage.HeaderSize
            Get
                Return _headerSize
            End Get
            Set(ByVal value As Long)
                ' Narrowing to Integer happens on this assignment.
                _headerSize = value
            End Set
        End Property

        Public Property RecordingLength As Long Implements IStorage.RecordingLength
            Get
                Return _recordingLength
            End Get
            Set(ByVal value As Long)
                _recordingLength = value
            End Set
        End Property

        Public Property RecordingMode As RecordingMode Implements IStorage.RecordingMode
            Get
                Return _recordingMode
            End Get
            Set(ByVal value As RecordingMode)
                _recordingMode = value
            End Set
        End Property

        'Trigger settings
        Public Property Enabled() As Integer Implements ITrigger.Enabled
            Get
                ' The enabled state is an Integer, stored and returned as given.
                Return _triggerEnabled
            End Get
            Set(ByVal Value As Integer)
                _triggerEnabled = Value
            End Set
        End Property


        '##################################################################################################
        'FUNCTION:  ChannelNumber
        'INPUTS:    Integer - triigger channel number
        'OUTPUTS:   none
        'NOTES:     Gets or Sets the trigger channel
        '##################################################################################################
        Public Property ChannelNumber() As Integer Implements ITrigger.ChannelNumber
            Get
                'the trigger channel number is also displayed in the channel number dropdown of the UI
                'ths means that all multiplexers cause the channel number that we want to displat for the trigger number to vary
                'the actual trigger channel number (0-7) is stored in the variable "my trigger index"
                Return _triggerChannel
            End Get
            Set(ByVal Value As Integer)
                ' Stores the number shown to the user; the underlying trigger index is kept
                ' separately through ChannelIndex.
                _triggerChannel = Value
            End Set
        End Property

        ''' <summary>
        ''' Holds the trigger index the comment on ChannelNumber calls "my trigger index",
        ''' independent of the displayed number.
        ''' </summary>
        Public Property ChannelIndex() As Integer Implements ITrigger.ChannelIndex
            Get
                Return _triggerIndex
            End Get
            Set(ByVal Value As Integer)
                _triggerIndex = Value
            End Set
        End Property

        ''' <summary>
        ''' Any value is accepted; it is not checked against PossibleHysteresisValues.
        ''' </summary>
        Public Property HysteresisValue() As Double Implements ITrigger.HysteresisValue
            Get
                Return _triggerHysteresis
            End Get
            Set(ByVal Value As Double)
                _triggerHysteresis = Value
            End Set
        End Property

        '##################################################################################################
        'FUNCTION:  Level
        'INPUTS:    Doibe - trigge rlevel
        'OUTPUTS:   none
        'NOTES:     Gets or Sets the trigger level
        '##################################################################################################
        Public Property Level() As Double Implements ITrigger.Level
            Get
                Return _triggerLevel
            End Get
            Set(ByVal Value As Double)
                _triggerLevel = Value
            End Set
        End Property

        '##################################################################################################
        'FUNCTION:  ITrigger.PostTriggerLength
        'INPUTS:    UInt32 length of post trigger (0-1G)
        'OUTPUTS:   none
        'NOTES:     Gets or Sets the length of post trigger
        '##################################################################################################
        Public Property PostTriggerLength() As UInt32 Implements ITrigger.PostTriggerLength
            Get
                Return _postTriggerLength
            End Get
            Set(ByVal Value As UInt32)
                _postTriggerLength = Value
            End Set
        End Property

        '##################################################################################################
        'FUNCTION:  ITrigger.PreTriggerLength
        'INPUTS:    UInt32 length of Pre trigger (0-1G)
        'OUTPUTS:   none
        'NOTES:     Gets or Sets the length of pre trigger
        '##################################################################################################
        Public Property PreTriggerLength() As UInt32 Implements ITrigger.PreTriggerLength
            Get
                Return _preTriggerLength
            End Get
            Set(ByVal Value As UInt32)
                _preTriggerLength = Value
            End Set
        End Property

        '##################################################################################################
        'FUNCTION:  ReArm
        'INPUTS:    boolean - true to re-arm after trigger
        'OUTPUTS:   none
        'NOTES:     Gets or Sets whether the trigger re-arms
        '##################################################################################################
        Public Property ReArm() As Boolean Implements ITrigger.ReArm
            Get
                Return _triggerReArm
            End Get
            Set(ByVal Value As Boolean)
                _triggerReArm = Value
            End Set
        End Property

        '##################################################################################################
        'FUNCTION:  Slope
        'INPUTS:    integer -trigger slope
        'OUTPUTS:   none
        'NOTES:     Gets or Sets the slope for the trigger
        '##################################################################################################
        Public Property Slope() As Integer Implements ITrigger.Slope
            Get
                Return _TriggerSlope
            End Get
            Set(ByVal Value As Integer)
                _TriggerSlope = Value
            End Set
        End Property

        '##################################################################################################
        'FUNCTION:  Units
        'INPUTS:    string - trigger units that are being used
        'OUTPUTS:   none
        'NOTES:     Gets the trigger units
        '##################################################################################################
        Public Property Units() As String Implements ITrigger.Units
            Get
                Return _triggerUnits
            End Get
            Set(ByVal Value As String)
                _triggerUnits = Value
            End Set
        End Property

        '##################################################################################################
        'FUNCTION:  PossibleHysteresisValues
        'INPUTS:    none
        'OUTPUTS:   List<double> - list of possible hysteresis values
        'NOTES:     Gets the list of possible hysteresis values
        '##################################################################################################
        Public ReadOnly Property PossibleHysteresisValues() As List(Of Double) Implements ITrigger.PossibleHysteresisValues
            Get
                ' Returns the list by reference, so the caller sees and can change the same
                ' sixteen values.
                Return _possibleHysteresisValues
            End Get
        End Property

        '##################################################################################################
        'FUNCTION:  RemoteStorageEnabled
        'INPUTS:    none
        'OUTPUTS:   Integer - value of RemoteStorageEnabled property
        'NOTES:     Gets and Sets the value of RemoteStorageEnabled property
        '##################################################################################################
        Public Property RemoteStorageEnabled() As Integer Implements IStorage.RemoteStorageEnabled
            Get
                Return _remoteStorageEnabled
            End Get
            Set(ByVal Value As Integer)
                _remoteStorageEnabled = Value
            End Set
        End Property

        Public Property RemoteStorageLevel() As Integer Implements IStorage.RemoteStorageLevel
            Get
                Return _remoteStorageLevel
            End Get
            Set(ByVal Value As Integer)
                _remoteStorageLevel = Value
            End Set
        End Property


        '##################################################################################################
        'FUNCTION:  VeiwerAvailable
        'INPUTS:    none
        'OUTPUTS:   boolean 
        'NOTES:     Gets and Sets the value of viewerAvailable property
        '##################################################################################################
        Public Property VeiwerAvailable() As Boolean Implements IStorage.VeiwerAvailable
            Get
                Return _viewerAvailable
            End Get
            Set(ByVal Value As Boolean)
                _viewerAvailable = Value
            End Set
        End Property

        Public ReadOnly Property MaxThroughput() As Double Implements IStorage.MaxThroughput
            Get
                ' Channels builds a copy on each read, and index 9 is the frequency channel in the
                ' constructors' order; moving channels in the constructors would change which
                ' channel this tests.
                If Channels.Item(9).Enabled = True Then
                    Return MAX_THROUGHPUT_WITH_RATE
                Else
                    Return MAX_THROUGHPUT
                End If
            End Get
        End Property

        ''' <summary>
        ''' Start and end times are stored without checking that the end follows the start.
        ''' </summary>
        Public Property StartDateTime() As DateTime Implements ITimedStorage.StartDateTime
            Get
                Return _startDateTime
            End Get
            Set(ByVal value As DateTime)
                _startDateTime = value
            End Set
        End Property
        Public Property endDateTime() As DateTime Implements ITimedStorage.endDateTime
            Get
                Return _endDateTime
            End Get
            Set(ByVal value As DateTime)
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
        Public Property TimedStorageFlag As Boolean Implements ITimedStorage.TimedStorageFlag
            Get
                Return _timedStorageFlag
            End Get
            Set(ByVal value As Boolean)
                _timedStorageFlag = value
            End Set
        End Property
        Public ReadOnly Property UTCSupportFlag() As Boolean Implements ITimedStorage.UTCSupportFlag
            Get
                ' Returns what LocaltimeSupported last computed; False until that property has
                ' run.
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

        Public ReadOnly Property LocaltimeSupported() As Boolean Implements IStorage.LocaltimeSupported
            Get
                ' Double.TryParse parses with the current culture, and GetFirmwareRev formats with
                ' ToString("F2") in the current culture, so the decimal separators match. The
                ' Single 1.39 widens to about 1.3899999857, so firmware "1.39" passes. An empty
                ' FirmwareRev does not parse and reads as unsupported.
                Dim fwRev As Double
                If Double.TryParse(Me.FirmwareRev, fwRev) AndAlso fwRev >= FIRMWARE_REV_UTC_SUPPORTED Then
                    ' Updating the field here is what makes UTCSupportFlag report the result.
                    _UTCSupportFlag = True
                Else
                    _UTCSupportFlag = False
                End If
                Return _UTCSupportFlag
            End Get
        End Property

        '##################################################################################################################
        'FUNCTION: GetSerialNumber
        'INPUTS:    none
        'OUTPUTS:   string filled with the serial number
        'NOTES:     This function reads the serial number from the associated physical device.
        '           Since this device is ethernet-based, the ethernet port is opened and the 
        '           serial number is requested with the "info 6" command.
        '##################################################################################################################
        Private Function GetSerialNumber() As String
            ' Serial number query over UDP: sends "info 6", waits one second, and reads up to 16
            ' bytes in a single read.
            Dim SerialNumber As String = ""
            Dim returnvalue As String = ""
            Dim startindex As Integer
            Try

                SerialNumber = "info 6"
                Dim send_buf() As Byte = System.Text.Encoding.ASCII.GetBytes(SerialNumber)
                Try
                    ' The cast requires a UDPConnection; on a USB link it throws, which the outer
                    ' handler turns into status 2.
                    CType(_Connection, UDPConnection).Connect()
                    CType(_Connection, UDPConnection).Write(send_buf, 0, Len(SerialNumber))
                    ' The fixed one-second sleep gives the device time to reply before the single
                    ' read.
                    Sleep(1000)
                    Dim recBuffer(15) As Byte
                    Dim byteCount As Integer = CType(_Connection, UDPConnection).Read(recBuffer, 0, 16)
                    SerialNumber = System.Text.Encoding.ASCII.GetString(recBuffer, 0, byteCount)

                    'filter for serial number
                    If Not Len(SerialNumber) < 12 Then
                        Try
                            ' The serial is the eight characters after the echo and one separator:
                            ' from "info 6 ABCD1234" the search finds index 0 and Substring(7, 8)
                            ' returns "ABCD1234".
                            startindex = SerialNumber.IndexOf("info 6")
                            SerialNumber = SerialNumber.Substring(startindex + 7, 8)
                        Catch ex As System.Exception
                            SerialNumber = ""
                        End Try
                    Else
                        SerialNumber = ""
                    End If
                    returnvalue = SerialNumber
                Catch ex As System.Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                ' The link is disconnected whether or not it was open on entry.
                CType(_Connection, UDPConnection).Disconnect()
                Return returnvalue
            Catch ex As System.Exception
                ' Only exceptions outside the inner handler reach here, for example from the cast
                ' or from Disconnect.
                _status = 2
                Return returnvalue
            End Try
        End Function

        ''' <summary>
        ''' Routes a command to the SendCommandEcho overload for the connection's runtime type;
        ''' other connection types, and any exception, give an empty string.
        ''' </summary>
        Public Function SendCommandWithEcho(ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String Implements IDevice.SendCommandWithEcho

            Dim response As String = ""
            Try
                ' The cast matches the overload, so each transport keeps its own read and echo
                ' handling.
                If TypeOf (_Connection) Is UDPConnection Then
                    response = SendCommandEcho(CType(_Connection, UDPConnection), command, returnLength, timeout)
                ElseIf TypeOf (_Connection) Is LibUSBConnection Then
                    response = SendCommandEcho(CType(_Connection, LibUSBConnection), command, returnLength, timeout)
                End If
            Catch ex As System.Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            ' Callers such as GetHardwareRev and GetFirmwareRev rely on the empty-string result
            ' meaning no answer.
            Return response
        End Function

        ''' <summary>
        ''' USB command with echo handled locally: writes the command, reads up to the echo plus the
        ''' reply length in one read, and returns the text after the echo.
        ''' </summary>
        Private Function SendCommandWithEcho1(ByVal myConnection As LibUSBConnection, ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String
            Dim response As String = ""
            Dim read_buf(512) As Byte

            Dim numbytes As Integer
            Dim responseString As String = ""
            Dim send_string As String = command
            ' Example: "info 4" with 16 reply characters expects 6 + 16 = 22 bytes.
            Dim exp_return_length As Integer = command.Length + returnLength

            Dim send_buf() As Byte = System.Text.Encoding.ASCII.GetBytes(send_string)
            Try
                ' When the USB link is closed nothing is sent and the result is an empty string.
                If CType(_Connection, LibUSBConnection).IsConnected Then
                    CType(_Connection, LibUSBConnection).Write(send_buf, 0, Len(send_string))
                    ' A single read, so a reply that arrives in pieces may be shorter than
                    ' expected and is then discarded below.
                    numbytes = CType(_Connection, LibUSBConnection).Read(read_buf, 0, exp_return_length)
                    responseString = System.Text.Encoding.ASCII.GetString(read_buf, 0, numbytes)

                    'extract return value
                    If Not Len(responseString) < exp_return_length Then
                        ' The reply starts one character after the echo. Example: reading "info 3
                        ' X" gives 0 + 6 + 1 = 7, so the remaining length is 8 - 7 = 1 and the
                        ' result is "X".
                        Dim returnStart As Integer = responseString.IndexOf(send_string) + send_string.Length + 1
                        If returnStart > 0 Then exp_return_length = responseString.Length - returnStart
                        ' When the echo is missing the result is empty, whatever returnStart
                        ' worked out to.
                        If responseString.IndexOf(send_string) >= 0 Then response = responseString.Substring(returnStart, exp_return_length) Else response = ""
                    Else
                        response = ""
                    End If
                End If
            Catch ex As System.Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim exstring As String = ex.Message
            End Try
            Return response
        End Function

        '##################################################################################################
        'FUNCTION:  GetHardwareRev
        'INPUTS:    none
        'OUTPUTS:   string containing the HardicewareRev value
        'NOTES:     Gets the Hardware Revision from the physical device
        '##################################################################################################
        Private Function GetHardwareRev(ByVal myConnection As LibUSBConnection) As String
            ' USB hardware revision: asks "info 3" for two characters and strips nulls, carriage
            ' returns and surrounding spaces.
            Dim HardwareRev As String
            Dim read_buf(512) As Byte
            HardwareRev = "info 3"
            Dim numbytes As Integer
            Dim send_buf() As Byte = System.Text.Encoding.ASCII.GetBytes(HardwareRev)
            Dim connected As Boolean = False
            Try
                ' The flag records whether the caller had the link open, so only a link opened
                ' here is closed.
                If Not CType(_Connection, LibUSBConnection).IsConnected Then
                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    connected = True
                End If
                ' Goes through the generic dispatcher, which picks the USB overload from
                ' _Connection's type.
                HardwareRev = SendCommandWithEcho(HardwareRev, 2, 200)
                ' Nulls and carriage returns are removed before Trim so that padding does not
                ' reach the hexadecimal parse in the support checks.
                HardwareRev = HardwareRev.Replace(vbNullChar, "")
                HardwareRev = HardwareRev.Replace(vbCr, "")
                HardwareRev = HardwareRev.Trim
                ' Closing here keeps the connection state the same as on entry.
                If Not connected Then CType(_Connection, LibUSBConnection).Disconnect()
            Catch ex As System.Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                HardwareRev = ""
            End Try
            Return HardwareRev
        End Function

        '##################################################################################################
        'FUNCTION:  GetHardwareRev
        'INPUTS:    none
        'OUTPUTS:   string containing the HardicewareRev value
        'NOTES:     Gets the Hardware Revision from the physical device
        '##################################################################################################
        Private Function GetHardwareRev(ByVal myConnection As UDPConnection) As String
            ' UDP hardware revision: on a closed link it connects and tells the device the local
            ' port, drains one reply, then sends "info 3" and parses the next reply.
            Dim HardwareRev As String
            Dim read_buf(512) As Byte
            HardwareRev = "info 3"
            Dim numRead As Integer
            Dim send_buf() As Byte = System.Text.Encoding.ASCII.GetBytes(HardwareRev)
            Dim connected As Boolean = False
            Dim localEndPoint As New IPEndPoint(IPAddress.Any, 0)
            Dim receive_buf(512) As Byte
            Try
                'previously device has not been connected. Connect and set port number as it isn't known until run-time
                If Not myConnection.IsConnected Then
                    ' This overload connects a closed link but never disconnects, so the link
                    ' stays open afterwards.
                    connected = False
                    ' The remote port is fixed before connecting; the number is taken as given.
                    myConnection.Port = 51235
                    myConnection.Connect()
                    ' After Connect the socket's local end point carries the port number the
                    ' system assigned.
                    localEndPoint = CType(myConnection._UDPSocket.Client.LocalEndPoint, Net.IPEndPoint)
                    ' The device is sent "port" followed by that local port number.
                    HardwareRev = "port " & localEndPoint.Port.ToString
                    send_buf = System.Text.Encoding.ASCII.GetBytes(HardwareRev)
                    myConnection.Write(send_buf, 0, Len(HardwareRev))
                Else
                    connected = True
                End If

                'This code has been implemented in order to eliminate dependence on: 
                'listening port read the first time in order to later read the response to the "info 3" command
                Dim timeout As Integer = 200
                ' The stopwatch bounds each wait to 200 ms.
                Dim stpWatch As New Stopwatch
                stpWatch.Restart()
                ' Sends send_buf a second time: the "port" command on a fresh connection, or "info
                ' 3" when the link was already open.
                CType(_Connection, UDPConnection).Write(send_buf, 0, Len(HardwareRev))
                ' Spins without sleeping until 200 ms pass or at least nine bytes are waiting; its
                ' only job is to consume that earlier reply.
                While ((stpWatch.ElapsedMilliseconds < timeout))
                    Dim toRead As Integer = CType(_Connection, UDPConnection).Available
                    If toRead >= 9 Then
                        numRead = CType(_Connection, UDPConnection).Read(receive_buf, 0, toRead)
                        ' Decoding the whole 513-byte buffer makes the string 513 characters long,
                        ' padded with nulls.
                        HardwareRev = System.Text.Encoding.ASCII.GetString(receive_buf)
                        ' Setting the timeout to zero ends the loop on its next test.
                        timeout = 0
                    End If
                End While

                ' Resets the string and send buffer so the real query and its length match.
                HardwareRev = "info 3"
                send_buf = System.Text.Encoding.ASCII.GetBytes(HardwareRev)
                myConnection.Write(send_buf, 0, Len(HardwareRev))
                ' The second wait gets its own 200 ms window.
                timeout = 200
                stpWatch.Restart()
                While ((stpWatch.ElapsedMilliseconds < timeout))
                    Dim toRead As Integer = CType(_Connection, UDPConnection).Available
                    If toRead >= 9 Then
                        numRead = CType(_Connection, UDPConnection).Read(receive_buf, 0, toRead)
                        HardwareRev = System.Text.Encoding.ASCII.GetString(receive_buf)
                        timeout = 0
                    End If
                End While


                'UDP implementation
                If Not Len(HardwareRev) < 9 Then
                    Try
                        ' The revision is the two characters after the echo and separator: from
                        ' "info 3 5A" this returns "5A".
                        Dim startindex As Integer = HardwareRev.IndexOf("info 3")
                        HardwareRev = HardwareRev.Substring(startindex + 7, 2)
                    Catch ex As System.Exception
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        HardwareRev = ""
                    End Try
                Else
                    ' If no reply arrived in the second window, the string still holds the
                    ' six-character "info 3", which fails the nine-character test and gives an
                    ' empty result.
                    HardwareRev = ""
                End If
            Catch ex As System.Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                ' Any failure yields an empty string, which HardwareRev does not cache.
                HardwareRev = ""
            End Try
            Return HardwareRev
        End Function

        ''' <summary>
        ''' Variant of the UDP hardware revision query that polls _UDPListener in its first wait and
        ''' returns the exception message on failure.
        ''' </summary>
        Private Function GetHardwareRev2(ByVal myConnection As UDPConnection) As String
            Dim HardwareRev As String
            Dim read_buf(512) As Byte
            HardwareRev = "info 3"
            Dim numRead As Integer
            Dim send_buf() As Byte = System.Text.Encoding.ASCII.GetBytes(HardwareRev)
            Dim connected As Boolean = False
            Dim localEndPoint As New IPEndPoint(IPAddress.Any, 0)
            Dim receive_buf(512) As Byte
            Try
                'previously device has not been connected. Connect and set port number as it isn't known until run-time
                If Not myConnection.IsConnected Then
                    connected = False
                    myConnection.Port = 51235
                    myConnection.Connect()
                    localEndPoint = CType(myConnection._UDPSocket.Client.LocalEndPoint, Net.IPEndPoint)
                    HardwareRev = "port " & localEndPoint.Port.ToString
                    send_buf = System.Text.Encoding.ASCII.GetBytes(HardwareRev)
                    myConnection.Write(send_buf, 0, Len(HardwareRev))
                Else
                    connected = True
                End If

                'necessary because it seems that there is some data in the buffer from the earlyer "port" command
                Dim timeout As Integer = 200
                Dim stpWatch As New Stopwatch
                stpWatch.Restart()
                CType(_Connection, UDPConnection).Write(send_buf, 0, Len(HardwareRev))
                While ((stpWatch.ElapsedMilliseconds < timeout))
                    ' This loop checks the count of _UDPListener, not of the connection, but reads
                    ' from the connection.
                    Dim toRead As Integer = _UDPListener.Available
                    If toRead >= 9 Then
                        numRead = CType(_Connection, UDPConnection).Read(receive_buf, 0, toRead)
                        HardwareRev = System.Text.Encoding.ASCII.GetString(receive_buf)
                        timeout = 0
                    End If
                End While

                HardwareRev = "info 3"
                send_buf = System.Text.Encoding.ASCII.GetBytes(HardwareRev)
                myConnection.Write(send_buf, 0, Len(HardwareRev))

                'recevieve command response - should be the "port " command response if not ethernet based communication
                'should be current port # if udp communication
                stpWatch.Restart()
                ' The timeout is not reset before this loop, so when the first wait read data the
                ' value is 0 and this loop does not run; it waits only when the first wait read
                ' nothing.
                While ((stpWatch.ElapsedMilliseconds < timeout))
                    Dim toRead As Integer = CType(_Connection, UDPConnection).Available
                    If toRead >= 9 Then
                        numRead = CType(_Connection, UDPConnection).Read(receive_buf, 0, toRead)
                        HardwareRev = System.Text.Encoding.ASCII.GetString(receive_buf)
                        timeout = 0
                    End If
                End While


                'UDP implementation
                If Not Len(HardwareRev) < 9 Then
                    Try
                        Dim startindex As Integer = HardwareRev.IndexOf("info 3")
                        HardwareRev = HardwareRev.Substring(startindex + 7, 2)
                    Catch ex As System.Exception
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        HardwareRev = ""
                    End Try
                Else
                    HardwareRev = ""
                End If
            Catch ex As System.Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                ' Unlike the other revision readers, a failure here returns the exception text
                ' rather than an empty string.
                HardwareRev = ex.Message
            End Try
            Return HardwareRev
        End Function

        '##################################################################################################
        'FUNCTION:  GetFirmwareRev
        'INPUTS:    none
        'OUTPUTS:   string containing the firmwareRev value
        'NOTES:     Gets the Firmware Revision from the physical device
        '##################################################################################################
        Private Function GetFirmwareRev(ByVal myConnection As UDPConnection) As String
            ' UDP firmware revision: opens the link when needed, asks "info 2" for two characters
            ' and converts the hexadecimal reply to a decimal string.
            Dim FirmwareRev As String
            Dim read_buf(512) As Byte
            FirmwareRev = "info 2"
            Dim numbytes As Integer
            Dim send_buf() As Byte = System.Text.Encoding.ASCII.GetBytes(FirmwareRev)
            Dim checked As Boolean = False
            Try
                ' No port command is sent here, unlike the UDP hardware query, which sends one
                ' when it opens the link.
                If Not CType(_Connection, UDPConnection).IsConnected Then
                    CType(_Connection, UDPConnection).Connect()
                Else
                    checked = True
                End If
                ' Dispatches through SendCommandWithEcho, which selects the UDP overload from
                ' _Connection's type.
                FirmwareRev = SendCommandWithEcho(FirmwareRev, 2, 200)
                FirmwareRev = FirmwareRev.Trim
                FirmwareRev = FirmwareRev.Replace(vbNullChar, "")
                FirmwareRev = FirmwareRev.Replace(vbCr, "")
                ' The reply is read as hex and divided by 100. Example: "8B" is 139, giving
                ' "1.39". An empty or timed-out reply becomes empty, so FirmwareRev asks again on
                ' the next read.
                If FirmwareRev = "timeout" Then FirmwareRev = ""
                If FirmwareRev <> "" Then FirmwareRev = (Val("&H" & FirmwareRev) / 100.0).ToString("F2")

                ' Closes only a link this call opened.
                If Not checked Then CType(_Connection, UDPConnection).Disconnect()
            Catch ex As System.Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                FirmwareRev = ""
            End Try
            Return FirmwareRev
        End Function

        '##################################################################################################
        'FUNCTION:  GetFirmwareRev
        'INPUTS:    none
        'OUTPUTS:   string containing the firmwareRev value
        'NOTES:     Gets the Firmware Revision from the physical device
        '##################################################################################################
        Private Function GetFirmwareRev(ByVal myConnection As LibUSBConnection) As String
            ' USB firmware revision, the same sequence as the UDP overload with LibUSBConnection
            ' casts.
            Dim FirmwareRev As String
            Dim read_buf(512) As Byte
            FirmwareRev = "info 2"
            Dim numbytes As Integer
            Dim send_buf() As Byte = System.Text.Encoding.ASCII.GetBytes(FirmwareRev)
            Dim checked As Boolean = False
            Try
                If Not CType(_Connection, LibUSBConnection).IsConnected Then
                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    checked = True
                End If
                FirmwareRev = SendCommandWithEcho(FirmwareRev, 2, 200)
                FirmwareRev = FirmwareRev.Trim
                FirmwareRev = FirmwareRev.Replace(vbNullChar, "")
                FirmwareRev = FirmwareRev.Replace(vbCr, "")
                If FirmwareRev = "timeout" Then FirmwareRev = ""
                ' Example: a reply of "50" parses as 80 and becomes "0.80"; LocaltimeSupported
                ' then compares it with 1.39 and reports no support.
                If FirmwareRev <> "" Then FirmwareRev = (Val("&H" & FirmwareRev) / 100.0).ToString("F2")

                ' The caller's open link stays open.
                If Not checked Then CType(_Connection, LibUSBConnection).Disconnect()
            Catch ex As System.Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                FirmwareRev = ""
            End Try
            Return FirmwareRev
        End Function


        '##################################################################################################
        'FUNCTION:  GetKey
        'INPUTS:    none
        'OUTPUTS:   string containing the Key value
        'NOTES:     Gets the Key from the physical device
        '##################################################################################################
        Private Function GetKey() As String
            ' Device key query: asks "info 4" for sixteen characters and returns the reply without
            ' trimming.
            Dim Key As String
            Dim read_buf(512) As Byte
            Key = "info 4"
            Dim numbytes As Integer
            Dim send_buf() As Byte = System.Text.Encoding.ASCII.GetBytes(Key)
            Dim connected As Boolean = False
            Try
                ' Only a USB link is opened and closed here; a UDP link is used in whatever state
                ' it is in.
                If TypeOf _Connection Is LibUSBConnection Then
                    If Not CType(_Connection, LibUSBConnection).IsConnected Then
                        CType(_Connection, LibUSBConnection).Connect()
                    Else
                        connected = True
                    End If
                End If

                ' Sixteen reply characters are requested, longer than the two used by the revision
                ' queries.
                Key = SendCommandWithEcho(Key, 16, 200)
                ' Closes the USB link only when this call opened it.
                If TypeOf _Connection Is LibUSBConnection Then
                    If connected Then
                    Else
                        CType(_Connection, LibUSBConnection).Disconnect()
                    End If
                End If
            Catch ex As System.Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Key = ""
            End Try
            Return Key
        End Function

        ''' <summary>
        ''' USB-only key query that writes "info 4" and parses the raw read itself instead of going
        ''' through SendCommandWithEcho.
        ''' </summary>
        Private Function GetKey1() As String
            Dim Key As String
            Dim read_buf(512) As Byte
            Key = "info 4"
            Dim numbytes As Integer
            Dim send_buf() As Byte = System.Text.Encoding.ASCII.GetBytes(Key)
            Dim connected As Boolean = False
            Try

                If Not CType(_Connection, LibUSBConnection).IsConnected Then
                    connected = False
                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    connected = True
                End If

                'this section of code was replaced to generically handle command/response pairs with echo
                CType(_Connection, LibUSBConnection).Write(send_buf, 0, Len(Key))
                ' Reads into the same buffer size as the other readers, requesting a fixed count
                ' of bytes.
                numbytes = CType(_Connection, LibUSBConnection).Read(read_buf, 0, 5)
                Key = System.Text.Encoding.ASCII.GetString(read_buf, 0, numbytes)

                'extract the key 
                If Not Len(Key) < 24 Then
                    Try
                        Dim startindex As Integer = Key.IndexOf("info 4")
                        ' The key is the sixteen characters after the echo and one separator, at
                        ' index 7 when the echo starts the reply.
                        Key = Key.Substring(startindex + 7, 16)
                    Catch ex As System.Exception
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        Key = ""
                    End Try
                Else
                    Key = ""
                End If
                If connected Then
                Else
                    CType(_Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As System.Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Key = ""
            End Try
            Return Key
        End Function


        '##################################################################################################
        'FUNCTION:  GetSampleInterval
        'INPUTS:    None
        'OUTPUTS:   Double
        'NOTES:     This function calculates and returns the sample interval
        '##################################################################################################
        Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval
            'convert the throughputrate from samples per second to interval between samples
            'verify that the requested sampling interval doesn't exceed the maximum throughput for the enabled channel configuration
            'if your sampling interval is longer than the maximum sampling interval, then adjust the interval
            'if your sampling interval is faster than the maximum (e.g. its too short for all the channels you want)
            'then set the interval to the maximum value

            'SampleInterval = (burstrate * divider * multiplier * dec * deca)/portFrequency
            Dim SampleInterval As Double = 0.0
            ' Example: with the defaults 60000 x 1 x 1 / 120,000,000 = 0.0005 seconds; with
            ' divider 750, decimation 160 and averaging 1 the result is 0.001 seconds.
            Dim denominator As Double = 0.0
            Try
                denominator = _burstrateDivider
                denominator = denominator * _decimationFactor
                denominator = denominator * _averagingCounter
                ' Dividing last keeps the product exact as a Double before scaling to seconds.
                denominator = denominator / BASE_CLOCK_FREQUENCY
                SampleInterval = denominator
            Catch ex As System.Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim excptMsg As String = ex.Message
            End Try
            Return SampleInterval
        End Function

        '##################################################################################################
        'FUNCTION:  FindClosestInterval
        'INPUTS:    double - desired interval
        'OUTPUTS:   double - closest obtainable interval
        'NOTES:     This function calculates and the closest possible sampling interval to the desired 
        '           interval that can be obtained
        '##################################################################################################
        Private Function FindClosestInterval(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double

            'variables
            Dim burstCounter As Int64 = 0
            ' FindClosestInterval scans burst counter, averaging and decimation values for the
            ' product of clock ticks nearest the request and returns the interval in seconds, with
            ' the counters through the ByRef parameters. It returns 0 with no channel enabled, -5
            ' when the target is beyond the longest interval, and -1 after an exception.
            Dim decCounter As Integer
            Dim decaCounter As Int64 = 0
            Dim bestSpacingTotal As Double
            Dim bestTotalSpacing As Double
            Dim spacingError As Double
            Dim bestSpacing As Double
            Dim bestBurstCount As Int64
            Dim bestDecCount As Int64
            Dim bestDecaCount As Int64
            Dim target As Double
            Dim nEnabledAnalogChannels As Integer = 0
            Dim interleavedSpacing As Double = 0.0
            Dim sampleRate As Double = 0.0
            Dim bankRate As Double
            Dim portRate As Double = 0.0
            Dim rateChannelEnabledFlag As Boolean = False
            ' Working copy that the storage-mode and throughput limits may lengthen before the
            ' search.
            Dim reasonableInterval As Double = desiredInterval
            Dim bankConstants As New Header.Constants
            Dim decValue As Long
            Dim decaValue As Integer
            'initialize the bounds for the burstrate to the allowable port values with no rate channel enabled
            Dim minBurstRateDivider As Integer = MIN_BURST_COUNTER
            ' Starts as the 160,000 aggregate cap and drops to 40,000 when a frequency channel is
            ' enabled; the search uses it only in that case.
            Dim maxDecaCounterValue As Integer = MAX_THROUGHPUT
            ' Cap on channels times clock over burst counter, which bounds the burst counter from
            ' below: two channels need at least 1500, since 120,000,000 / 1500 x 2 = 160,000.
            Dim maxRateValue As Integer = 160000
            Dim totalDesiredChannels As Double = 0

            'modify the throughput measurements, the burstcounter value and the deac value if 
            'the rate channel is enabled
            Try
                'determine if there are nay voltage channels enabled and increase the throughput based on that result
                'At the same time sum the number of enabled ain,digital and rate channels
                For Each channel As IChannel In _Channels
                    ' Only enabled channels count toward totalDesiredChannels, which scales every
                    ' rate check below.
                    If channel.Enabled = True Then
                        If TypeOf channel Is IAnalogVoltage Then
                            nEnabledAnalogChannels = nEnabledAnalogChannels + 1
                        End If
                        ' Any enabled frequency channel raises the minimum burst counter to 3000
                        ' and applies the 40,000 aggregate cap.
                        If TypeOf channel Is IFrequency Then
                            rateChannelEnabledFlag = True
                            minBurstRateDivider = MIN_BURST_COUNTER_WITH_RATE
                            maxDecaCounterValue = MAX_DECA_VALUE
                        End If
                        totalDesiredChannels += 1
                    End If
                Next

                ' With nothing enabled the ByRef counters are left as passed in and 0 is returned.
                If totalDesiredChannels < 1 Then
                    Return 0
                Else
                End If
                'set maximum intervals and minimum intervals based on the type of file being saved
                If myHeader.FileStorageMode = 0 Then
                    ' Example: in storage mode 0 a request of 0.0002 seconds becomes 0.001 before
                    ' the target is computed.
                    If reasonableInterval < 0.001 Then
                        reasonableInterval = 0.001
                    End If
                End If

                ' With a frequency channel the interval is lengthened to fit the aggregate cap.
                If rateChannelEnabledFlag Then
                    ' Example: four channels at 50 microseconds want 80,000 per second, above
                    ' 40,000, so the interval becomes 4 / 40000 = 100 microseconds.
                    If maxDecaCounterValue < (1.0 / reasonableInterval) * totalDesiredChannels Then
                        reasonableInterval = totalDesiredChannels / maxDecaCounterValue
                    End If
                End If
                'desired interval
                target = System.Math.Round(reasonableInterval * CDbl(BASE_CLOCK_FREQUENCY))

                ' Starts as the largest counter product, 6000 x 512 x 40000, which also works as
                ' the first best error so any valid candidate replaces it.
                bestSpacingTotal = 1.2288 * (10 ^ 11)
                ' A target longer than 1024 seconds cannot be reached and gets -5.
                If target > bestSpacingTotal Then
                    Return -5
                End If

                'Iterate through all possible burstcounter values
                For burstCounter = minBurstRateDivider To MAX_BURST_COUNTER
                    'and given a burstcounter value find the minimum easonable deca value
                    decaValue = CInt(System.Math.Floor(target / (MAX_DEC_VALUE * burstCounter)))
                    'if decaCounterMin is less than 1 set its value to 1
                    'if decaCounterMin > 40000 then skip this burstcounter value
                    If decaValue < 1 Then
                        ' The floor of target over 512 times the burst is the smallest averaging
                        ' count that can keep decimation within 512; zero is raised to 1.
                        decaValue = 1
                    End If
                    'given a burst counter and deca counter find the maximum DEC value
                    'and the maximum deca counter usable
                    decCounter = CInt(System.Math.Ceiling(target / (burstCounter * 1)))
                    ' A burst counter that needs more than 40,000 averaging is skipped whole.
                    If decaValue > MAX_DECA_VALUE Then
                        Continue For
                    End If
                    'interate through all posssible deca values for this burstCounter
                    For decaCounter = decaValue To decaValue + 10 'This increasmeut is a prrof for the combined condition> Will check to see if more than 10 iterations of deca can yield better results
                        'the current decaCounter Value can't exceed 40000 and can't be larger than the calculated
                        'maximum usable deca counter
                        If decaCounter > 40000 Or decaCounter > decCounter Then
                            ' Continue For here advances to the next averaging value, not the next
                            ' burst counter.
                            Continue For
                        End If
                        ' CLng rounds to the nearest whole number, with halves going to the even
                        ' neighbour, so the product can land a little above or below the target.
                        decValue = CLng(target / (burstCounter * decaCounter))
                        'if the decValue is too large then skip this value
                        If decValue > 512 Then
                            ' Decimation above 512 is outside the hardware counter range, so the
                            ' candidate is skipped.
                            Continue For
                        End If
                        'otherwise check if the decValue is minimally reasonable
                        'if so compute how much spacing error we get with this reasonable interval
                        If decValue < 1 Then
                            ' A zero decimation would make a zero interval, so the candidate is
                            ' skipped.
                            Continue For
                        End If
                        'calculate bank characteristics with the vaiables that have been determined
                        bankRate = (BASE_CLOCK_FREQUENCY / (decaCounter * decValue * burstCounter)) * totalDesiredChannels
                        ' portRate is the candidate interval in seconds; in storage mode 0
                        ' anything under 1 ms is skipped.
                        portRate = (decaCounter * decValue * burstCounter) / BASE_CLOCK_FREQUENCY
                        'if the port is being used in the binary mode and it is too slow 
                        'then the interval won't be acceptable
                        If myHeader.FileStorageMode = 0 Then
                            If portRate < 1.0 / 1000 Then
                                Continue For
                            End If
                        End If

                        ' Per-burst rate over all enabled channels. Example: burst 750 with one
                        ' channel gives 160,000, which passes; three channels need burst 2250 or
                        ' more.
                        sampleRate = (BASE_CLOCK_FREQUENCY / burstCounter) * totalDesiredChannels
                        interleavedSpacing = (burstCounter * decValue * decaCounter) / BASE_CLOCK_FREQUENCY
                        ' Candidates faster than 160,000 per second are skipped before their error
                        ' is measured.
                        If sampleRate > maxRateValue Then
                            Continue For
                        End If

                        ' The product of the three counters is the candidate interval in clock
                        ' ticks, compared with the target below.
                        bestTotalSpacing = burstCounter * decValue * decaCounter
                        If rateChannelEnabledFlag Then
                            ' Reused as aggregate samples per second: two channels at 120,000
                            ' ticks give 2 x 120,000,000 / 120,000 = 2000.
                            interleavedSpacing = (totalDesiredChannels * BASE_CLOCK_FREQUENCY) / bestTotalSpacing
                            ' With a frequency channel, candidates above 40,000 per second in
                            ' aggregate are skipped.
                            If interleavedSpacing > maxDecaCounterValue Then
                                Continue For
                            End If
                        End If

                        ' Error in clock ticks; ties keep the earlier candidate, which has the
                        ' smaller burst counter, then the smaller averaging count.
                        spacingError = System.Math.Abs(bestTotalSpacing - target)
                        'check to see if the latest burstCounter value is better than the previous best result
                        If spacingError < bestSpacingTotal Then
                            ' All five best values are updated together so the returned counters
                            ' always belong to one candidate.
                            bestBurstCount = burstCounter
                            bestDecCount = decValue
                            bestSpacingTotal = spacingError
                            bestSpacing = bestTotalSpacing
                            bestDecaCount = decaCounter
                            If spacingError = 0 Then
                                ' Exit For leaves only the averaging loop; the burst loop
                                ' continues, but no later candidate can beat an error of 0.
                                ' Example: three channels at 1 ms first reach zero error at burst
                                ' 2400, decimation 50, averaging 1, and 50 is not a multiple of 3.
                                If (decValue Mod totalDesiredChannels) = 0 Then
                                    ' Example: one channel at 1 ms gives target 120,000; burst
                                    ' 750, averaging 1, decimation 160 hits it exactly and stops
                                    ' this inner loop.
                                    Exit For
                                End If
                            End If
                        End If


                    Next
                Next

                'assign the values for the initiialized interval to 
                'the parameters and return value
                srCounter = CInt(bestBurstCount)
                ' If no candidate passed every check, all three outputs and the returned interval
                ' are 0.
                dec = CInt(bestDecCount)
                deca = CInt(bestDecaCount)
                ' The interval is recomputed from the chosen counters, so it is the reachable
                ' value, not the request.
                FindClosestInterval = (bestDecCount * bestBurstCount * bestDecaCount) / BASE_CLOCK_FREQUENCY
            Catch ex As System.Exception
                ' Any exception in the search is reported as -1.
                FindClosestInterval = -1
                Dim estring = ex.Message
            End Try

        End Function

        '##################################################################################################
        'FUNCTION:  SetSampleInterval
        'INPUTS:    Double -  requested sampling interval time in seconds
        'OUTPUTS:   ACTUAL sample interval Integer
        'NOTES:     This function sets the sample interval, however it may not set exactly the value
        '           of sample interval entered by the user. If the exact value is not supported by 
        '           the device, it sets the sample interval to the nearest obtainable value and returns
        '           the actual sample interval
        '##################################################################################################
        Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval
            ' Counts enabled channels, rejects requests over the throughput cap, finds the nearest
            ' counters, then stores them and the resulting interval only when the throughput check
            ' passes.
            Dim actualInterval As Double = 0.0
            Dim burstCount As Long, decVal As Long, decaCount As Long
            Dim decimationProduct As Integer
            Dim desiredThroughput As Double
            Dim nEnabledChannels As Double = 0
            Dim targetSpacing As Double = Interval
            Try

                ' Me.Channels is a copy of the list, but Enabled is read from the shared channel
                ' objects.
                For Each channel In Me.Channels
                    If channel.Enabled = True Then
                        nEnabledChannels = nEnabledChannels + 1
                    End If
                Next

                'if the requested throughput exceeds the device maximum, return with that information
                If nEnabledChannels / Interval > MAX_THROUGHPUT Then
                    ' An interval of 0 with channels enabled divides to infinity and also returns
                    ' -1 here.
                    Return -1
                End If
                'find the closest possible interval to what is being requested
                actualInterval = FindClosestInterval(Interval, burstCount, decVal, decaCount)

                'check the total throughput
                If nEnabledChannels > 0 Then
                    ' If the search returned no counters the product is 0, the division gives
                    ' infinity, and the message branch below runs.
                    desiredThroughput = BASE_CLOCK_FREQUENCY * nEnabledChannels / (burstCount * decVal * decaCount)
                Else
                    ' With no channel enabled the request is refused after the search, which has
                    ' already returned 0.
                    MsgBox("no channels enabled")
                    Return 0
                End If

                ' Example: one channel at the 1 ms result gives 120,000,000 x 1 / 120,000 = 1000
                ' per second, within the cap, so the counters are stored.
                If desiredThroughput <= MAX_THROUGHPUT Then
                    ' Writing the fields directly bypasses the property setters, so the 32767
                    ' averaging clamp and the divider range check do not apply here.
                    _burstrateDivider = burstCount
                    _decimationFactor = decVal
                    _averagingCounter = decaCount
                    SetSampleInterval = actualInterval
                    _sampleInterval = actualInterval
                    decimationProduct = _decimationFactor * _averagingCounter
                Else
                    ' On this branch nothing is stored and the function returns its default value
                    ' of 0.
                    MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
                End If
            Catch ex As System.Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                ' Exceptions are logged and reported as -1.
                SetSampleInterval = -1
            End Try
        End Function

        '##################################################################################################
        'FUNCTION:  GetSampleIntervalRange
        'INPUTS:    none
        'OUTPUTS:   Range - the range of possible sampling intervals
        'NOTES:     This function seter the possible sampling intervals into the a Range class
        '##################################################################################################
        Private Function GetSampleIntervalRange() As Range(Of Double)
            ' Builds a fresh Range on every call from the counter limits; nothing is cached.
            Dim SampleIntervalRange As New Range(Of Double)
            Try
                ' 6000 x 512 x 40000 / 120,000,000 = 1024 seconds; the CDbl keeps the product out
                ' of Integer arithmetic, where it would overflow.
                Dim rangeLimit As Double = (CDbl(MAX_BURST_COUNTER) * MAX_DEC_VALUE * MAX_DECA_VALUE) / BASE_CLOCK_FREQUENCY
                SampleIntervalRange.Maximum = rangeLimit
                ' 750 x 1 x 1 / 120,000,000 = 6.25e-6 seconds.
                rangeLimit = (MIN_BURST_COUNTER * MIN_DEC_VALUE * MIN_DECA_VALUE) / BASE_CLOCK_FREQUENCY
                SampleIntervalRange.Minimum = rangeLimit
            Catch ex As System.Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim exmessage As String = ex.Message
            End Try
            Return SampleIntervalRange
        End Function

        Private ReadOnly Property sampleIntervalMode() As Integer Implements IDevice.sampleIntervalMode
            Get
                ' Returns the mode stored at construction, 1 by default.
                Return _sampleIntervalMode
            End Get
        End Property


#Region "Channel Classes"
        ''' <summary>
        ''' Analog input channel with five selectable input ranges and scaling fields that
        ''' IWelrovanChannel exposes.
        ''' </summary>
        Private Class DI2108PAnalogIn
            Implements IChannel, IAnalogVoltage, IIn, ISensor, IWelrovanChannel

            Private _number As Integer
            ''' <summary>
            ''' The data range matches the full signed 16-bit span.
            ''' </summary>
            Private _dataRange As New Range(Of Double)(-32768, 32767)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1
            Private _supportedTypes As New List(Of Type)
            Private _annotation As String = " "
            Private _units As String = "Volts"
            ''' <summary>
            ''' Default gain index 0, kept on the same position as range index 0 in
            ''' _possibleGainIndexes.
            ''' </summary>
            Private _gainIndex As Integer = 0
            Private _acquisitionMode As Integer = 0

            ''' <summary>
            ''' Field initializers run before this body, so _possibleInputRanges and
            ''' _possibleOversamplingModes already exist when they are used here.
            ''' </summary>
            Sub New(ByVal number As Integer)
                _number = number
                ' List order fixes the index meaning: 0 is plus or minus 10, 1 is plus or minus 5,
                ' 2 is plus or minus 2.5, 3 is 0 to 10 and 4 is 0 to 5.
                _possibleInputRanges.Add(New Range(Of Double)(-10, 10.0))
                _possibleInputRanges.Add(New Range(Of Double)(-5, 5.0))
                _possibleInputRanges.Add(New Range(Of Double)(-2.5, 2.5))
                _possibleInputRanges.Add(New Range(Of Double)(0, 10))
                _possibleInputRanges.Add(New Range(Of Double)(0, 5))
                _supportedTypes.Add(GetType(DI2108PAnalogIn))
                ' Takes the second entry of the modes dictionary as enumerated.
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(-10, 10.0)
                _windowSlope = 1.0
                _windowOffset = 0.0
                ' For the plus-or-minus 10 range this is 20 / 16384 = 0.001220703125, the same as
                ' the field default.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2.0 ^ 14)
                ' Symmetric ranges give 0; a 0-to-10 range would give 10 / 32768.
                _euOffset = CDbl(_inputRange.Maximum + _inputRange.Minimum) / (2.0 ^ 15)
                _engineeringUnits = "Volts"
                ' The physical channel starts equal to the channel number, 0 to 7 in the device.
                _physicalChannel = number
                _mvFullScaleIndex = 1
                _gainIndex = 0
                _acquisitionMode = 0
                _thermocoupleIndex = 0

            End Sub

            ''' <summary>
            ''' Parameterless form for code that builds a channel without a number.
            ''' </summary>
            Sub New()
                ' Number returns _number, so this assignment leaves it at 0, and the physical
                ' channel below becomes 0 too.
                _number = Number
                _possibleInputRanges.Add(New Range(Of Double)(-10, 10.0))
                _possibleInputRanges.Add(New Range(Of Double)(-5, 5.0))
                _possibleInputRanges.Add(New Range(Of Double)(-2.5, 2.5))
                _possibleInputRanges.Add(New Range(Of Double)(0, 10))
                _possibleInputRanges.Add(New Range(Of Double)(0, 5))
                _supportedTypes.Add(GetType(DI2108PAnalogIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(-10, 10.0)
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2.0 ^ 14)
                _euOffset = CDbl(_inputRange.Maximum + _inputRange.Minimum) / (2.0 ^ 15)
                _engineeringUnits = "Volts"
                _physicalChannel = Number
                _mvFullScaleIndex = 1
                _gainIndex = 0
                _acquisitionMode = 0
                _thermocoupleIndex = 0
            End Sub

            ''' <summary>
            ''' Resets the scaling and acquisition settings and _inputRangeIndex (to 0), but keeps
            ''' _enabled, the annotation and the range lists. It returns -1 only if an exception was
            ''' caught.
            ''' </summary>
            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize
                Dim returnvalue As Integer = 0
                Try
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRangeIndex = 0
                    _inputRange = New Range(Of Double)(-10, 10.0)
                    _windowSlope = 1.0
                    _windowOffset = 0.0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2.0 ^ 14)
                    _euOffset = CDbl(_inputRange.Maximum + _inputRange.Minimum) / (2.0 ^ 15)
                    _engineeringUnits = "Volts"
                    ' Number is the value fixed at construction, so reinitializing puts the
                    ' physical channel back to it.
                    _physicalChannel = Number
                    _mvFullScaleIndex = 1
                    _gainIndex = 0
                    _acquisitionMode = 0
                    _thermocoupleIndex = 0
                    ' The sensor ranges are reset to plus or minus 10 by copying bounds into their
                    ' existing objects.
                    _sensorInputRange.Maximum = _inputRange.Maximum
                    _sensorInputRange.Minimum = _inputRange.Minimum
                    _sensorOutputRange.Maximum = _inputRange.Maximum
                    _sensorOutputRange.Minimum = _inputRange.Minimum
                Catch ex As System.Exception
                    returnvalue = -1
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return returnvalue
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
                Set(value As String)
                    ' Units longer than five characters keep only their first five: "Millivolts"
                    ' becomes "Milli".
                    If value.Count > 5 Then
                        Dim truncatedUnits As String = value.Substring(0, 5)
                        _units = truncatedUnits
                    Else
                        _units = value
                    End If
                End Set
            End Property


            Public ReadOnly Property SupportedTypes As List(Of Type) Implements Channels.IChannel.SupportedTypes
                Get
                    Dim returnvalue As List(Of Type) = New List(Of Type)(_supportedTypes)
                    Return returnvalue
                End Get
            End Property


            Private _available As Boolean = True
            ''' <summary>
            ''' The Boolean is converted to Integer, so True reads as -1 and False as 0.
            ''' </summary>
            Public ReadOnly Property Available As Integer Implements Pribero.Channels.IIn.Available
                Get
                    Return _available
                End Get
            End Property

            Private _inputRangeIndex As Integer = 0
            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                Get
                    Return _inputRangeIndex
                End Get
                Set(value As Integer)
                    'verifiy that input is within the appropriate value
                    If value >= 0 And value < PossibleInputRanges.Count Then
                        ' An index outside 0 to 4 is ignored and the previous index stays.
                        _inputRangeIndex = value
                        'determine if the range is unipolar or not based on parameters in the range object
                        If PossibleInputRanges.Item(_inputRangeIndex).Minimum = 0.0 Then
                            _unipolarFlag = True
                        Else
                            _unipolarFlag = False

                        End If
                    End If
                End Set
            End Property

            Private _inputRange As New Range(Of Double)(-10.0, 10.0)
            Public Property InputRange As Range(Of Double) Implements IIn.InputRange
                Get
                    ' The returned object is refreshed from the list on each read and is the same
                    ' instance every time, so callers holding it see later range changes.
                    _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
                    _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                End Set
            End Property

            ''' <summary>
            ''' Filled by the constructors; InputRangeIndex and gGainIndex index into it.
            ''' </summary>
            Private _possibleInputRanges As New List(Of Range(Of Double))
            Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
                Get
                    Return _possibleInputRanges
                End Get
            End Property

            ''' <summary>
            ''' Shared with the other channel classes in shape; the constructors pick the entry at
            ''' position 1.
            ''' </summary>
            Private _possibleOversamplingModes As New Dictionary(Of Integer, String)() From {{8, "Last Point"}, _
                                                                                             {0, "Average/CIC"}, _
                                                                                             {1, "Max"}, _
                                                                                             {2, "Min"}}
            Public ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
                Get
                    Return _possibleOversamplingModes
                End Get
            End Property

            Private _sensorInputRange As New Range(Of Double)(-10.0, 10.0)
            Public Property SensorInputRange As Range(Of Double) Implements ISensor.SensorInputRange
                Get
                    Return _sensorInputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    ' Copying bounds keeps the same Range object, so earlier references see the
                    ' new values.
                    _sensorInputRange.Maximum = value.Maximum
                    _sensorInputRange.Minimum = value.Minimum
                End Set
            End Property

            Private _sensorOutputRange As New Range(Of Double)(-10.0, 10.0)
            Public Property SensorOutputRange As Range(Of Double) Implements ISensor.SensorOutputRange
                Get
                    Return _sensorOutputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _sensorOutputRange.Maximum = value.Maximum
                    _sensorOutputRange.Minimum = value.Minimum
                End Set
            End Property

            Private _sensorOutputUnits As String = "Volts"
            Public Property SensorOutputUnits As String Implements ISensor.SensorOutputUnits
                Get
                    Return _sensorOutputUnits
                End Get
                Set(ByVal value As String)
                    _sensorOutputUnits = value
                End Set
            End Property

            Private _sensorInputUnits As String = "Volts"
            Public Property SensorUnits As String Implements ISensor.SensorUnits
                Get
                    Return _sensorInputUnits
                End Get
                Set(ByVal value As String)
                    _sensorInputUnits = value
                End Set
            End Property

            ''' <summary>
            ''' The slope and offset are stored and returned without any further use in this class.
            ''' </summary>
            Private _m As Double = 1.0
            Public Property m As Double Implements ISensor.m
                Get
                    Return _m
                End Get
                Set(ByVal value As Double)
                    _m = value
                End Set
            End Property

            Private _b As Double = 0.0
            Public Property b As Double Implements ISensor.b
                Get
                    Return _b
                End Get
                Set(ByVal value As Double)
                    _b = value
                End Set
            End Property

            ''' <summary>
            ''' Each constructor and Initialize set this True; it is cleared only through the
            ''' property setter.
            ''' </summary>
            Private _changedFlag As Boolean = False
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
                    Return _acquisitionMode
                End Get
                Set(ByVal value As Byte)
                    ' The shift binds before And, so the mask is &HFF, and a Byte argument keeps
                    ' every bit.
                    _acquisitionMode = value And &HFF << 0
                End Set
            End Property


            Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    ' Maps the current range to its gain: range index 3, 0 to 10, reads back gain
                    ' 0.
                    Return _possibleGainIndexes(_inputRangeIndex)
                End Get
                Set(ByVal value As Byte)
                    Dim i As Integer = 0
                    ' The mask is &HFFFF after the shift, so a Byte value passes unchanged.
                    _gainIndex = value And &HFFFF << 0
                    'self correct for situations where the gain index read from the device is different by the gainIndex 
                    'possibilities for the gain range/ gain combination that the device will report on start-up
                    For i = 0 To _possibleGainIndexes.Count - 1
                        ' The first match wins, so gain 0 maps to range 0 and gain 1 to range 1,
                        ' never to the unipolar ranges 3 and 4.
                        If _gainIndex = _possibleGainIndexes(i) Then
                            Exit For
                        End If
                    Next
                    ' An unknown gain leaves the loop at Count and falls back to range index 0.
                    If i >= _possibleGainIndexes.Count Then i = 0
                    ' This setter does not touch _unipolarFlag, which only InputRangeIndex
                    ' updates.
                    _inputRangeIndex = i
                    _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                    _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum

                End Set
            End Property

            Private _engineeringUnits As String = "Volts"
            Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(value As String)
                    ' Engineering units are forced to exactly five characters by truncating or
                    ' padding with spaces.
                    If value.Length > 5 Then
                        _engineeringUnits = value.Substring(0, 5)
                    ElseIf value.Length < 1 Then
                        ' An empty string becomes five spaces.
                        _engineeringUnits = Space(5)
                    Else
                        ' Example: "V" becomes "V" followed by four spaces.
                        _engineeringUnits = value & Space(5 - value.Length)
                    End If

                End Set
            End Property

            Private _euOffset As Double = 0.0
            Public Property euOffset As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(value As Double)
                    _euOffset = value
                End Set
            End Property

            ''' <summary>
            ''' 20 / 16384, the slope for the plus-or-minus 10 range.
            ''' </summary>
            Private _euSlope As Double = 1.22070312500000E-03
            Public Property euSlope As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(value As Double)
                    _euSlope = value
                End Set
            End Property

            Private _mvFullScaleIndex As Integer = 1
            Public Property mvFullScale As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal value As Byte)
                    _mvFullScaleIndex = value And &HFF << 0
                End Set
            End Property

            Private _physicalChannel As Integer = 1
            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal value As Byte)
                    _physicalChannel = value And &HFF << 0
                End Set
            End Property

            Private _thermocoupleIndex As Integer = 0
            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal value As Byte)
                    _thermocoupleIndex = value And &HFF << 0
                End Set
            End Property

            Private _windowOffset As Single = 0.0
            Public Property windowOFfset As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(value As Single)
                    _windowOffset = value
                End Set
            End Property

            Private _windowSlope As Single = 1.0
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
                    ' Always reads False, and the setter discards its value.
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

            Private _unipolarFlag As Boolean = False
            Public Property unipolarFlag As Boolean Implements IAnalogVoltage.unipolarFlag
                Get
                    Return _unipolarFlag
                End Get
                Set(value As Boolean)
                    _unipolarFlag = value
                End Set
            End Property

            ''' <summary>
            ''' Gain codes parallel to the five input ranges by index, so both lists must keep the
            ''' same length and order.
            ''' </summary>
            Private _possibleGainIndexes As New List(Of Integer)() From {0, _
                                                                         1, _
                                                                         2, _
                                                                         0, _
                                                                         1}
        End Class
        ''' <summary>
        ''' Digital input channel with one fixed input range; most of its IWelrovanChannel setters
        ''' accept values without storing them.
        ''' </summary>
        Private Class DI2108PDigitalIn
            Implements IChannel, IDigital, IIn, IWelrovanChannel

            Private _number As Integer
            Private _dataRange As New Range(Of Double)(-32768, 32767)
            Private _enabled As Boolean = False
            Private _oversamplingFactor As Double = 0
            Private _oversamplingMethod As KeyValuePair(Of Integer, String)
            Private _sampleRate As Double = 1
            Private _supportedTypes As New List(Of Type)
            Private _annotation As String = " "
            ''' <summary>
            ''' Five characters with trailing spaces, the same width engineeringUnits enforces.
            ''' </summary>
            Private _units As String = "LSB  "
            Private _gainIndex As Integer = 0
            Private _acquisitionMode As Integer = &H28

            Sub New(ByVal number As Integer)
                _number = number
                ' The only range, so InputRangeIndex always reads 0.
                _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
                _supportedTypes.Add(GetType(DI2108PDigitalIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                ' 256 / 16384 = 0.015625, with an offset of 0 because the range is symmetric.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2.0 ^ 14)
                _euOffset = CDbl(_inputRange.Maximum + _inputRange.Minimum) / (2.0 ^ 15)
                _engineeringUnits = "LSB  "
                ' In the device this channel is number 8, so its physical channel is 8, overriding
                ' the field default of 9.
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = &H28
                _thermocoupleIndex = 0
            End Sub

            Sub New()
                ' Without a number argument, _number stays 0 and the physical channel becomes 0.
                _possibleInputRanges.Add(New Range(Of Double)(-128, 128))
                _supportedTypes.Add(GetType(DI2108PDigitalIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2.0 ^ 14)
                _euOffset = CDbl(_inputRange.Maximum + _inputRange.Minimum) / (2.0 ^ 15)
                _engineeringUnits = "LSB  "
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = &H28
                _thermocoupleIndex = 0
            End Sub

            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize
                Dim returnvalue As Integer = 0
                Try
                    ' Resets direction, scaling and mode but keeps _enabled, the annotation and
                    ' the range list.
                    _iODirection = 0
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRange.Maximum = _possibleInputRanges(0).Maximum
                    _inputRange.Minimum = _possibleInputRanges(0).Minimum
                    _windowSlope = 1.0
                    _windowOffset = 0.0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2.0 ^ 14)
                    _euOffset = CDbl(_inputRange.Maximum + _inputRange.Minimum) / (2.0 ^ 15)
                    _engineeringUnits = "LSB  "
                    ' Restores the physical channel to the number set at construction.
                    _physicalChannel = Number
                    _mvFullScaleIndex = 0
                    _gainIndex = 0
                    _acquisitionMode = &H28
                    _thermocoupleIndex = 0
                Catch ex As System.Exception
                    returnvalue = -1
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return returnvalue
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
                    ' The setter below discards its value, so Units stays "LSB  ".
                    Return _units
                End Get
                Set(ByVal value As String)
                End Set
            End Property


            Public ReadOnly Property SupportedTypes As List(Of Type) Implements Channels.IChannel.SupportedTypes
                Get
                    Dim returnvalue As List(Of Type) = New List(Of Type)(_supportedTypes)
                    Return returnvalue
                End Get
            End Property

            ''' <summary>
            ''' Direction is stored as given; 0 is the value set by the constructors and Initialize.
            ''' </summary>
            Private _iODirection As Integer = 0
            Public Property Direction As Integer Implements Pribero.Channels.IDigital.Direction
                Get
                    Return _iODirection
                End Get
                Set(ByVal value As Integer)
                    _iODirection = value
                End Set
            End Property

            Private _available As Boolean = True
            Public ReadOnly Property Available As Integer Implements Pribero.Channels.IIn.Available
                Get
                    ' True converts to -1 when returned as Integer.
                    Return _available
                End Get
            End Property

            ''' <summary>
            ''' Unlike the analog channel, the setter copies new bounds into this object and the
            ''' getter returns it unchanged.
            ''' </summary>
            Private _inputRange As New Range(Of Double)(-128, 128)
            Public Property InputRange As Range(Of Double) Implements IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _inputRange.Maximum = value.Maximum
                    _inputRange.Minimum = value.Minimum
                End Set
            End Property

            ''' <summary>
            ''' Ports 0 to 6, the same span as the device's digital range.
            ''' </summary>
            Private _ports As New Range(Of Integer)(0, 6)
            Public Property Ports As Range(Of Integer) Implements Pribero.Channels.IDigital.Ports
                Get
                    Return _ports
                End Get
                Set(ByVal value As Range(Of Integer))
                    _ports = value
                End Set
            End Property

            Private _possibleInputRanges As New List(Of Range(Of Double))
            Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
                Get
                    Return _possibleInputRanges
                End Get
            End Property

            Private _possibleOversamplingModes As New Dictionary(Of Integer, String)() From {{8, "Last Point"}, _
                                                                                             {0, "Average/CIC"}, _
                                                                                             {1, "Max"}, _
                                                                                             {2, "Min"}}
            Public ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
                Get
                    Return _possibleOversamplingModes
                End Get
            End Property

            Private _changedFlag As Boolean = False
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
                    ' The acquisition mode is fixed at &H28; the setter ignores its value.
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
                    ' The mask is &HFFFF, so a Byte value is stored unchanged.
                    _gainIndex = value And &HFFFF << 0
                End Set
            End Property

            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                Get
                    ' Reads 0 whatever is set.
                    Return 0
                End Get
                Set(value As Integer)

                End Set
            End Property

            Private _engineeringUnits As String = "LSB  "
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

            Private _euOffset As Double = 0.0
            Public Property euOffset As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(value As Double)
                    _euOffset = value
                End Set
            End Property

            Private _euSlope As Double = 1.22070312500000E-03
            Public Property euSlope As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(value As Double)
                    _euSlope = value
                End Set
            End Property

            Private _mvFullScaleIndex As Integer = 0
            Public Property mvFullScale As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal value As Byte)
                    _mvFullScaleIndex = value And &HFF << 0
                End Set
            End Property

            ''' <summary>
            ''' Overwritten by the number constructor; the parameterless one sets it to 0.
            ''' </summary>
            Private _physicalChannel As Integer = 9
            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal value As Byte)
                    _physicalChannel = value And &HFF << 0
                End Set
            End Property

            Private _thermocoupleIndex As Integer = 0
            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal value As Byte)
                    _thermocoupleIndex = value And &HFF << 0
                End Set
            End Property

            Private _windowOffset As Single = 0.0
            Public Property windowOFfset As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(value As Single)
                    _windowOffset = value
                End Set
            End Property

            Private _windowSlope As Single = 1.0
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
        ''' Counter input channel with one range of 0 to 65536; its gain, direction, mode and unit
        ''' setters keep their construction values.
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
            Private _iODirection As Integer
            Private _annotation As String = " "
            ''' <summary>
            ''' Stored once and never changed, since the Units setter discards its value.
            ''' </summary>
            Private _units As String = "Cnts"
            Private _gainIndex As Integer = &H10
            Private _acquisitionMode As Integer = &H66

            Sub New(ByVal number As Integer)
                _number = number
                ' The single range drives the scaling below.
                _possibleInputRanges.Add(New Range(Of Double)(0, 65536))
                _supportedTypes.Add(GetType(DI2108PCounterIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _iODirection = 0
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                ' 65536 / 16384 = 4 counts per unit of raw value.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2.0 ^ 14)
                ' 65536 / 32768 = 2, because the range is not centred on zero.
                _euOffset = CDbl(_inputRange.Maximum + _inputRange.Minimum) / (2.0 ^ 15)
                _engineeringUnits = "Cnts"
                ' In the device this is channel number 10.
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = &H10 '16
                _acquisitionMode = &H66
                _thermocoupleIndex = 0
            End Sub

            Sub New()
                ' Same setup without a number, leaving _number at 0.
                _possibleInputRanges.Add(New Range(Of Double)(0, 65536))
                _supportedTypes.Add(GetType(DI2108PCounterIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2.0 ^ 14)
                _euOffset = CDbl(_inputRange.Maximum + _inputRange.Minimum) / (2.0 ^ 15)
                _engineeringUnits = "Cnts"
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = &H10 '16
                _acquisitionMode = &H66
                _thermocoupleIndex = 0
            End Sub

            ''' <summary>
            ''' Restores the fixed gain &amp;H10 and mode &amp;H66 along with the scaling.
            ''' </summary>
            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize
                Dim returnvalue As Integer = 0
                Try
                    _iODirection = 0
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRange.Maximum = _possibleInputRanges(0).Maximum
                    _inputRange.Minimum = _possibleInputRanges(0).Minimum
                    _windowSlope = 1.0
                    _windowOffset = 0.0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2.0 ^ 14)
                    _euOffset = CDbl(_inputRange.Maximum + _inputRange.Minimum) / (2.0 ^ 15)
                    _engineeringUnits = "Cnts"
                    _physicalChannel = Number
                    _mvFullScaleIndex = 0
                    _gainIndex = &H10 '16
                    _acquisitionMode = &H66
                    _thermocoupleIndex = 0
                Catch ex As System.Exception
                    returnvalue = -1
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return returnvalue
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


            Public ReadOnly Property SupportedTypes As List(Of Type) Implements Channels.IChannel.SupportedTypes
                Get
                    Dim returnvalue As List(Of Type) = New List(Of Type)(_supportedTypes)
                    Return returnvalue
                End Get
            End Property

            Public Property Direction As Integer Implements Pribero.Channels.IDigital.Direction
                Get
                    ' Direction reads 0 and the setter ignores its value.
                    Return _iODirection
                End Get
                Set(ByVal value As Integer)
                End Set
            End Property

            Private _available As Boolean = True
            Public ReadOnly Property Available As Integer Implements Pribero.Channels.IIn.Available
                Get
                    Return _available
                End Get
            End Property

            ''' <summary>
            ''' The setter is empty, so the range stays 0 to 65536.
            ''' </summary>
            Private _inputRange As New Range(Of Double)(0, 65536)
            Public Property InputRange As Range(Of Double) Implements IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                End Set
            End Property

            ''' <summary>
            ''' Port 3 only.
            ''' </summary>
            Private _ports As New Range(Of Integer)(3, 3)
            Public Property Ports As Range(Of Integer) Implements Pribero.Channels.IDigital.Ports
                Get
                    Return _ports
                End Get
                Set(ByVal value As Range(Of Integer))
                    _ports = value
                End Set
            End Property

            Private _possibleInputRanges As New List(Of Range(Of Double))
            Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
                Get
                    Return _possibleInputRanges
                End Get
            End Property

            Private _possibleOversamplingModes As New Dictionary(Of Integer, String)() From {{8, "Last Point"}, _
                                                                                             {0, "Average/CIC"}, _
                                                                                             {1, "Max"}, _
                                                                                             {2, "Min"}}
            Public ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
                Get
                    Return _possibleOversamplingModes
                End Get
            End Property

            ''' <summary>
            ''' Reset has no body, so calling it changes nothing in this object.
            ''' </summary>
            Public Sub Reset() Implements ICounter.Reset

            End Sub

            Private _changedFlag As Boolean = False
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
                    Return _acquisitionMode
                End Get
                Set(ByVal value As Byte)

                End Set
            End Property

            Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    ' Reads the fixed gain &H10; the setter ignores its value.
                    Return _gainIndex
                End Get
                Set(ByVal value As Byte)
                End Set
            End Property

            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                Get
                    Return 0
                End Get
                Set(value As Integer)

                End Set
            End Property

            Private _engineeringUnits As String = "Cnts"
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

            Private _euOffset As Double = 0.0
            Public Property euOffset As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(value As Double)
                    _euOffset = value
                End Set
            End Property

            Private _euSlope As Double = 1.22070312500000E-03
            Public Property euSlope As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(value As Double)
                    _euSlope = value
                End Set
            End Property

            Private _mvFullScaleIndex As Integer = 0
            Public Property mvFullScale As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal value As Byte)
                    _mvFullScaleIndex = value And &HFF << 0
                End Set
            End Property

            ''' <summary>
            ''' Overwritten to the channel number by the number constructor.
            ''' </summary>
            Private _physicalChannel As Integer = 1
            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal value As Byte)
                    _physicalChannel = value And &HFF << 0
                End Set
            End Property

            Private _thermocoupleIndex As Integer = 0
            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal value As Byte)
                    _thermocoupleIndex = value And &HFF << 0
                End Set
            End Property

            Private _windowOffset As Single = 0.0
            Public Property windowOFfset As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(value As Single)
                    _windowOffset = value
                End Set
            End Property

            Private _windowSlope As Single = 1.0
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
        ''' Frequency input channel with ten full-scale ranges; the Rate setter and gGainIndex
        ''' translate between frequencies, gain codes and range indexes.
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
            Private _iODirection As Integer
            Private _annotation As String = " "
            Private _units As String = "Hz"
            ''' <summary>
            ''' Gain code 3 lines up with range index 0, 0 to 10000, in _possibleGainIndexes.
            ''' </summary>
            Private _gainIndex As Integer = 3
            Private _acquisitionMode As Integer = &H65

            Sub New(ByVal number As Integer)
                _number = number
                ' Ranges run from 10000 down to 10 in ten steps, indexes 0 to 9.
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
                ' A new object replaces the field default of 0 to 65536, so references taken
                ' earlier keep the old range.
                _inputRange = New Range(Of Double)(0, 10000)
                _windowSlope = 1.0
                _windowOffset = 0.0
                ' 10000 / 16384 = 0.6103515625.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2.0 ^ 14)
                ' 10000 / 32768 = 0.30517578125, because the range starts at 0.
                _euOffset = CDbl(_inputRange.Maximum + _inputRange.Minimum) / (2.0 ^ 15)
                _engineeringUnits = "Hz"
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = 3
                _acquisitionMode = &H65
                _thermocoupleIndex = 0
            End Sub

            Sub New()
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
                _windowSlope = 1.0
                _windowOffset = 0.0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2.0 ^ 14)
                _euOffset = CDbl(_inputRange.Maximum + _inputRange.Minimum) / (2.0 ^ 15)
                _engineeringUnits = "Hz"
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 3
                _acquisitionMode = &H65
                _thermocoupleIndex = 0

            End Sub

            Public Function Initialize() As Integer Implements Channels.IChannel.Initialize
                Dim returnvalue As Integer = 0
                Try
                    _iODirection = 0
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    ' Reinitializing also creates a new range object rather than changing the old
                    ' one.
                    _inputRange = New Range(Of Double)(0, 10000)
                    _windowSlope = 1.0
                    _windowOffset = 0.0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / (2.0 ^ 14)
                    _euOffset = CDbl(_inputRange.Maximum + _inputRange.Minimum) / (2.0 ^ 15)
                    _engineeringUnits = "Hz"
                    _physicalChannel = Number
                    _mvFullScaleIndex = 0
                    _gainIndex = 3
                    _acquisitionMode = &H65
                    _thermocoupleIndex = 0
                Catch ex As System.Exception
                    returnvalue = -1
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return returnvalue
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


            Public ReadOnly Property SupportedTypes As List(Of Type) Implements Channels.IChannel.SupportedTypes
                Get
                    Dim returnvalue As List(Of Type) = New List(Of Type)(_supportedTypes)
                    Return returnvalue
                End Get
            End Property

            Public Property Direction As Integer Implements Pribero.Channels.IDigital.Direction
                Get
                    Return _iODirection
                End Get
                Set(ByVal value As Integer)

                End Set
            End Property

            Private _available As Boolean = True
            Public ReadOnly Property Available As Integer Implements Pribero.Channels.IIn.Available
                Get
                    Return _available
                End Get
            End Property

            ''' <summary>
            ''' The field default is replaced by 0 to 10000 in every constructor and in Initialize.
            ''' </summary>
            Private _inputRange As New Range(Of Double)(0, 65536)
            Public Property InputRange As Range(Of Double) Implements IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _inputRange.Maximum = value.Maximum
                    _inputRange.Minimum = value.Minimum
                End Set
            End Property

            ''' <summary>
            ''' Port 2 only.
            ''' </summary>
            Private _ports As New Range(Of Integer)(2, 2)
            Public Property Ports As Range(Of Integer) Implements Pribero.Channels.IDigital.Ports
                Get
                    Return _ports
                End Get
                Set(ByVal value As Range(Of Integer))
                    _ports = value
                End Set
            End Property

            Private _possibleFrequencyRanges As New List(Of Range(Of Double))
            Public ReadOnly Property PossibleInputRanges As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
                Get
                    Return _possibleFrequencyRanges
                End Get
            End Property

            Private _possibleOversamplingModes As New Dictionary(Of Integer, String)() From {{8, "Last Point"}, _
                                                                                             {0, "Average/CIC"}, _
                                                                                             {1, "Max"}, _
                                                                                             {2, "Min"}}
            Public ReadOnly Property PossibleReportingMethods As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
                Get
                    Return _possibleOversamplingModes
                End Get
            End Property

            ''' <summary>
            ''' Maps a frequency to its gain code; frequencies 10000 down to 10 map to codes 3 to
            ''' 12, matching _possibleGainIndexes, and 50000 and 20000 map to 1 and 2.
            ''' </summary>
            Private _frequencyIndex As New Dictionary(Of Integer, Integer)() From {{50000, 1}, _
                                                                                    {20000, 2}, _
                                                                                    {10000, 3}, _
                                                                                    {5000, 4}, _
                                                                                    {2000, 5}, _
                                                                                    {1000, 6}, _
                                                                                    {500, 7}, _
                                                                                    {200, 8}, _
                                                                                    {100, 9}, _
                                                                                    {50, 10}, _
                                                                                    {20, 11}, _
                                                                                    {10, 12}}

            Private _rate As Double = 10000
            Public Property Rate As Double Implements IFrequency.Rate
                Get
                    Return _rate

                End Get
                Set(ByVal value As Double)
                    _rate = value
                    ' A rate not among these twelve keys raises KeyNotFoundException after _rate
                    ' has already been changed. Example: 50 gives code 10.
                    _gainIndex = _frequencyIndex.Item(_rate)
                End Set
            End Property

            Public ReadOnly Property SupportedFrequencyRanges As List(Of Range(Of Double)) Implements IFrequency.SupportedFrequencyRanges
                Get
                    ' Same list as PossibleInputRanges, returned by reference.
                    Return _possibleFrequencyRanges
                End Get
            End Property

            Private _changedFlag As Boolean = False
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
                    Return _acquisitionMode
                End Get
                Set(ByVal value As Byte)

                End Set
            End Property

            ''' <summary>
            ''' Gain codes by range index, so gGainIndex reads 3 plus the current range index.
            ''' </summary>
            Private _possibleGainIndexes As New List(Of Integer)() From {3, _
                                                                         4, _
                                                                         5, _
                                                                         6, _
                                                                         7, _
                                                                         8, _
                                                                         9, _
                                                                         10, _
                                                                         11, _
                                                                         12}
            Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    ' Example: range index 4, 0 to 500, reads back gain 7.
                    Return _possibleGainIndexes(_inputRangeIndex)
                End Get
                Set(ByVal value As Byte)
                    Dim gainInPossibleRanges As Boolean = False
                    Dim i As Integer = 0
                    ' The mask keeps a Byte value whole.
                    _gainIndex = value And &HFFFF << 0
                    'self correct for situations where the gain index read from the device is different by the gainIndex 
                    'possibilities for the gain range/ gain combination that the device will report on start-up
                    For i = 0 To _possibleGainIndexes.Count - 1
                        ' A match sets the flag and leaves the loop with i on the matching index.
                        If _gainIndex = _possibleGainIndexes(i) Then
                            gainInPossibleRanges = True
                            Exit For
                        End If
                    Next
                    If gainInPossibleRanges Then
                        _inputRangeIndex = i
                    Else
                        ' Codes 1 and 2, from the 50000 and 20000 entries of the frequency table,
                        ' are not in the list and fall back to range index 0.
                        _inputRangeIndex = 0
                    End If
                    ' Bounds are copied into the existing range object, so holders of it see the
                    ' change.
                    _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                    _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
                End Set
            End Property

            Private _inputRangeIndex As Integer = 0
            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                Get
                    Return _inputRangeIndex
                End Get
                Set(value As Integer)
                    ' Out-of-range indexes are ignored, and this setter does not change
                    ' _gainIndex.
                    If value >= 0 And value < PossibleInputRanges.Count Then
                        _inputRangeIndex = value
                    End If
                End Set
            End Property

            Private _engineeringUnits As String = "Hz"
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

            Private _euOffset As Double = 0.0
            Public Property euOffset As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(value As Double)
                    _euOffset = value
                End Set
            End Property

            Private _euSlope As Double = 1.22070312500000E-03
            Public Property euSlope As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(value As Double)
                    _euSlope = value
                End Set
            End Property

            Private _mvFullScaleIndex As Integer = 0
            Public Property mvFullScale As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal value As Byte)
                    _mvFullScaleIndex = value And &HFF << 0
                End Set
            End Property

            Private _physicalChannel As Integer = 1
            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal value As Byte)
                    _physicalChannel = value And &HFF << 0
                End Set
            End Property

            Private _thermocoupleIndex As Integer = 0
            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal value As Byte)
                    _thermocoupleIndex = value And &HFF << 0
                End Set
            End Property

            Private _windowOffset As Single = 0.0
            Public Property windowOFfset As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(value As Single)
                    _windowOffset = value
                End Set
            End Property

            Private _windowSlope As Single = 1.0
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

            Private _newGainFlag As Boolean = False
            Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    ' Unlike the other channel classes, this flag is stored and read back.
                    Return _newGainFlag
                End Get
                Set(value As Boolean)
                    'compensates for the early use of an implicit 10Khz frequency arebase but opeartion in the value of a freuqency rabnge selection  implicity corresponds to that range in the device.
                    'with the addition of all of the new frequency ranges, the gain index must be sent. 
                    'This past of the code should not affect the older value of the frequency gain as the old value is also in the new array of allowable values
                    _newGainFlag = value
                End Set
            End Property

            Private myConstants As New Header.Constants
            Private _baseFrequency As Double = 100000
        End Class
#End Region

    End Class


End Namespace
