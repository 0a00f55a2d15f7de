' Drives one data-acquisition device through a single connection object that is either a
' LibUsbDotNet USB connection or a UDP connection. The same class also holds the storage, trigger
' and timed-storage settings, and builds eleven nested channel objects that describe the inputs.
' Revision, key and capability queries send short ASCII "info" commands and pick the answer out of
' a reply that starts with the echoed command. Each query opens the shared connection if it is
' closed and, in most paths, closes it again only if it opened it. The sample interval is always
' three integer dividers multiplied together and divided by a 60 MHz clock; SetSampleInterval
' searches for the divider set that comes closest to a requested interval.
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.Pribero.Trigger
Imports WindowsApplication1.Pribero.Storage
Imports System.Management
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Thread
Imports LibUsbDotNet
Imports LibUsbDotNet.Main


Namespace Pribero.Devices

    ''' <summary>
    ''' One object fills the device, storage, trigger and timed-storage contracts, so every
    ''' interface view of an instance reads and writes the same fields below.
    ''' </summary>
    Public Class DI4208
        Implements IDevice, IStorage, ITrigger, ITimedStorage

#Region "Class Constants"
        ''' <summary>
        ''' The USB constructors use this as the model string. The UDP constructor replaces it with
        ''' its own string.
        ''' </summary>
        Friend Const ModelName As String = "DI-4208"
        '  --- sampling frequency constraints ---
        Friend Const BASE_CLOCK_FREQUENCY As Double = 60000000.0 ' 60 Mhz frequency
        ''' <summary>
        ''' Upper bound of the burst-counter loop in FindClosestInterval, so the search never picks
        ''' a divider above 3000 even though the BurstRateDivider range reaches 65535.
        ''' </summary>
        Friend Const MAX_BURST_COUNTER As Integer = 3000
        ''' <summary>
        ''' Lower bound both of the search loop and of _burstRateDividerRange. With divider 375 and
        ''' the other two dividers at 1, the interval is 375 / 60,000,000 = 6.25 µs, the minimum
        ''' that GetSampleIntervalRange reports.
        ''' </summary>
        Friend Const MIN_BURST_COUNTER As Integer = 375
        ''' <summary>
        ''' Bound on the decimation divider in the search. It also sizes the first averaging guess:
        ''' floor(ticks / (512 × burst)).
        ''' </summary>
        Friend Const MAX_DEC_VALUE As Integer = 512 '1 to 512
        ''' <summary>
        ''' Decimation candidates below this are skipped. It is also the divisor in decaLimit, so
        ''' decaLimit is simply ticks / burst rounded up.
        ''' </summary>
        Friend Const MIN_DEC_VALUE As Integer = 1 '1 to 512
        ''' <summary>
        ''' Cap on the averaging divider in the search. When a frequency channel is enabled it also
        ''' becomes the samples-per-second cap, decaMax.
        ''' </summary>
        Friend Const MAX_DECA_VALUE As Integer = 40000 '1 to 40000
        Friend Const MIN_DECA_VALUE As Integer = 1 '1 to 40000

        ''' <summary>
        ''' Total samples per second over all enabled channels. SetSampleInterval refuses intervals
        ''' that exceed it: for example, 10 channels at 0.00005 s is 200000 samples/s, so the call
        ''' returns -1.
        ''' </summary>
        Friend Const MAX_THROUGHPUT As Double = 160000 '160 KSa
        ''' <summary>
        ''' Reported by MaxThroughput in place of MAX_THROUGHPUT whenever the channel at list index
        ''' 9 is enabled.
        ''' </summary>
        Friend Const MAX_THROUGHPUT_WITH_RATE As Double = 40000 '40 KSa (if high speed counter is enabled)
        Friend Const MIN_BURST_COUNTER_WITH_RATE As Integer = 3000

        ' --- constant defaults ---
        Friend Const _maxDecimationFactor As Integer = 512

        ''' <summary>
        ''' The revision thresholds are compared with the hardware revision string read as
        ''' hexadecimal. A revision of "4E" reads as 78 and meets this threshold; "4D" reads as 77
        ''' and does not.
        ''' </summary>
        Friend Const HARDWARE_REV_STAND_ALONE_SUPPORTED As Integer = &H4E  '78  
        Friend Const HARDWARE_REV_RECORD_ON_PU_SUPPORTED As Integer = &H50  '80  
        Friend Const HARDWARE_REV_ETHERNET_SUPPORTED As Integer = &H4E  '78  
        ''' <summary>
        ''' LocaltimeSupported compares the parsed firmware revision with this. A firmware reply of
        ''' "8B" becomes 139 / 100 = 1.39 and qualifies.
        ''' </summary>
        Friend Const FIRMWARE_REV_UTC_SUPPORTED As Single = 1.39

#End Region

#Region "Members"
        ''' <summary>
        ''' Replaced in every constructor by a 375..65535 range. The BurstRateDivider setter accepts
        ''' only values this range reports as contained.
        ''' </summary>
        Friend _burstRateDividerRange As New Range(Of Integer)  'length of time to wait before taking another reading. Coupled with the decimation factor, we have the sampling frequency
        Dim _Description As String
        Dim _Running As Boolean
        ''' <summary>
        ''' Every query and command goes through this one connection. Its runtime type,
        ''' LibUSBConnection or UDPConnection, decides which overload of each query runs.
        ''' </summary>
        Public WithEvents _Connection As IConnection
        ''' <summary>
        ''' Only GetHardwareRev2 polls this client, in its first wait for a reply.
        ''' </summary>
        Public WithEvents _UDPListener As New UdpClient
        Friend _commandBuffer() As Byte
        Dim _acquiring As Boolean = False
        Dim _DataBuffer() As Int16
        Dim _asciData As String = ""

        ' --- device settings ---
        Friend _serialNumber As List(Of String)
        Dim _dllName As String
        ''' <summary>
        ''' GetSerialNumber sets 2 when its outer handler catches an exception. The UDP constructor
        ''' sets it back to 0 explicitly.
        ''' </summary>
        Friend _status As Integer = 0             ' 0 = initializing, 1 = ready, 2 = error
        Dim _ModelNumber As String = ModelName
        ' ---register info for saving/restoring all the device settings ---
        Friend _key As String = ""
        ''' <summary>
        ''' The constructors loop from this range's Minimum to its Maximum to create the analog
        ''' channels, so 0..7 gives eight channels at list indices 0 to 7.
        ''' </summary>
        Dim _analogChannelsRange As New Range(Of Integer)
        Dim _digitalChannelsRange As New Range(Of Integer)
        Dim _rateChannelsRange As New Range(Of Integer)
        Dim _counterChannelsRange As New Range(Of Integer)

        ''' <summary>
        ''' Written by the SampleInterval setter and by SetSampleInterval. The SampleInterval getter
        ''' does not read it; it recomputes the interval from the three dividers.
        ''' </summary>
        Dim _sampleInterval As Double = 0.001          'sampling interval in seconds
        ''' <summary>
        ''' With _burstrateDivider 60000 and _averagingCounter 1, this default gives 60000 ticks,
        ''' which is 0.001 s at 60 MHz.
        ''' </summary>
        Dim _decimationFactor As Integer = 1           ' range 1 to 512
        ''' <summary>
        ''' Changed only through the BurstRateDivider setter, which checks the range, or by
        ''' SetSampleInterval, which takes the search result directly.
        ''' </summary>
        Dim _burstrateDivider As Integer = 60000             ' range 375 to 65535
        ''' <summary>
        ''' The third factor of the tick product. SetSampleInterval stores the search's averaging
        ''' value here.
        ''' </summary>
        Dim _averagingCounter As Integer = 1
        ''' <summary>
        ''' Ceiling used by the AveragingCounter setter. The interval search applies its own, lower
        ''' cap of MAX_DECA_VALUE.
        ''' </summary>
        Dim _maxAveragingCounter As Integer = 32767
        Dim _HardwareRev As String = ""

        '========removed variables from file header file
        Dim _StandaloneFlag As Boolean = False
        Dim _connectionType As Type
        Dim _ethernetSupportedFlag As Boolean = False

        Dim _fileFormat As FileFormat = FileFormat.WHC
        Dim _fileSize As Long = 0L                ' size in bytes of the storage buffer
        Dim _recordingLength As Long = 0L
        Dim _recordingMode As RecordingMode
        Dim _headerSize As Integer = 1536
        ' storage trigger configuration variables
        Dim _triggerChannel As Integer = 0
        ''' <summary>
        ''' The trigger fields from here down are read and written only through the ITrigger
        ''' properties. Nothing in this class sends them to the device.
        ''' </summary>
        Dim _triggerIndex As Integer = 0
        Dim _triggerHysteresis As Double = 0
        Dim _triggerLevel As Double = 0
        Dim _postTriggerLength As UInteger = 0
        Dim _preTriggerLength As UInteger = 0
        Dim _triggerReArm As Boolean = False
        Dim _TriggerSlope As Integer = 0
        Dim _triggerUnits As String = ""
        Dim _triggerEnabled As Integer = 0
        Dim _remoteStorageEnabled As Integer = 0
        Dim _remoteStorageLevel As Integer = 0
        Dim _viewerAvailable As Boolean = False     ' allows saving to disk from the device after device is closed
        ''' <summary>
        ''' Filled by each constructor from HYSTERESIS_VALUES. PossibleHysteresisValues returns this
        ''' list itself.
        ''' </summary>
        Dim _possibleHysteresisValues As New List(Of Double)
        Dim _firwareRev As String = ""
        Dim _sampleIntervalMode As Integer = 0
        ' --- record on powerup device settings (saved in device EEPROM) ---
        Dim _recordOnPUSupportedFlag As Boolean = False
        ''' <summary>
        ''' Starts true and changes only through the SyncSupported setter. No device query feeds it.
        ''' </summary>
        Dim _syncSupportedFlag As Boolean = True
        Dim _recordOnPowerUpFlag As Boolean = False
        ''' <summary>
        ''' Both timed-storage dates start at the construction time, and each constructor assigns
        ''' Now to them again.
        ''' </summary>
        Dim _startDateTime As Date = Now
        Dim _endDateTime As Date = Now
        Dim _dailyRecordFlag As Boolean = False
        Dim _timedStorageFlag As Boolean = False
        ''' <summary>
        ''' Written only by the LocaltimeSupported getter, so UTCSupportFlag stays false until that
        ''' getter has been read once.
        ''' </summary>
        Dim _UTCSupportFlag As Boolean = False
        ''' <summary>
        ''' Default for UTCFlag. No code in this class reads it, other than the property that
        ''' exposes it.
        ''' </summary>
        Dim _UTCFlag As Boolean = True
        '  --- device channels ---
        Dim _Channels As New List(Of IChannel)     ' Collection of Channels for the current device
        '  --- Resource data for easy lookup ---    
        Dim HYSTERESIS_VALUES As New Dictionary(Of Integer, Integer) From {{0, 0}, {1, 16}, {2, 32}, {3, 48}, {4, 64}, {5, 96}, {6, 144}, {7, 208}, {8, 304}, _
                                                                                {9, 448}, {10, 640}, {11, 928}, {12, 1344}, {13, 1592}, {14, 2816}, {15, 4080}}
#End Region

#Region "Constructor and Initialization"

        ''' <summary>
        ''' USB constructor for a list of serial numbers. Only the first entry is passed to the
        ''' connection, and all entries are kept in SerialNumber.
        ''' </summary>
        Public Sub New(ByVal myUSBDevice As UsbRegistry, ByVal serialNumber As List(Of String))

            ' serialNumber(0) needs at least one element. An empty list throws
            ' ArgumentOutOfRangeException here, before any other field is set.
            _Connection = New LibUSBConnection(myUSBDevice, serialNumber(0))
            _Description = ""
            _Running = False
            _acquiring = False
            _startDateTime = Now
            _endDateTime = Now
            _dailyRecordFlag = False
            _timedStorageFlag = False
            _serialNumber = New List(Of String)
            ' The entries are copied into a new list, so later changes to the caller's list do not
            ' reach this device.
            For Each item In serialNumber
                _serialNumber.Add(item)
            Next
            _ModelNumber = ModelName
            ' These ranges set how many channel objects the loop below creates, and they are also
            ' the values the object exposes.
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            _digitalChannelsRange = New Range(Of Integer)(0, 6)
            _rateChannelsRange = New Range(Of Integer)(1, 1)
            _counterChannelsRange = New Range(Of Integer)(1, 1)
            ' Sets the range the BurstRateDivider setter checks against, starting at
            ' MIN_BURST_COUNTER.
            _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)

            Dim channelnumber As Integer
            Dim tmpChannel As IChannel
            ' Creates analog channels numbered 0 through 7 and stores them at the same list
            ' indices.
            For channelnumber = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                tmpChannel = New DI4208AnalogIn(channelnumber)
                _Channels.Add(tmpChannel)
            Next
            ' When a For loop ends, its counter is one past Maximum. That makes it 8, so the
            ' digital channel gets number 8 without an explicit increment.
            tmpChannel = New DI4208DigitalIn(channelnumber)

            _Channels.Add(tmpChannel)
            ' The frequency channel becomes number 9 at list index 9, which is the index
            ' MaxThroughput checks. Keep this order if the list is changed.
            channelnumber += 1
            tmpChannel = New DI4208FrequencyIn(channelnumber)
            _Channels.Add(tmpChannel)

            channelnumber += 1

            ' The counter channel is number 10 and sits last, at index 10.
            tmpChannel = New DI4208CounterIn(channelnumber)
            _Channels.Add(tmpChannel)
            '  --- build hysteresis value list ---
            _possibleHysteresisValues.Clear()
            ' Each value is widened from Integer to Double as it is added to the list.
            For Each item In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(item.Value)
            Next
        End Sub

        ''' <summary>
        ''' Same construction as the list overload, for a single serial number that is passed
        ''' straight to the connection and stored as the only list entry.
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
            _serialNumber = New List(Of String)
            _serialNumber.Add(serialNumber)
            _ModelNumber = ModelName
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            _digitalChannelsRange = New Range(Of Integer)(0, 6)
            _rateChannelsRange = New Range(Of Integer)(1, 1)
            _counterChannelsRange = New Range(Of Integer)(1, 1)
            _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)

            Dim channelnumber As Integer
            Dim tmpChannel As IChannel
            For channelnumber = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                tmpChannel = New DI4208AnalogIn(channelnumber)
                _Channels.Add(tmpChannel)
            Next
            tmpChannel = New DI4208DigitalIn(channelnumber)

            _Channels.Add(tmpChannel)
            channelnumber += 1
            tmpChannel = New DI4208FrequencyIn(channelnumber)
            _Channels.Add(tmpChannel)

            channelnumber += 1

            tmpChannel = New DI4208CounterIn(channelnumber)
            _Channels.Add(tmpChannel)
            '  --- build hysteresis value list ---
            _possibleHysteresisValues.Clear()
            For Each item In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(item.Value)
            Next
        End Sub

        ''' <summary>
        ''' UDP constructor. Everything is inside one Try whose handler ignores the exception, so
        ''' construction never throws; after a failure the object holds only the fields set before
        ''' it.
        ''' </summary>
        Public Sub New(ByVal myConnection As UDPConnection)
            Try

                _Connection = myConnection
                _Description = ""
                _Running = False
                _acquiring = False
                _ModelNumber = "DI-4208E"
                _serialNumber = New List(Of String)
                'standard devices are detected automatically. the ethernet version of the devices are listed as having the same serial number as their standard counterparts.
                'in the case of the DI4108, its dongle key (.DEV file) must be modified to make the ethernet version visible. This means if you want to use an ethernet version
                'of a DI4108 on the same machine as it's standard version, you must change the serial number of one of them. the convention for doing this is to change the ethernet
                'version's serial number to be the same as the standard version except that the first digit must be different (to keep its unique identity)
                _serialNumber.Add(myConnection._SerialNumber)
                ' Only this constructor starts _sampleInterval at 0.01. The SampleInterval getter
                ' still reports 0.001, because it works from the default dividers.
                _sampleInterval = 0.01
                _analogChannelsRange = New Range(Of Integer)(0, 7)
                _digitalChannelsRange = New Range(Of Integer)(0, 6)
                _rateChannelsRange = New Range(Of Integer)(1, 1)
                _counterChannelsRange = New Range(Of Integer)(1, 1)
                _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
                ' Puts the device back in the initializing state, 0, in line with the field's
                ' declared codes.
                _status = 0
                _startDateTime = Now
                _endDateTime = Now
                _dailyRecordFlag = False
                _timedStorageFlag = False
                Dim channelnumber As Integer
                Dim tmpChannel As IChannel
                ' Same numbering as the USB constructors: analog 0–7, digital 8, frequency 9,
                ' counter 10.
                For channelnumber = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                    tmpChannel = New DI4208AnalogIn(channelnumber)
                    _Channels.Add(tmpChannel)
                Next
                tmpChannel = New DI4208DigitalIn(channelnumber)
                _Channels.Add(tmpChannel)
                channelnumber += 1
                tmpChannel = New DI4208FrequencyIn(channelnumber)
                _Channels.Add(tmpChannel)
                channelnumber += 1
                tmpChannel = New DI4208CounterIn(channelnumber)
                _Channels.Add(tmpChannel)
                '  --- build hysteresis value list ---
                _possibleHysteresisValues.Clear()
                For Each item In HYSTERESIS_VALUES
                    _possibleHysteresisValues.Add(item.Value)
                Next
            Catch ex As Exception
                Dim s As String = ex.Message
            End Try
        End Sub

#End Region

#Region "Device Communications"

        ''' <summary>
        ''' Replacing the connection does not clear the cached _firwareRev, _HardwareRev or _key, so
        ''' those keep the values read over the previous connection.
        ''' </summary>
        Public Property Connection As IConnection Implements IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(ByVal value As IConnection)
                _Connection = value
            End Set
        End Property

        Private ReadOnly Property sampleIntervalMode As Integer Implements IDevice.sampleIntervalMode
            Get
                Return _sampleIntervalMode
            End Get

        End Property


        ''' <summary>
        ''' The getter recomputes from the dividers on every read. The setter stores a value that
        ''' the getter never returns, so SetSampleInterval is the call that changes the reported
        ''' interval.
        ''' </summary>
        Public Property SampleInterval As Double Implements IDevice.SampleInterval
            Get
                Return GetSampleInterval()
            End Get
            Set(ByVal value As Double)
                _sampleInterval = value
            End Set
        End Property

        ''' <summary>
        ''' Always a new 6.25 µs to 1024 s range, whatever the connection or channel setup.
        ''' </summary>
        Public ReadOnly Property SampleIntervalRange As Range(Of Double) Implements IDevice.SampleIntervalRange
            Get
                Return GetSampleIntervalRange()
            End Get
        End Property


        ''' <summary>
        ''' Values above 512 are clamped to 512. There is no lower check, so 0 or a negative value
        ''' is stored and gives an interval of 0 or below.
        ''' </summary>
        Public Property DecimationFactor As Integer Implements IDevice.DecimationFactor
            Get
                Return _decimationFactor
            End Get
            Set(ByVal value As Integer)
                If value <= _maxDecimationFactor Then
                    _decimationFactor = value     ' make sure its not set to a value higher than the max
                Else
                    _decimationFactor = _maxDecimationFactor
                End If
            End Set
        End Property

        ''' <summary>
        ''' Values above 32767 are clamped. Zero and negative values are stored unchanged, like the
        ''' decimation setter.
        ''' </summary>
        Public Property AveragingCounter As Integer Implements IDevice.AveragingCounter
            Get
                Return _averagingCounter
            End Get
            Set(ByVal value As Integer)
                If value <= _maxAveragingCounter Then
                    _averagingCounter = value
                Else
                    _averagingCounter = _maxAveragingCounter
                End If
            End Set
        End Property

        ''' <summary>
        ''' An out-of-range value is dropped without notice. A value in range changes the divider
        ''' but not _sampleInterval.
        ''' </summary>
        Public Property BurstRateDivider As Integer
            Get
                Return _burstrateDivider
            End Get
            Set(ByVal value As Integer)
                If _burstRateDividerRange.ContainsValue(value) Then
                    _burstrateDivider = value
                End If
            End Set
        End Property

        ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
            Get
            End Get
        End Property

        ''' <summary>
        ''' Reading HardwareRev may query the device the first time. An empty revision makes
        ''' Val("&amp;H") return 0, so the property reports false.
        ''' </summary>
        ReadOnly Property StandaloneSupported As Boolean Implements IDevice.StandaloneSupported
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
        ''' Needs the hardware revision threshold first. After that, a UDP connection is enough by
        ''' itself, while a USB connection must also answer the "info E" query.
        ''' </summary>
        ReadOnly Property EthernetSupported As Boolean Implements IDevice.EthernetSupported
            Get
                ' Despite its name, True here means the connection was already open before the
                ' call, so it is left open at the end.
                Dim ReopenFlag As Boolean = False
                If Val("&H" + HardwareRev) >= HARDWARE_REV_ETHERNET_SUPPORTED Then
                    '  --- the ethernet version only supports UDP conenction ---
                    If _Connection.GetType Is GetType(UDPConnection) Then
                        ' GetType Is compares exact types, unlike the TypeOf checks elsewhere.
                        ' Every other type takes the USB branch, which casts to LibUSBConnection.
                        _ethernetSupportedFlag = True
                        '  --- the regular USB version returns false on UDP ---
                    Else

                        ' Opens a closed USB connection just for this query. The flag records the
                        ' case where the connection was already open.
                        If CType(_Connection, LibUSBConnection).IsConnected = False Then
                            CType(_Connection, LibUSBConnection).Connect()
                        Else
                            ReopenFlag = True
                        End If
                        Dim cmd As String = "info E"
                        ' Asks for a one-character reply within 200. Any reply containing "1"
                        ' counts as Ethernet support; an empty reply counts as no support.
                        Dim response As String = SendCommandWithEcho(cmd, 1, 200)
                        If response.Contains("1") Then
                            _ethernetSupportedFlag = True
                        Else
                            _ethernetSupportedFlag = False
                        End If


                        ' Closes only a connection that this getter opened, so a connection that
                        ' was open before stays open.
                        If ReopenFlag = False Then
                            CType(_Connection, LibUSBConnection).Disconnect()
                        End If
                    End If

                Else
                    _ethernetSupportedFlag = False
                End If
                Return _ethernetSupportedFlag
            End Get
        End Property

        Property SyncSupported As Boolean
            Get
                Return _syncSupportedFlag
            End Get
            Set(ByVal value As Boolean)
                _syncSupportedFlag = value
            End Set
        End Property

        ''' <summary>
        ''' Same hex comparison as StandaloneSupported but against 80: "50" reads as 80 and
        ''' qualifies, while "4F" reads as 79 and does not.
        ''' </summary>
        ReadOnly Property RecordOnPUSupported As Boolean Implements IDevice.RecordOnPUSupported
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
        ''' The getter returns the stored list itself, so callers that add or remove entries change
        ''' this device's serial numbers.
        ''' </summary>
        Public Property SerialNumber As List(Of String) Implements IDevice.SerialNumber
            Get
                Return _serialNumber
            End Get
            Set(ByVal value As List(Of String))
                _serialNumber = value
            End Set
        End Property

        Public Property Status As Integer Implements IDevice.Status
            Get
                Return _status
            End Get
            Set(ByVal value As Integer)
                _status = value
            End Set
        End Property

        ''' <summary>
        ''' The key is fetched once. GetKey returns "" on any failure, so a failed read is tried
        ''' again on the next access.
        ''' </summary>
        ReadOnly Property Key As String Implements IDevice.Key
            Get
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

        Public ReadOnly Property ModelNumber As String Implements IDevice.ModelNumber
            Get
                Return _ModelNumber
            End Get
        End Property

        ''' <summary>
        ''' Cached once non-empty. A USB reply of "timeout" is cleared so the next read asks again.
        ''' Any other reply stays cached, including the "0.00" that an empty UDP reply decodes to.
        ''' Other connection types leave it empty.
        ''' </summary>
        Public Property FirmwareRev() As String Implements IDevice.FirmwareRev
            Get
                Dim tries = 3
                If _firwareRev = "" Then
                    If TypeOf _Connection Is LibUSBConnection Then
                        _firwareRev = GetFirmwareRev(CType(_Connection, LibUSBConnection))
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


        ''' <summary>
        ''' Cached once non-empty, like FirmwareRev. The UDP path returns an empty string on
        ''' failure, so the next read asks again.
        ''' </summary>
        Public ReadOnly Property HardwareRev() As String Implements IDevice.HardwareRev
            Get
                Dim tries = 3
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

        ''' <summary>
        ''' Returns a new list holding the same channel objects. Reordering the copy does not change
        ''' the device, but setting Enabled or other properties on an item does.
        ''' </summary>
        Public ReadOnly Property Channels As List(Of IChannel) Implements IDevice.Channels
            Get
                Return New List(Of IChannel)(_Channels)
            End Get
        End Property

#Region "Storage, Trigger and Timed Storage"

        ''' <summary>
        ''' The storage, trigger and timed-storage properties in this region store whatever they are
        ''' given, with no checks and no device traffic. The exceptions are the conversion in
        ''' HeaderSize and the computed MaxThroughput and LocaltimeSupported.
        ''' </summary>
        Public Property FileFormat As FileFormat Implements IStorage.FileFormat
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
        ''' The Long is narrowed with CInt, so a value above Integer.MaxValue throws
        ''' OverflowException and leaves the size unchanged.
        ''' </summary>
        Public Property HeaderSize As Long Implements IStorage.HeaderSize
            Get
                Return _headerSize
            End Get
            Set(ByVal value As Long)
                _headerSize = CInt(value)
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

        Public Property Enabled As Integer Implements ITrigger.Enabled
            Get
                Return _triggerEnabled
            End Get
            Set(ByVal value As Integer)
                _triggerEnabled = value
            End Set
        End Property

        Public Property ChannelNumber As Integer Implements ITrigger.ChannelNumber
            Get
                Return _triggerChannel
            End Get
            Set(ByVal value As Integer)
                _triggerChannel = value
            End Set
        End Property

        Public Property ChannelIndex As Integer Implements ITrigger.ChannelIndex
            Get
                Return _triggerIndex
            End Get
            Set(ByVal value As Integer)
                _triggerIndex = value
            End Set
        End Property

        Public Property HysteresisValue As Double Implements ITrigger.HysteresisValue
            Get
                Return _triggerHysteresis
            End Get
            Set(ByVal value As Double)
                _triggerHysteresis = value
            End Set
        End Property

        Public Property Level As Double Implements ITrigger.Level
            Get
                Return _triggerLevel
            End Get
            Set(ByVal value As Double)
                _triggerLevel = value
            End Set
        End Property

        Public Property PostTriggerLength As UInteger Implements ITrigger.PostTriggerLength
            Get
                Return _postTriggerLength
            End Get
            Set(ByVal value As UInteger)
                _postTriggerLength = value
            End Set
        End Property

        Public Property PreTriggerLength As UInteger Implements ITrigger.PreTriggerLength
            Get
                Return _preTriggerLength
            End Get
            Set(ByVal value As UInteger)
                _preTriggerLength = value
            End Set
        End Property

        Public Property ReArm As Boolean Implements ITrigger.ReArm
            Get
                Return _triggerReArm
            End Get
            Set(ByVal value As Boolean)
                _triggerReArm = value
            End Set
        End Property

        Public Property Slope As Integer Implements ITrigger.Slope
            Get
                Return _TriggerSlope
            End Get
            Set(ByVal value As Integer)
                _TriggerSlope = value
            End Set
        End Property

        Public Property Units As String Implements ITrigger.Units
            Get
                Return _triggerUnits
            End Get
            Set(ByVal value As String)
                _triggerUnits = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the stored list itself, so a caller's edits change the values this device
        ''' offers.
        ''' </summary>
        Public ReadOnly Property PossibleHysteresisValues As List(Of Double) Implements ITrigger.PossibleHysteresisValues
            Get
                Return _possibleHysteresisValues
            End Get
        End Property

        Public Property RemoteStorageEnabled As Integer Implements IStorage.RemoteStorageEnabled
            Get
                Return _remoteStorageEnabled
            End Get
            Set(ByVal value As Integer)
                _remoteStorageEnabled = value
            End Set
        End Property

        Public Property RemoteStorageLevel As Integer Implements IStorage.RemoteStorageLevel
            Get
                Return _remoteStorageLevel
            End Get
            Set(ByVal value As Integer)
                _remoteStorageLevel = value
            End Set
        End Property

        Public Property VeiwerAvailable As Boolean Implements IStorage.VeiwerAvailable
            Get
                Return _viewerAvailable
            End Get
            Set(ByVal value As Boolean)
                _viewerAvailable = value
            End Set
        End Property

        ''' <summary>
        ''' Depends on the constructor order, which puts the frequency channel at index 9. Each read
        ''' builds a fresh copy of the channel list just to check that one entry.
        ''' </summary>
        Public ReadOnly Property MaxThroughput As Double Implements IStorage.MaxThroughput
            Get
                '  --- the frequency channel limits the throughput ---
                If Me.Channels(9).Enabled Then
                    Return MAX_THROUGHPUT_WITH_RATE
                Else
                    Return MAX_THROUGHPUT
                End If
            End Get
        End Property

        Public Property StartDateTime As Date Implements ITimedStorage.StartDateTime
            Get
                Return _startDateTime
            End Get
            Set(ByVal value As Date)
                _startDateTime = value
            End Set
        End Property

        Public Property endDateTime As Date Implements ITimedStorage.endDateTime
            Get
                Return _endDateTime
            End Get
            Set(ByVal value As Date)
                _endDateTime = value
            End Set
        End Property

        Public Property DailyRecordFlag As Boolean Implements ITimedStorage.DailyRecordFlag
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

        ''' <summary>
        ''' Returns the flag as LocaltimeSupported last set it. It is false before that getter has
        ''' ever run.
        ''' </summary>
        Public ReadOnly Property UTCSupportFlag As Boolean Implements ITimedStorage.UTCSupportFlag
            Get
                Return _UTCSupportFlag
            End Get
        End Property

        Public Property UTCFlag As Boolean Implements ITimedStorage.UTCFlag
            Get
                Return _UTCFlag
            End Get
            Set(ByVal value As Boolean)
                _UTCFlag = value
            End Set
        End Property

        Public Property RecordOnPowerUp As Boolean Implements IStorage.RecordOnPowerUp
            Get
                Return _recordOnPowerUpFlag
            End Get
            Set(ByVal value As Boolean)
                _recordOnPowerUpFlag = value
            End Set
        End Property

        Public ReadOnly Property LocaltimeSupported As Boolean Implements IStorage.LocaltimeSupported
            Get
                ' TryParse parses with the current culture, the same culture ToString("F2") used to
                ' build FirmwareRev. An empty FirmwareRev, which is what a failed read gives,
                ' does not parse and reads as unsupported.
                Dim firmware As Double
                If Double.TryParse(FirmwareRev, firmware) AndAlso firmware >= FIRMWARE_REV_UTC_SUPPORTED Then
                    _UTCSupportFlag = True
                Else
                    _UTCSupportFlag = False
                End If
                Return _UTCSupportFlag
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Reads the serial number over UDP with "info 6". It waits a second, reads at most 16
        ''' bytes, and returns the eight characters after the echoed command, or "" when the reply
        ''' is short or malformed.
        ''' </summary>
        Private Function GetSerialNumber() As String
            Dim result As String = ""
            Dim tmpResult As String = ""

            Try

                ' result holds the command text first and is reused for the reply later.
                result = "info 6"
                Dim SendBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(result) 'conversion from string to byte

                Try
                    ' Casts to UDPConnection. On a USB connection the cast throws, the inner
                    ' handler logs it, and the cast in the Disconnect call below then throws into
                    ' the outer handler, which sets _status to 2.
                    CType(_Connection, UDPConnection).Connect() 'open connection
                    CType(_Connection, UDPConnection).Write(SendBuffer, 0, Len(result))
                    ' Blocks the calling thread for a full second so the reply can arrive before
                    ' the single read.
                    Sleep(1000)

                    ' The read is capped at 16 bytes. The echo "info 6", one separator and eight
                    ' characters make 15, so at least 12 characters are required before parsing.
                    Dim recBuffer(15) As Byte
                    Dim byteCount As Integer = CType(_Connection, UDPConnection).Read(recBuffer, 0, 16)
                    result = System.Text.Encoding.ASCII.GetString(recBuffer, 0, byteCount)
                    '  --- extract data from response to proper variable ---
                    If Len(result) >= 12 Then
                        Try
                            Dim tmpStartPosition As Integer = result.IndexOf("info 6")
                            ' Skips the six echo characters plus one separator. An echo of "info
                            ' 6" at position 0 puts the serial number at characters 7 to 14.
                            result = result.Substring(tmpStartPosition + 7, 8)
                        Catch ex As Exception
                            result = ""
                        End Try

                    Else
                        result = ""
                    End If
                    tmpResult = result
                Catch ex As Exception
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                ' Unlike the other queries, this one disconnects unconditionally, so a connection
                ' that was open before the call is closed afterwards.
                CType(_Connection, UDPConnection).Disconnect()

                Return tmpResult

            Catch ex As Exception
                ' Marks the device as being in the error state, code 2 per the _status field, when
                ' anything outside the inner handler fails.
                _status = 2
                Return tmpResult

            End Try

        End Function

        ''' <summary>
        ''' The public entry point for command exchanges. It picks the SendCommandEcho overload by
        ''' connection type, returns "" for any other connection type, and logs an exception and
        ''' returns "".
        ''' </summary>
        Public Function SendCommandWithEcho(ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String Implements IDevice.SendCommandWithEcho
            Dim returnResponse As String = ""
            Try
                '  --- ethernet command ---
                If TypeOf _Connection Is UDPConnection Then
                    returnResponse = SendCommandEcho(CType(_Connection, UDPConnection), command, returnLength, timeout)
                ElseIf TypeOf _Connection Is LibUSBConnection Then
                    returnResponse = SendCommandEcho(CType(_Connection, LibUSBConnection), command, returnLength, timeout)
                End If

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return returnResponse
        End Function


        ''' <summary>
        ''' A direct USB exchange that reads the echo and reply into one buffer. It works only when
        ''' the connection is already open and returns "" otherwise.
        ''' </summary>
        Private Function SendCommandWithEcho1(ByVal myConnection As LibUSBConnection, ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String
            Dim returnResponse As String = ""

            Dim readBuffer(512) As Byte
            Dim bytesRead As Integer
            Dim tmpResult As String = ""
            Dim TxCommand As String = command
            ' The device echoes the command before answering. For "info 3" with returnLength 2, 6
            ' + 2 = 8 bytes are requested.
            Dim bytesExpected = command.Length + returnLength
            Dim SendBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(TxCommand) 'conversion from string to byte

            Try
                If CType(_Connection, LibUSBConnection).IsConnected Then
                    CType(_Connection, LibUSBConnection).Write(SendBuffer, 0, Len(TxCommand))
                    bytesRead = CType(_Connection, LibUSBConnection).Read(readBuffer, 0, bytesExpected)
                    '  --- extract data from response to proper variable ---
                    tmpResult = Encoding.ASCII.GetString(readBuffer, 0, bytesRead)
                    If Len(tmpResult) >= bytesExpected Then
                        ' The reply is found by locating the echoed command, so stray bytes before
                        ' the echo do not shift the answer.
                        Dim tmpStartPosition As Integer = tmpResult.IndexOf(TxCommand)
                        ' Adds one for the separator between the echo and the answer. With the
                        ' echo at position 0 the answer starts at position 7.
                        Dim tmpEndPosition As Integer = tmpStartPosition + TxCommand.Length + 1 'extra null character
                        If tmpEndPosition > 0 Then
                            ' Widens the slice to everything after the echo. A 9-character reply
                            ' "info 3" + separator + "4E" yields 9 − 7 = 2 characters, "4E".
                            bytesExpected = tmpResult.Length - tmpEndPosition
                        End If
                        returnResponse = tmpResult.Substring(tmpEndPosition, bytesExpected)
                    Else
                        returnResponse = ""
                    End If
                End If

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim s As String = ex.Message
            End Try
            Return returnResponse
        End Function

        ''' <summary>
        ''' USB hardware revision query. It sends "info 3" for a two-character answer through the
        ''' shared exchange and keeps the connection's previous open or closed state.
        ''' </summary>
        Private Function GetHardwareRev(ByVal myConnection As LibUSBConnection) As String
            Dim result As String = ""
            Dim DataBuffer(512) As Byte
            Dim TxBuffer() As Byte
            Dim TxCommand As String
            Dim bytesRead As Integer
            TxCommand = "info 3"
            TxBuffer = System.Text.Encoding.ASCII.GetBytes(TxCommand) 'conversion from string to byte
            ' True means the connection was open before the call. The call then leaves it open,
            ' because another part of the program is using it.
            Dim serverFlag = False
            Try
                If CType(_Connection, LibUSBConnection).IsConnected = False Then
                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    serverFlag = True
                End If
                ' The transport is chosen from _Connection inside SendCommandWithEcho, with a 200
                ' limit passed along.
                result = SendCommandWithEcho(TxCommand, 2, 200)
                ' Removes surrounding whitespace, then every null and carriage return, so only the
                ' revision characters are left for the hex comparisons.
                result = result.Trim
                result = result.Replace(vbNullChar, "")
                result = result.Replace(vbCr, "")
                If serverFlag Then
                Else
                    ' Closes only a connection that this call opened.
                    CType(_Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Return ""
            End Try
            Return result

        End Function

        ''' <summary>
        ''' Variant that writes and reads the USB connection directly instead of going through
        ''' SendCommandWithEcho. It reads up to 12 bytes and needs 9: the six-character echo, one
        ''' separator and two revision characters.
        ''' </summary>
        Private Function GetHardwareRev3(ByVal myConnection As LibUSBConnection) As String
            Dim result As String = ""
            Dim DataBuffer(512) As Byte
            Dim TxBuffer() As Byte
            Dim TxCommand As String
            Dim bytesRead As Integer
            TxCommand = "info 3"
            TxBuffer = System.Text.Encoding.ASCII.GetBytes(TxCommand) 'conversion from string to byte
            Dim serverFlag = False
            Try
                If CType(_Connection, LibUSBConnection).IsConnected = False Then
                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    serverFlag = True
                End If
                CType(_Connection, LibUSBConnection).Write(TxBuffer, 0, Len(TxCommand))
                bytesRead = CType(_Connection, LibUSBConnection).Read(DataBuffer, 0, 12)
                result = Encoding.ASCII.GetString(DataBuffer, 0, bytesRead)
                If Len(result) >= 9 Then
                    Try
                        Dim tmpStartPosition As Integer = result.IndexOf("info 3")
                        ' Takes the two characters after the echo and its separator. "info 3" +
                        ' separator + "4E" gives "4E".
                        result = result.Substring(tmpStartPosition + 7, 2)

                    Catch ex As Exception
                        logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        result = ""
                    End Try

                Else
                    result = ""
                End If
                If serverFlag Then
                Else
                    CType(_Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                result = ""
            End Try
            Return result

        End Function

        ''' <summary>
        ''' UDP hardware revision query. If the connection is closed, it first opens it on a fixed
        ''' port and tells the far end which local port to answer on, then sends "info 3" and parses
        ''' the reply.
        ''' </summary>
        Private Function GetHardwareRev(ByVal myConnection As UDPConnection) As String
            Dim result As String
            Dim DataBuffer(512) As Byte
            Dim TxBuffer() As Byte
            Dim TxCommand As String
            Dim bytesRead As Integer
            TxCommand = "info 3"
            TxBuffer = System.Text.Encoding.ASCII.GetBytes(TxCommand) 'conversion from string to byte
            Dim serverFlag = False
            Dim RemoteIpEndPoint As New IPEndPoint(IPAddress.Any, 0) 'set remote equal to any IP addressed, with any port
            Dim ReceiveBuffer(512) As Byte

            Try


                ' Only a closed connection gets the port setup. An open one is assumed to be
                ' already routed to this socket.
                If myConnection.IsConnected = False Then
                    serverFlag = False 'if it's not open, it's not a running server
                    myConnection.Port = 51235 'set port to the default Welrovan Pro+ sample streaming port
                    myConnection.Connect()
                    ' After connecting, the local endpoint holds the port the socket was actually
                    ' bound to. That port number is what the "port" command announces.
                    RemoteIpEndPoint = CType(myConnection._UDPSocket.Client.LocalEndPoint, Net.IPEndPoint) 'something is already listening on this port and we are just connected in parallel. Let's find out what our local port is so it can be sent to the listener
                    TxCommand = "port " + RemoteIpEndPoint.Port.ToString 'inform the listener to send data for this device to our port
                    TxBuffer = System.Text.Encoding.ASCII.GetBytes(TxCommand) 'conversion from string to byte
                    ' Sends "port N" so that later replies are addressed to this socket's local
                    ' port.
                    myConnection.Write(TxBuffer, 0, Len(TxCommand))  'send the command to the source address from which we last received data

                Else

                    serverFlag = True  'the connection is already open, we must be plugged into listener already
                End If
                ' Busy-waits up to 200 on a Stopwatch, polling Available. Setting timeout to 0
                ' ends the loop as soon as at least 9 bytes are waiting.
                Dim timeout As Integer = 200
                Dim stopwatch As New System.Diagnostics.Stopwatch
                stopwatch.Restart()
                ' Sends whatever TxBuffer holds. That is the port command again when this call
                ' opened the connection, or "info 3" when the connection was already open.
                CType(_Connection, UDPConnection).Write(TxBuffer, 0, Len(TxCommand))  'send the command to the source address from which we last received data
                While stopwatch.ElapsedMilliseconds < timeout
                    bytesRead = CType(_Connection, UDPConnection).Available
                    If bytesRead >= 9 Then
                        bytesRead = CType(_Connection, UDPConnection).Read(ReceiveBuffer, 0, bytesRead)
                        ' Decodes the whole receive buffer. The revision is later found from the
                        ' echo position, not from the byte count.
                        result = Encoding.ASCII.GetString(ReceiveBuffer)
                        timeout = 0
                    End If
                End While

                TxCommand = "info 3"
                TxBuffer = System.Text.Encoding.ASCII.GetBytes(TxCommand) 'conversion from string to byte

                myConnection.Write(TxBuffer, 0, Len(TxCommand))  'send the command to the source address from which we last received data

                ' Resets the limit, because the first wait may have set it to 0, so the "info 3"
                ' reply gets its own 200 wait.
                timeout = 200
                stopwatch.Restart()
                While stopwatch.ElapsedMilliseconds < timeout
                    bytesRead = CType(_Connection, UDPConnection).Available
                    If bytesRead >= 9 Then
                        bytesRead = CType(_Connection, UDPConnection).Read(ReceiveBuffer, 0, bytesRead)
                        result = Encoding.ASCII.GetString(ReceiveBuffer)
                        timeout = 0
                    End If
                End While
                ' Len of a string that was never assigned is 0, so when no reply arrives at all
                ' the result is "".
                If Len(result) >= 9 Then
                    Try
                        Dim tmpStartPosition As Integer = result.IndexOf("info 3")
                        ' Takes the two characters after the six-character echo and its separator,
                        ' e.g. "4E" from "info 3" + separator + "4E".
                        result = result.Substring(tmpStartPosition + 7, 2)

                    Catch ex As Exception
                        logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        result = ""
                    End Try

                Else
                    result = ""
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                ' On failure this returns an empty string.
                result = ""
            Finally
                ' Runs on success and on failure. It closes the connection only when this call
                ' opened it and it is still open.
                If serverFlag = False AndAlso myConnection.IsConnected Then
                    myConnection.Disconnect()
                End If
            End Try

            Return result

        End Function

        ''' <summary>
        ''' Variant of the UDP query. Its first wait polls _UDPListener instead of the connection,
        ''' an exception yields the exception message as the result, and the connection is never
        ''' closed here.
        ''' </summary>
        Private Function GetHardwareRev2(ByVal myConnection As UDPConnection) As String
            Dim result As String
            Dim DataBuffer(512) As Byte
            Dim TxBuffer() As Byte
            Dim TxCommand As String
            Dim bytesRead As Integer
            TxCommand = "info 3"
            TxBuffer = System.Text.Encoding.ASCII.GetBytes(TxCommand) 'conversion from string to byte
            Dim serverFlag = False
            Dim RemoteIpEndPoint As New IPEndPoint(IPAddress.Any, 0) 'set remote equal to any IP addressed, with any port
            Dim ReceiveBuffer(512) As Byte

            Try


                If myConnection.IsConnected = False Then
                    serverFlag = False 'if it's not open, it's not a running server
                    myConnection.Port = 51235 'set port to the default Welrovan Pro+ sample streaming port
                    myConnection.Connect()
                    RemoteIpEndPoint = CType(myConnection._UDPSocket.Client.LocalEndPoint, Net.IPEndPoint) 'something is already listening on this port and we are just connected in parallel. Let's find out what our local port is so it can be sent to the listener
                    TxCommand = "port " + RemoteIpEndPoint.Port.ToString 'inform the listener to send data for this device to our port
                    TxBuffer = System.Text.Encoding.ASCII.GetBytes(TxCommand) 'conversion from string to byte
                    myConnection.Write(TxBuffer, 0, Len(TxCommand))  'send the command to the source address from which we last received data

                Else

                    serverFlag = True  'the connection is already open, we must be plugged into listener already
                End If
                Dim timeout As Integer = 200
                Dim stopwatch As New System.Diagnostics.Stopwatch
                stopwatch.Restart()
                CType(_Connection, UDPConnection).Write(TxBuffer, 0, Len(TxCommand))  'send the command to the source address from which we last received data
                While stopwatch.ElapsedMilliseconds < timeout
                    ' Polls a different client from the Read below: the byte count comes from
                    ' _UDPListener, but the bytes are read from _Connection.
                    bytesRead = _UDPListener.Available
                    If bytesRead >= 9 Then
                        bytesRead = CType(_Connection, UDPConnection).Read(ReceiveBuffer, 0, bytesRead)
                        result = Encoding.ASCII.GetString(ReceiveBuffer)
                        timeout = 0
                    End If
                End While

                TxCommand = "info 3"
                TxBuffer = System.Text.Encoding.ASCII.GetBytes(TxCommand) 'conversion from string to byte

                myConnection.Write(TxBuffer, 0, Len(TxCommand))  'send the command to the source address from which we last received data

                ' timeout is not reset here. If the first wait got a reply, it is 0 and this wait
                ' is skipped; if the first wait ran out, this one waits another 200.
                stopwatch.Restart()
                While stopwatch.ElapsedMilliseconds < timeout
                    bytesRead = CType(_Connection, UDPConnection).Available
                    If bytesRead >= 9 Then
                        bytesRead = CType(_Connection, UDPConnection).Read(ReceiveBuffer, 0, bytesRead)
                        result = Encoding.ASCII.GetString(ReceiveBuffer)
                        timeout = 0
                    End If
                End While
                If Len(result) >= 9 Then
                    Try
                        Dim tmpStartPosition As Integer = result.IndexOf("info 3")
                        result = result.Substring(tmpStartPosition + 7, 2)

                    Catch ex As Exception
                        logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        result = ""
                    End Try

                Else
                    result = ""
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                ' Returns the exception text as the revision, so callers cannot tell a failure
                ' from a reply by emptiness.
                result = ex.Message
            End Try

            Return result

        End Function

        ''' <summary>
        ''' UDP firmware query: "info 2", two characters read as hex and divided by 100, and
        ''' formatted with two decimals in the current culture.
        ''' </summary>
        Private Function GetFirmwareRev(ByVal myConnection As UDPConnection) As String
            Dim result As String
            Dim DataBuffer(512) As Byte
            Dim TxBuffer() As Byte
            Dim TxCommand As String
            Dim bytesRead As Integer
            TxCommand = "info 2"
            TxBuffer = System.Text.Encoding.ASCII.GetBytes(TxCommand) 'conversion from string to byte
            Dim serverFlag = False
            Try
                ' Opens a closed UDP connection without the port setup that GetHardwareRev
                ' performs.
                If CType(_Connection, UDPConnection).IsConnected = False Then
                    CType(_Connection, UDPConnection).Connect()
                Else
                    serverFlag = True
                End If
                result = SendCommandWithEcho(TxCommand, 2, 200)
                result = result.Trim
                result = result.Replace(vbNullChar, "")
                result = result.Replace(vbCr, "")
                ' "8B" is 139, and 139 / 100 formats as "1.39". An empty reply makes Val("&H")
                ' return 0 and gives "0.00".
                result = (Val("&H" + result) / 100).ToString("F2")
                If serverFlag Then
                Else
                    ' Closes only a connection this call opened. The exception path returns before
                    ' this point.
                    CType(_Connection, UDPConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Return ""
            End Try
            Return result

        End Function

        ''' <summary>
        ''' Same exchange and decoding as the UDP overload, over USB, except that an empty or
        ''' "timeout" reply is returned unconverted instead of as "0.00".
        ''' </summary>
        Private Function GetFirmwareRev(ByVal myConnection As LibUSBConnection) As String
            Dim result As String
            Dim DataBuffer(512) As Byte
            Dim TxBuffer() As Byte
            Dim TxCommand As String
            Dim bytesRead As Integer
            TxCommand = "info 2"
            TxBuffer = System.Text.Encoding.ASCII.GetBytes(TxCommand) 'conversion from string to byte
            Dim serverFlag = False
            Try
                If CType(_Connection, LibUSBConnection).IsConnected = False Then
                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    serverFlag = True
                End If
                result = SendCommandWithEcho(TxCommand, 2, 200)
                result = result.Trim
                result = result.Replace(vbNullChar, "")
                result = result.Replace(vbCr, "")
                ' "8C" gives 140 / 100 = "1.40", which LocaltimeSupported accepts because 1.40 ≥
                ' 1.39.
                If result <> "" AndAlso result <> "timeout" Then result = (Val("&H" + result) / 100).ToString("F2")
                If serverFlag Then
                Else
                    CType(_Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Return ""
            End Try
            Return result

        End Function

        ''' <summary>
        ''' Reads the 16-character key with "info 4". The returned text is the trimmed answer that
        ''' SendCommandWithEcho produces, not cleaned any further here.
        ''' </summary>
        Private Function GetKey() As String
            Dim result As String
            Dim DataBuffer(512) As Byte
            Dim TxBuffer() As Byte
            Dim TxCommand As String
            Dim bytesRead As Integer
            TxCommand = "info 4"
            TxBuffer = System.Text.Encoding.ASCII.GetBytes(TxCommand) 'conversion from string to byte
            Dim serverFlag = False
            Try
                ' Only a USB connection is opened and later closed here. A UDP connection is used
                ' in whatever state it is in.
                If TypeOf _Connection Is LibUSBConnection Then

                    If CType(_Connection, LibUSBConnection).IsConnected = False Then
                        CType(_Connection, LibUSBConnection).Connect()
                    Else
                        serverFlag = True
                    End If
                End If

                ' Sixteen answer characters are expected after the echo, with a 200 limit.
                result = SendCommandWithEcho(TxCommand, 16, 200)

                If TypeOf _Connection Is LibUSBConnection Then

                    ' Closes the USB connection only when this call opened it.
                    If serverFlag Then
                    Else
                        CType(_Connection, LibUSBConnection).Disconnect()
                    End If
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Return ""
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Direct USB variant of the key query. It writes "info 4", reads into a local buffer and
        ''' slices the key out of the reply by its echo position.
        ''' </summary>
        Private Function GetKey1() As String
            Dim result As String
            Dim DataBuffer(512) As Byte
            Dim TxBuffer() As Byte
            Dim TxCommand As String
            Dim bytesRead As Integer
            TxCommand = "info 4"
            TxBuffer = System.Text.Encoding.ASCII.GetBytes(TxCommand) 'conversion from string to byte
            Dim serverFlag = False
            Try
                If Not CType(_Connection, LibUSBConnection).IsConnected Then
                    serverFlag = False
                    CType(_Connection, LibUSBConnection).Connect()
                Else
                    serverFlag = True
                End If
                CType(_Connection, LibUSBConnection).Write(TxBuffer, 0, Len(TxCommand))
                bytesRead = CType(_Connection, LibUSBConnection).Read(DataBuffer, 0, 5)
                result = Encoding.ASCII.GetString(DataBuffer, 0, bytesRead)
                If Len(result) >= 24 Then
                    Try
                        Dim tmpStartPosition As Integer = result.IndexOf("info 4")
                        ' Takes the 16 characters after the six-character echo and one separator,
                        ' so a full reply is at least 23 characters long.
                        result = result.Substring(tmpStartPosition + 7, 16)
                    Catch ex As Exception
                        logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        result = ""
                    End Try
                Else
                    result = ""
                End If
                If serverFlag Then
                Else
                    CType(_Connection, LibUSBConnection).Disconnect()
                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Return ""
            End Try
            Return result

        End Function

#End Region

#Region "IDevice Methods"

        ''' <summary>
        ''' Computes the interval as burst divider × decimation × averaging / 60 MHz. For example,
        ''' 375 × 160 × 1 = 60000 ticks gives 0.001 s.
        ''' </summary>
        Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval
            Dim SampleInterval As Double = 0.0
            Dim quotient As Double = 0.0

            Try

                ' Starting from a Double avoids Integer overflow. The largest settable product,
                ' 65535 × 512 × 32767 ≈ 1.1e12 ticks, is about 18325 s.
                quotient = _burstrateDivider
                quotient *= _decimationFactor '1 to 512
                quotient *= _averagingCounter
                quotient /= BASE_CLOCK_FREQUENCY '60 mhz is the clock frequency

                SampleInterval = quotient

                Return SampleInterval

            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim s As String = ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Searches burst, decimation and averaging dividers whose product comes closest to the
        ''' requested interval in clock ticks. It returns them through the ByRef arguments, along
        ''' with the interval they give, -5 above 1024 s, or -1 on an exception.
        ''' </summary>
        Private Function FindClosestInterval(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
            Dim closestInterval As Double = 0.0
            Dim testSrCounter As Long
            Dim testDec As Long
            Dim testDeca As Long
            Dim testInterval As Double
            Dim closestSrCounter As Long
            Dim closestDec As Long
            Dim closestDeca As Long
            Dim closestTestInterval As Double
            Dim closestIntervalError As Double
            Dim srCounterFrequency1 As Double
            ' Only analog channels count toward the per-burst rate check below. Every enabled
            ' channel counts toward enabledChannels.
            Dim analogChannelCounter As Integer = 0   'counts the number of analog channels that are currently active
            Dim testIntervalError As Double
            Dim samplingFrequency As Double
            Dim testFrequency As Double = 0.0
            Dim srCounterFrequency As Double = 0.0
            Dim samplingInterval As Double = 0.0
            Dim myInterval As Double = desiredInterval

            Dim myConstants As New Header.Constants
            Dim decaMin As Integer
            Dim decaLimit As Integer

            ' these variables check to see if sampling frequency is violating minimum storage resolution allowed
            Dim furtherTests As Boolean = False
            Dim srCounterMin As Integer = MIN_BURST_COUNTER
            ' Starts at 160000 and is replaced by 40000 when a frequency channel is enabled. Only
            ' that case uses it as a samples-per-second cap.
            Dim decaMax As Integer = 160000
            ' Cap on clock / burst × analog channel count, checked for each candidate.
            Dim srCounterMax As Integer = 160000 ' 160 kSa
            Dim enabledChannels As Double = 0


            Try

                '  --- find out how many analog channels are being sampled to determine the minimum possible sampling frequency
                For Each channel In _Channels
                    ' Walks the internal list, not a copy, and counts only channels whose Enabled
                    ' is True.
                    If channel.Enabled = True Then
                        If TypeOf channel Is IAnalogVoltage Then
                            analogChannelCounter += 1
                        End If
                        If TypeOf channel Is IFrequency Then
                            furtherTests = True
                            ' An enabled frequency channel raises the minimum burst divider from
                            ' 375 to 3000 and turns on the extra throughput checks.
                            srCounterMin = 3000
                            decaMax = MAX_DECA_VALUE
                        End If
                        ' Counts analog, digital, frequency and counter channels alike.
                        enabledChannels += 1
                    End If
                Next
                ' --- make sure sampleInterval isn't too small given the storage media restrictions
                If myHeader.FileStorageMode = FileStorageMode.Continuous Then
                    ' Continuous storage cannot go faster than 1 ms, so a request of 0.0001 s is
                    ' searched as 0.001 s.
                    If myInterval < 0.001 Then myInterval = 0.001
                End If
                If furtherTests = True Then
                    ' With a frequency channel, total samples/s may not exceed 40000. For example,
                    ' 2 channels at 0.00001 s would be 200000, so the target becomes 2 / 40000 =
                    ' 0.00005 s.
                    If decaMax < (1 / myInterval * enabledChannels) Then
                        myInterval = enabledChannels / decaMax
                    End If

                End If


                ' Find the closest values of deca, dec, and sr counter values using an optimization to look through all of the combinations
                samplingFrequency = myInterval * BASE_CLOCK_FREQUENCY
                ' The best-error seed is 61,440,000,000 ticks, which is 1024 s at 60 MHz. The same
                ' number is the ceiling: a longer target returns -5 without searching.
                closestIntervalError = 61440000000.0 ' gigahertz max value
                If samplingFrequency > closestIntervalError Then Return -5
                ' Tries each burst divider from the minimum up to 3000. Only the averaging
                ' candidates are limited per divider.
                For testSrCounter = srCounterMin To MAX_BURST_COUNTER ' Sr counter
                    ' The smallest averaging value that can keep decimation within 512. For 60000
                    ' ticks at burst 375, 60000 / (512 × 375) = 0.3125, which floors to 0 and is
                    ' raised to 1.
                    decaMin = CInt(Math.Floor(samplingFrequency / (MAX_DEC_VALUE * testSrCounter)))
                    If decaMin < 1 Then decaMin = 1
                    ' The largest averaging value that still leaves decimation ≥ 1. For 60000
                    ' ticks at burst 375 this is ceiling(160) = 160.
                    decaLimit = CInt(Math.Ceiling(samplingFrequency / (MIN_DEC_VALUE * testSrCounter)))
                    ' Skips burst values for which even the smallest averaging guess is already
                    ' above 40000.
                    If decaMin > MAX_DECA_VALUE Then Continue For
                    ' Only eleven averaging values per burst divider are tried, decaMin to decaMin
                    ' + 10, so the search is not exhaustive over averaging.
                    For testDeca = decaMin To decaMin + 10 ' Deca counter
                        If testDeca > MAX_DECA_VALUE Or testDeca > decaLimit Then Continue For
                        ' CLng rounds to the nearest integer, with halves going to the even
                        ' number. 60000 / (375 × 1) = 160 exactly.
                        testDec = CLng(samplingFrequency / (testSrCounter * testDeca)) ' Dec
                        If testDec > MAX_DEC_VALUE Then Continue For
                        If testDec < 1 Then Continue For ' minimum dec value is 1
                        srCounterFrequency1 = (BASE_CLOCK_FREQUENCY / (testDeca * testDec * testSrCounter)) * analogChannelCounter
                        samplingInterval = (testDeca * testDec * testSrCounter) / BASE_CLOCK_FREQUENCY
                        If myHeader.FileStorageMode = FileStorageMode.Continuous Then
                            ' In continuous mode, combinations faster than 1 ms are dropped even
                            ' when their error would be smallest.
                            If samplingInterval < 0.001 Then Continue For
                        End If
                        ' Burst rate times analog channel count must not exceed 160000. One
                        ' channel at burst 375 gives exactly 160000 and passes; eight channels
                        ' need burst ≥ 3000.
                        srCounterFrequency = BASE_CLOCK_FREQUENCY / testSrCounter * analogChannelCounter
                        testFrequency = (testSrCounter * testDec * testDeca) / BASE_CLOCK_FREQUENCY
                        If srCounterFrequency > srCounterMax Then Continue For
                        ' Despite its name, this holds the tick product, which is compared with
                        ' samplingFrequency, the target in ticks.
                        testInterval = testSrCounter * testDec * testDeca
                        '  --- for devices with counter enabled ---
                        If furtherTests = True Then
                            ' Total samples/s for all enabled channels. For example, 3 channels at
                            ' 60000 ticks give 3 × 60e6 / 60000 = 3000, under the 40000 cap.
                            testFrequency = (enabledChannels * BASE_CLOCK_FREQUENCY) / testInterval
                            If testFrequency > decaMax Then Continue For
                        End If

                        ' The error is measured in ticks, so the choice minimizes the absolute
                        ' difference in interval.
                        testIntervalError = Math.Abs(testInterval - samplingFrequency)  ' smallest error is best
                        If testIntervalError < closestIntervalError Then ' the current value has a smaller error than the best one so far
                            closestSrCounter = testSrCounter
                            closestDec = testDec
                            closestIntervalError = testIntervalError
                            closestTestInterval = testInterval
                            closestDeca = testDeca
                            ' Exit For leaves only the averaging loop. Later burst values cannot
                            ' replace an exact match, because only a strictly smaller error is
                            ' accepted.
                            If testIntervalError = 0 Then ' the best solution has been found
                                Exit For
                            End If
                        End If
                    Next
                Next

                ' If no candidate passed every check, all three outputs are 0 and the interval
                ' computed below is 0.
                srCounter = CInt(closestSrCounter)
                dec = CInt(closestDec)
                deca = CInt(closestDeca)

                closestInterval = (closestSrCounter * closestDec * closestDeca) / BASE_CLOCK_FREQUENCY

            Catch ex As Exception
                ' A failure inside the search reports -1 and leaves the ByRef outputs as the
                ' caller passed them.
                closestInterval = -1.0
                Dim s As String = ex.Message
            End Try
            Return closestInterval

        End Function

        ''' <summary>
        ''' Picks dividers for Interval (seconds) and applies them. Returns the achieved interval on
        ''' success. Returns -1 when the enabled channels would exceed 160000 samples/s at the
        ''' requested interval, or on an exception. Returns 0, after a message box and with the
        ''' dividers unchanged, when no dividers fit the interval or the chosen ones still exceed
        ''' that limit.
        ''' </summary>
        Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval
            Dim SampleInterval As Double = 0.0
            Dim sr As Long
            Dim dec As Long
            Dim deca As Long
            Dim quotient As Double
            Dim totalFrequency As Double
            Dim totalThroughput As Double = 0
            Dim myInterval As Double = Interval
            Dim samplingFrequencyFactor As Integer


            Try

                '  --- find out how many channels are being sampled to determine the maximum possible sampling frequency
                For Each channel In Me.Channels
                    If channel.Enabled = True Then
                        totalThroughput += 1
                    End If
                Next
                ' Checks the interval as requested, before any clamping in the search. With Double
                ' division, an interval of 0 with any channel enabled gives infinity and returns
                ' -1.
                If totalThroughput / Interval > MAX_THROUGHPUT Then
                    Return -1
                Else

                    '  --- find the closest sampling frequency to what was requested
                    quotient = FindClosestInterval(myInterval, sr, dec, deca)
                    ' Catches the search's 0 for no fit, -5 for over 1024 s and -1 for an
                    ' exception, all with the same message.
                    If quotient <= 0 Then
                        MsgBox("Sampling interval is outside the range of the device")
                        Return 0
                    End If
                    '  --- get the enabled channels
                    If totalThroughput > 0 Then
                        ' Total samples/s for the chosen dividers. For example, one channel with
                        ' 375 * 160 * 1 = 60000 ticks gives 60 MHz / 60000 = 1000. A search that
                        ' found nothing has already returned above, so the product is never 0.
                        totalFrequency = BASE_CLOCK_FREQUENCY * totalThroughput / (sr * dec * deca)
                    Else
                        ' The message is shown, totalFrequency stays 0 and passes the check below,
                        ' so the chosen dividers are still applied.
                        MsgBox("no channels enabled")
                    End If
                    ' --- assign the sampling, clk, dec
                    If totalFrequency <= MAX_THROUGHPUT Then
                        ' All three dividers are stored together, so the SampleInterval getter
                        ' afterwards returns exactly the interval the search found.
                        _burstrateDivider = CInt(sr)
                        _decimationFactor = CInt(dec)
                        _averagingCounter = CInt(deca)
                        SampleInterval = quotient
                        _sampleInterval = quotient
                        samplingFrequencyFactor = _decimationFactor * _averagingCounter
                    Else
                        MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
                    End If

                    Return SampleInterval

                End If
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' The bounds are fixed: 375 ticks / 60 MHz = 6.25 µs at the bottom, and 1024 s, the
        ''' search's -5 ceiling, at the top.
        ''' </summary>
        Private Function GetSampleIntervalRange() As Range(Of Double)
            Dim sampleIntervalRange As New Range(Of Double)

            Try
                sampleIntervalRange.Maximum = 1024.0
                sampleIntervalRange.Minimum = 0.00000625
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim s As String = ex.Message
            End Try
            Return sampleIntervalRange
        End Function
#End Region

#Region "IDI4108Channels"
        '  --- common functions shared by all channels ---


        Private Class DI4208AnalogIn

            Implements IChannel, IAnalogVoltage, IIn, ISensor, IWelrovanChannel

            ''' <summary>
            ''' Each analog channel keeps its own copy of the settings below. The device object only
            ''' reads them, through the channel interfaces.
            ''' </summary>
            Dim _number As Integer
            ''' <summary>
            ''' The full signed 16-bit span, from -32768 to 32767.
            ''' </summary>
            Dim _dataRange As New Range(Of Double)(-32768.0, 32767.0)
            Dim _enabled As Boolean = False
            Dim _oversamplingFactor As Double = 0.0
            Dim _oversamplingMethod As KeyValuePair(Of Integer, String)
            Dim _sampleRate As Double = 1.0
            Dim _supportedTypes As New List(Of System.Type)
            Dim _available As Boolean = True
            ''' <summary>
            ''' One object is updated in place by the InputRange getter and the gGainIndex setter,
            ''' so a held reference follows later range changes until Initialize replaces it.
            ''' </summary>
            Dim _inputRange As New Range(Of Double)(-100.0, 100.0)
            Dim _possibleInputRanges As New List(Of Range(Of Double))
            Dim _sensorInputRange As New Range(Of Double)(-100.0, 100.0)
            Dim _sensorOutputRange As New Range(Of Double)(-100.0, 100.0)
            Dim _sensorOutputUnits As String = "Volts"
            Dim _sensorInputUnits As String = "Volts"
            Dim _annotation As String = " "
            ''' <summary>
            ''' Each channel has its own dictionary. The default reporting method is the entry at
            ''' enumeration position 1.
            ''' </summary>
            Dim _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
            Dim _units As String = "Volts"
            Dim _m As Double = 1.0
            Dim _b As Double = 0.0
            Dim _changedFlag As Boolean = False

            '  --- welrovan variables ---
            Dim _windowSlope As Single = 1.0
            Dim _windowOffset As Single = 0
            ''' <summary>
            ''' The constructors and Initialize overwrite this with span / 16384.
            ''' </summary>
            Dim _euSlope As Double = 0.001220703125
            Dim _euOffset As Double = 0.0
            Dim _engineeringUnits As String = "Volts"
            Dim _physicalChannel As Integer = 1
            Dim _mvFullScaleIndex As Integer = 4
            Dim _gainIndex As Integer = 0
            Dim _acquisitionMode As Integer = 0
            Dim _thermocoupleIndex As Integer = 0
            Dim _inputRangeIndex As Integer = 0
            ''' <summary>
            ''' Paired by position with _possibleInputRanges: codes 0, 1, 2, 3, 10 and 4 go with
            ''' ±100, ±50, ±20, ±10, ±5 and ±2.
            ''' </summary>
            Dim _possibleGainIndexes As New List(Of Integer) From {0, 1, 2, 3, 10, 4}

            ''' <summary>
            ''' Builds six selectable ranges and derives the scaling from the ±100 default. Channel
            ''' number and physical channel are both the given number.
            ''' </summary>
            Public Sub New(ByVal number As Integer)
                _number = number
                _possibleInputRanges.Add(New Range(Of Double)(-100.0, 100.0))
                _possibleInputRanges.Add(New Range(Of Double)(-50.0, 50.0))
                _possibleInputRanges.Add(New Range(Of Double)(-20.0, 20.0))
                _possibleInputRanges.Add(New Range(Of Double)(-10.0, 10.0))
                _possibleInputRanges.Add(New Range(Of Double)(-5.0, 5.0))
                _possibleInputRanges.Add(New Range(Of Double)(-2.0, 2.0))
                _supportedTypes.Add(GetType(DI4208AnalogIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(-100.0, 100.0)
                _windowSlope = 1.0
                _windowOffset = 0
                ' For ±100, 200 / 16384 = 0.01220703125 per count. The offset (100 + −100) / 32768
                ' is 0 for any symmetric range.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Volts"
                _physicalChannel = number
                _mvFullScaleIndex = &H4
                _gainIndex = 0
                _acquisitionMode = DI4208AcquisitionMode.AnalogIn
                _thermocoupleIndex = 2

            End Sub

            ''' <summary>
            ''' _number is still 0 when Number is read here, so this constructor produces channel 0
            ''' with physical channel 0.
            ''' </summary>
            Public Sub New()
                _number = Number
                _possibleInputRanges.Add(New Range(Of Double)(-100.0, 100.0))
                _possibleInputRanges.Add(New Range(Of Double)(-50.0, 50.0))
                _possibleInputRanges.Add(New Range(Of Double)(-20.0, 20.0))
                _possibleInputRanges.Add(New Range(Of Double)(-10.0, 10.0))
                _possibleInputRanges.Add(New Range(Of Double)(-5.0, 5.0))
                _possibleInputRanges.Add(New Range(Of Double)(-2.0, 2.0))
                _supportedTypes.Add(GetType(DI4208AnalogIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(-100.0, 100.0)
                _windowSlope = 1.0
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Volts"
                _physicalChannel = Number
                _mvFullScaleIndex = &H4
                _gainIndex = 0
                _acquisitionMode = DI4208AcquisitionMode.AnalogIn
                _thermocoupleIndex = 2

            End Sub

            ''' <summary>
            ''' Restores the defaults, resets _inputRangeIndex to 0 and copies the ±100 range into
            ''' both sensor ranges, so InputRange also reads ±100 afterwards. Returns 0, or -1 with
            ''' a log entry on an exception.
            ''' </summary>
            Public Function Initialize() As Integer Implements IChannel.Initialize
                ' initialize this channel back to default values
                Dim result As Integer = 0
                Try
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRangeIndex = 0
                    _inputRange = New Range(Of Double)(-100.0, 100.0)
                    _windowSlope = 1.0
                    _windowOffset = 0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                    _engineeringUnits = "Volts"
                    ' Restores the physical channel from the channel number, which Initialize
                    ' never changes.
                    _physicalChannel = Number
                    _mvFullScaleIndex = &H4
                    _gainIndex = 0
                    _acquisitionMode = DI4208AcquisitionMode.AnalogIn
                    _thermocoupleIndex = 2
                    ' Copies ±100 into both sensor ranges field by field, so neither shares an
                    ' object with _inputRange.
                    _sensorInputRange.Maximum = _inputRange.Maximum
                    _sensorInputRange.Minimum = _inputRange.Minimum
                    _sensorOutputRange.Maximum = _inputRange.Maximum
                    _sensorOutputRange.Minimum = _inputRange.Minimum
                Catch ex As Exception
                    result = -1
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return result
            End Function

            ReadOnly Property DataRange As Range(Of Double) Implements IChannel.DataRange
                Get
                    Return _dataRange
                End Get
            End Property


            Public Property Enabled As Boolean Implements IChannel.Enabled
                'will enable or disable the selected channel(s)
                Get
                    Return _enabled
                End Get
                Set(ByVal value As Boolean)
                    _enabled = value
                End Set
            End Property


            ReadOnly Property Number As Integer Implements IChannel.Number
                Get
                    Return _number
                End Get
            End Property

            Public Property OversamplingFactor As Double Implements IChannel.OversamplingFactor
                Get
                    Return _oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    _oversamplingFactor = value
                End Set
            End Property

            Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = value
                End Set
            End Property

            Property Annotation As String Implements IChannel.Annotation
                Get
                    Return _annotation
                End Get
                Set(ByVal value As String)
                    _annotation = value
                End Set
            End Property

            Property Units As String Implements IChannel.Units
                Get
                    Return _units
                End Get
                Set(ByVal value As String)
                    ' Keeps at most five characters, counted with the LINQ Count over the string's
                    ' characters. A null value throws.
                    If value.Count > 5 Then

                        Dim newValue As String = value.Substring(0, 5)
                        _units = newValue

                    Else
                        _units = value

                    End If
                End Set
            End Property

            ReadOnly Property SupportedTypes As List(Of System.Type) Implements IChannel.SupportedTypes
                Get
                    Dim types As New List(Of System.Type)(_supportedTypes)
                    Return types
                End Get
            End Property

            ''' <summary>
            ''' Reports availability as -1 for yes and 0 for no, the integer form of True and False
            ''' in this language.
            ''' </summary>
            ReadOnly Property Available As Integer Implements IIn.Available
                Get
                    If _available Then
                        Return -1
                    Else
                        Return 0
                    End If
                End Get
            End Property


            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                Get
                    Return _inputRangeIndex
                End Get
                Set(ByVal value As Integer)
                    ' Accepts 0 through 5 for the six ranges and leaves the index unchanged
                    ' otherwise.
                    If value >= 0 And value < Me.PossibleInputRanges.Count Then
                        '  --- valid value passed in ---
                        _inputRangeIndex = value
                    End If
                End Set
            End Property

            Property InputRange As Range(Of Double) Implements IIn.InputRange
                Get
                    ' Each read copies the selected range into _inputRange, so the index is what
                    ' decides the range; the setter below ignores its value.
                    _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
                    _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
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


            ''' <summary>
            ''' Copies the bounds into the existing object, so later changes to the caller's range
            ''' do not affect the channel.
            ''' </summary>
            Property SensorInputRange As Range(Of Double) Implements ISensor.SensorInputRange
                Get

                    Return _sensorInputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _sensorInputRange.Maximum = value.Maximum
                    _sensorInputRange.Minimum = value.Minimum
                End Set
            End Property

            Property SensorOutputRange As Range(Of Double) Implements ISensor.SensorOutputRange
                Get
                    Return _sensorOutputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _sensorOutputRange.Maximum = value.Maximum
                    _sensorOutputRange.Minimum = value.Minimum
                End Set
            End Property


            Property SensorOutputUnits As String Implements ISensor.SensorOutputUnits
                Get
                    Return _sensorOutputUnits
                End Get
                Set(ByVal value As String)
                    _sensorOutputUnits = value
                End Set
            End Property

            Public Property SensorUnits As String Implements ISensor.SensorUnits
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
                Set(ByVal value As Double)
                    _m = value
                End Set
            End Property

            Public Property b As Double Implements ISensor.b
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
                Set(ByVal value As Boolean)
                    _changedFlag = value
                End Set
            End Property

            Public Property acquisitionMode As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return _acquisitionMode
                End Get
                Set(ByVal value As Byte)
                    ' Masks to the low byte before storing in the Integer field.
                    _acquisitionMode = value And &HFF
                End Set
            End Property

            Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    ' Reports the gain code paired with the current range index, e.g. index 4 (±5)
                    ' reports 10.
                    Return _possibleGainIndexes(_inputRangeIndex)
                End Get
                Set(ByVal value As Byte)
                    ' --- mosT of the DI-4008 family is backwards compatible
                    ' --- with the DI-149, this is part of the legacy supported
                    ' --- devices. The gGainIndex legacy values 
                    ' --- for are listed below:
                    ' ---------------------------------------
                    ' --- DI4008 gain index values
                    ' --- 0=+-100mV, 1=+-50mV, 2=+-20mV, 3=+-10mV, 10=+-5mV, 4=+2mV(2.21mV available)
                    ' ---------------------------------------
                    Dim x As Integer
                    ' The mask has no effect on a Byte. The loop then looks for the code's
                    ' position, e.g. code 10 is found at position 4, which selects the ±5 range.
                    _gainIndex = value And &HFFFF
                    For x = 0 To _possibleGainIndexes.Count - 1
                        If _gainIndex = _possibleGainIndexes(x) Then
                            Exit For
                        End If
                    Next
                    ' A code missing from the list leaves x at 6, one past the end, and falls back
                    ' to index 0, the ±100 range.
                    If x >= _possibleGainIndexes.Count Then x = 0
                    _inputRangeIndex = x
                    ' Copies the selected bounds so that _inputRange matches the new index even
                    ' before the next InputRange read.
                    _inputRange.Minimum = PossibleInputRanges.Item(_inputRangeIndex).Minimum
                    _inputRange.Maximum = PossibleInputRanges.Item(_inputRangeIndex).Maximum
                End Set
            End Property

            Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(ByVal value As String)
                    ' Always stores exactly five characters: "mV" becomes "mV   ", an empty string
                    ' becomes five spaces, and "Volts!" is cut to "Volts". A null value throws.
                    If value.Length > 5 Then
                        _engineeringUnits = value.Substring(0, 5)
                    ElseIf value.Length < 1 Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = value & Space(5 - (value.Length))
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
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal value As Byte)
                    _mvFullScaleIndex = value And &HFF
                End Set
            End Property

            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal value As Byte)
                    _physicalChannel = value And &HFF
                End Set
            End Property

            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal value As Byte)
                    _thermocoupleIndex = value And &HFF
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
            ''' This channel always reports the new-range form and the legacy gain form. Writes to
            ''' the three fixed flags here are ignored.
            ''' </summary>
            Public Property useNewRangeFlag() As Boolean Implements IWelrovanChannel.useNewRangeFlag
                Get
                    Return True
                End Get
                Set(ByVal value As Boolean)
                End Set
            End Property

            Public Property useNewGainFlag() As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)
                End Set
            End Property

            Public Property unipolarFlag() As Boolean Implements IAnalogVoltage.unipolarFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)
                End Set
            End Property

        End Class

        Private Class DI4208DigitalIn

            Implements IChannel, IDigital, IIn, IWelrovanChannel

            ''' <summary>
            ''' The digital channel gets number 8 from the device constructors.
            ''' </summary>
            Dim _number As Integer
            Dim _priberoRange As New Range(Of Double)(-32768.0, 32767.0)
            Dim _enabled As Boolean = False
            Dim _oversamplingFactor As Double = 0.0
            Dim _oversamplingMethod As KeyValuePair(Of Integer, String)
            Dim _sampleRate As Double = 1.0
            Dim _supportedTypes As New List(Of System.Type)
            Dim _available As Boolean = True
            ''' <summary>
            ''' The only range is −128 to 128, so the scaling works out to 256 / 16384 = 0.015625
            ''' per count with offset 0.
            ''' </summary>
            Dim _inputRange As New Range(Of Double)(-128.0, 128.0)
            Dim _possibleInputRanges As New List(Of Range(Of Double))
            Dim _iODirection As Integer = DI4208DigitalDirections.Input
            Dim _annotation As String = " "
            Dim _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
            Dim _units As String = "LSB  "
            ''' <summary>
            ''' Port range 0 to 6, the same span as the device's digital channel range.
            ''' </summary>
            Dim _ports As New Range(Of Integer)(0, 6)
            Dim _changedFlag As Boolean = False

            '  --- welrovan variables ---
            Dim _windowSlope As Single = 1.0
            Dim _windowOffset As Single = 0
            Dim _euSlope As Double = 0.001220703125
            Dim _euOffset As Double = 0.0
            Dim _engineeringUnits As String = "LSB  "
            Dim _physicalChannel As Integer = 9
            Dim _mvFullScaleIndex As Integer = 0
            Dim _gainIndex As Integer = 0
            Dim _acquisitionMode As Integer = &H28
            Dim _thermocoupleIndex As Integer = 0

            ''' <summary>
            ''' Builds the single range and derives the scaling from it, as the analog channel does.
            ''' </summary>
            Public Sub New(ByVal number As Integer)
                _number = number
                _possibleInputRanges.Add(New Range(Of Double)(-128.0, 128.0))
                _supportedTypes.Add(GetType(DI4208DigitalIn))
                _iODirection = DI4208DigitalDirections.Input
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "LSB  "
                _physicalChannel = number
                _mvFullScaleIndex = &H0
                _gainIndex = 0
                _acquisitionMode = DI4208AcquisitionMode.dio
                _thermocoupleIndex = 0
            End Sub

            ''' <summary>
            ''' Does not assign _number, so the channel number and the physical channel taken from
            ''' Number are both 0.
            ''' </summary>
            Public Sub New()
                _possibleInputRanges.Add(New Range(Of Double)(-128.0, 128.0))
                _supportedTypes.Add(GetType(DI4208DigitalIn))
                _iODirection = DI4208DigitalDirections.Input
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "LSB  "
                _physicalChannel = Number
                _mvFullScaleIndex = &H0
                _gainIndex = 0
                _acquisitionMode = DI4208AcquisitionMode.dio
                _thermocoupleIndex = 0
            End Sub

            Public Function Initialize() As Integer Implements IChannel.Initialize
                ' initialize this channel back to default values
                Dim result As Integer = 0
                Try

                    _iODirection = DI4208DigitalDirections.Input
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
                    _mvFullScaleIndex = &H0
                    _gainIndex = 0
                    _acquisitionMode = DI4208AcquisitionMode.dio
                    _thermocoupleIndex = 0
                Catch ex As Exception
                    result = -1
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return result
            End Function

            ReadOnly Property DataRange As Range(Of Double) Implements IChannel.DataRange
                Get
                    Return _priberoRange
                End Get
            End Property


            Public Property Enabled As Boolean Implements IChannel.Enabled
                'will enable or disable the selected channel(s)
                Get
                    Return _enabled
                End Get
                Set(ByVal value As Boolean)
                    _enabled = value
                End Set
            End Property

            ReadOnly Property Number As Integer Implements IChannel.Number
                Get
                    Return _number
                End Get
            End Property

            Public Property OversamplingFactor As Double Implements IChannel.OversamplingFactor
                Get
                    Return _oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    _oversamplingFactor = value
                End Set
            End Property

            Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = value
                End Set
            End Property

            Property Annotation As String Implements IChannel.Annotation
                Get
                    Return _annotation
                End Get

                Set(ByVal value As String)
                    _annotation = value
                End Set
            End Property

            ''' <summary>
            ''' Writes are ignored; units stay "LSB  ".
            ''' </summary>
            Property Units As String Implements IChannel.Units
                Get
                    Return _units
                End Get
                Set(ByVal value As String)

                End Set

            End Property

            ReadOnly Property SupportedTypes As List(Of System.Type) Implements IChannel.SupportedTypes
                Get
                    Dim types As New List(Of System.Type)(_supportedTypes)
                    Return types
                End Get

            End Property

            Property Direction As Integer Implements IDigital.Direction
                Get
                    Return _iODirection
                End Get
                Set(ByVal value As Integer)
                    _iODirection = value
                End Set
            End Property

            ReadOnly Property Available As Integer Implements IIn.Available
                Get
                    If _available Then
                        Return -1
                    Else
                        Return 0
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Copies the bounds into the stored object rather than keeping the caller's range.
            ''' </summary>
            Property InputRange As Range(Of Double) Implements IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _inputRange.Maximum = value.Maximum
                    _inputRange.Minimum = value.Minimum
                End Set
            End Property

            Property Ports As Range(Of Integer) Implements IDigital.Ports
                Get
                    Return _ports
                End Get
                Set(ByVal value As Range(Of Integer))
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
            ' DI-4208 specific code
            Public Property changedFlag As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return _changedFlag
                End Get
                Set(ByVal value As Boolean)
                    _changedFlag = value
                End Set
            End Property

            ''' <summary>
            ''' The digital acquisition mode is fixed. Writes are ignored.
            ''' </summary>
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
                    ' Stores any code as given. Unlike the analog channel, no range is selected
                    ' from it.
                    _gainIndex = value And &HFFFF
                End Set
            End Property

            ''' <summary>
            ''' Only one range exists, so the index is always 0 and writes are ignored.
            ''' </summary>
            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                Get
                    Return 0
                End Get
                Set(ByVal value As Integer)
                End Set
            End Property

            Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(ByVal value As String)
                    If value.Length > 5 Then
                        _engineeringUnits = value.Substring(0, 5)
                    ElseIf value.Length < 1 Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = value & Space(5 - (value.Length))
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
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal value As Byte)
                    _mvFullScaleIndex = value And &HFF
                End Set
            End Property

            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal value As Byte)
                    _physicalChannel = value And &HFF
                End Set
            End Property

            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal value As Byte)
                    _thermocoupleIndex = value And &HFF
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

            Public Property useNewRangeFlag() As Boolean Implements IWelrovanChannel.useNewRangeFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)
                End Set
            End Property

            Public Property useNewGainFlag() As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)
                End Set
            End Property

        End Class

        Private Class DI4208CounterIn

            Implements IChannel, IDigital, IIn, ICounter, IWelrovanChannel

            Dim _number As Integer
            ''' <summary>
            ''' The counter channel gets number 10 from the device constructors, and reports a
            ''' signed 16-bit data range.
            ''' </summary>
            Dim _dataRange As New Range(Of Double)(-32768, 32767)
            Dim _enabled As Boolean = False
            Dim _oversamplingFactor As Double = 0.0
            Dim _oversamplingMethod As KeyValuePair(Of Integer, String)
            Dim _sampleRate As Double = 1.0
            Dim _supportedTypes As New List(Of System.Type)
            Dim _available As Boolean = True
            ''' <summary>
            ''' For 0 to 65536 the scaling is 65536 / 16384 = 4 per count, and the offset is 65536 /
            ''' 32768 = 2.
            ''' </summary>
            Dim _inputRange As New Range(Of Double)(0.0, 65536.0)
            Dim _possibleInputRanges As New List(Of Range(Of Double))
            Dim _iODirection As Integer
            Dim _annotation As String = " "
            Dim _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
            Dim _units As String = "Cnts"
            ''' <summary>
            ''' Port range fixed at 3..3. Unlike Direction, the setter below replaces it.
            ''' </summary>
            Dim _ports As New Range(Of Integer)(3, 3)
            Dim _changedFlag As Boolean = False

            '  --- welrovan variables ---
            Dim _windowSlope As Single = 1.0
            Dim _windowOffset As Single = 0
            Dim _euSlope As Double = 0.001220703125
            Dim _euOffset As Double = 0.0
            Dim _engineeringUnits As String = "Cnts"
            Dim _physicalChannel As Integer = 1
            Dim _mvFullScaleIndex As Integer = 0
            ''' <summary>
            ''' The gain code is fixed to the counter-enable value, and the gGainIndex setter
            ''' ignores writes.
            ''' </summary>
            Dim _gainIndex As Integer = DI4208GainIndex._FrequencyCounterEnable
            Dim _acquisitionMode As Integer = DI4208AcquisitionMode.CounterOn
            Dim _thermocoupleIndex As Integer = 0

            Public Sub New(ByVal number As Integer)
                _number = number
                _possibleInputRanges.Add(New Range(Of Double)(0.0, 65536.0))
                _supportedTypes.Add(GetType(DI4208CounterIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _iODirection = DI4208DigitalDirections.Input
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1
                _windowOffset = 0
                ' Gives slope 4 and offset 2 for the 0..65536 range. Initialize repeats the same
                ' arithmetic.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Cnts"
                _physicalChannel = number
                _mvFullScaleIndex = &H0
                _gainIndex = DI4208GainIndex._FrequencyCounterEnable
                _acquisitionMode = DI4208AcquisitionMode.CounterOn
                _thermocoupleIndex = 0
            End Sub

            Public Sub New()
                _possibleInputRanges.Add(New Range(Of Double)(0.0, 65536.0))
                _supportedTypes.Add(GetType(DI4208CounterIn))
                _iODirection = DI4208DigitalDirections.Input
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
                _mvFullScaleIndex = &H0
                _gainIndex = DI4208GainIndex._FrequencyCounterEnable
                _acquisitionMode = DI4208AcquisitionMode.CounterOn
                _thermocoupleIndex = 0
            End Sub

            Public Function Initialize() As Integer Implements IChannel.Initialize
                ' initialize this channel back to default values
                Dim result As Integer = 0
                Try
                    _iODirection = DI4208DigitalDirections.Input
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
                    _mvFullScaleIndex = &H0
                    _gainIndex = DI4208GainIndex._FrequencyCounterEnable
                    _acquisitionMode = DI4208AcquisitionMode.CounterOn
                    _thermocoupleIndex = 0
                Catch ex As Exception
                    result = -1
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return result
            End Function

            ReadOnly Property DataRange As Range(Of Double) Implements IChannel.DataRange
                Get
                    Return _dataRange
                End Get
            End Property


            Property Enabled As Boolean Implements IChannel.Enabled
                'will enable or disable the selected channel(s)
                Get
                    Return _enabled
                End Get
                Set(ByVal value As Boolean)
                    _enabled = value
                End Set
            End Property

            ReadOnly Property Number As Integer Implements IChannel.Number
                Get
                    Return _number
                End Get
            End Property

            Property OversamplingFactor As Double Implements IChannel.OversamplingFactor
                Get
                    Return _oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    _oversamplingFactor = value
                End Set
            End Property

            Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = value
                End Set
            End Property


            Property Annotation As String Implements IChannel.Annotation
                Get
                    Return _annotation
                End Get

                Set(ByVal value As String)
                    _annotation = value
                End Set
            End Property

            Property Units As String Implements IChannel.Units
                Get
                    Return _units
                End Get
                Set(ByVal value As String)

                End Set
            End Property

            ReadOnly Property SupportedTypes As List(Of System.Type) Implements IChannel.SupportedTypes
                Get
                    Dim types As New List(Of System.Type)(_supportedTypes)
                    Return types
                End Get

            End Property

            ''' <summary>
            ''' Direction is fixed to input. Writes are ignored.
            ''' </summary>
            Property Direction As Integer Implements IDigital.Direction
                Get
                    Return _iODirection
                End Get
                Set(ByVal value As Integer)
                End Set
            End Property

            ReadOnly Property Available As Integer Implements IIn.Available
                Get
                    If _available Then
                        Return -1
                    Else
                        Return 0
                    End If
                End Get
            End Property

            ''' <summary>
            ''' The range is fixed at 0..65536. Writes are ignored.
            ''' </summary>
            Property InputRange As Range(Of Double) Implements IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                End Set
            End Property

            Property Ports As Range(Of Integer) Implements IDigital.Ports
                Get
                    Return _ports
                End Get
                Set(ByVal value As Range(Of Integer))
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

            Sub Reset() Implements ICounter.Reset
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
            ''' One range only, so the index is always 0 and writes are ignored.
            ''' </summary>
            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                Get
                    Return 0
                End Get
                Set(ByVal value As Integer)
                End Set
            End Property
            Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(ByVal value As String)
                    If value.Length > 5 Then
                        _engineeringUnits = value.Substring(0, 5)
                    ElseIf value.Length < 1 Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = value & Space(5 - (value.Length))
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
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal value As Byte)
                    _mvFullScaleIndex = value And &HFF
                End Set
            End Property

            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal value As Byte)
                    _physicalChannel = value And &HFF
                End Set
            End Property

            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal value As Byte)
                    _thermocoupleIndex = value And &HFF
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

            Public Property useNewRangeFlag() As Boolean Implements IWelrovanChannel.useNewRangeFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)
                End Set
            End Property

            Public Property useNewGainFlag() As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)
                End Set
            End Property

        End Class

        Private Class DI4208FrequencyIn

            Implements IChannel, IIn, IFrequency, IDigital, IWelrovanChannel
            ''' <summary>
            ''' The frequency channel gets number 9 and sits at device list index 9. Enabling it
            ''' changes MaxThroughput and the interval search.
            ''' </summary>
            Dim _number As Integer
            Dim _dataRange As New Range(Of Double)(-32768.0, 32767.0)
            Dim _enabled As Boolean = False
            Dim _oversamplingFactor As Double = 0.0
            Dim _oversamplingMethod As KeyValuePair(Of Integer, String)
            Dim _sampleRate As Double = 1.0
            Dim _supportedTypes As New List(Of System.Type)
            Dim _available As Boolean = True
            Dim _inputRange As New Range(Of Double)(0.0, 65536.0)
            Dim _iODirection As Integer
            ''' <summary>
            ''' Starting rate in Hz. The Rate setter must be given a key of _frequencyIndex.
            ''' </summary>
            Dim _rate As Double = 10000
            Dim _possibleFrequencyRanges As New List(Of Range(Of Double))
            Dim _annotation As String = " "
            Dim _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
            ''' <summary>
            ''' Maps a rate in Hz to a gain code, e.g. 1000 gives 6. Only the Rate setter uses it.
            ''' </summary>
            Dim _frequencyIndex As New Dictionary(Of Integer, Integer) From {{50000, 1}, {20000, 2}, {10000, 3}, {5000, 4}, {2000, 5}, _
                                                                             {1000, 6}, {500, 7}, {200, 8}, {100, 9}, {50, 10}, {20, 11}, {10, 12}}
            Dim _units As String = "Hz"
            ''' <summary>
            ''' Port range fixed at 2..2, and replaceable through Ports.
            ''' </summary>
            Dim _ports As New Range(Of Integer)(2, 2)

            Dim _changedFlag As Boolean = False

            '  --- welrovan variables ---
            Dim _windowSlope As Single = 1.0
            Dim _windowOffset As Single = 0
            Dim _euSlope As Double = 0.001220703125
            Dim _euOffset As Double = 0.0
            Dim _engineeringUnits As String = "Hz"
            Dim _physicalChannel As Integer = 1
            Dim _mvFullScaleIndex As Integer = 0
            ''' <summary>
            ''' Starting gain code that matches the 0..10000 default range, the first entry in
            ''' _possibleGainIndexes.
            ''' </summary>
            Dim _gainIndex As Integer = DI4208GainIndex._10000
            Dim _acquisitionMode As Integer = DI4208AcquisitionMode.FrequencyOn
            Dim _thermocoupleIndex As Integer = 0
            ''' <summary>
            ''' The only one of the three flags that stores a value. The other two always report
            ''' False.
            ''' </summary>
            Private _newGainFlag As Boolean = False
            '  --- welrovan constants  ---
            Dim myConstants As New Header.Constants
            Dim _baseFrequency As Double = 100000
            Dim _inputRangeIndex As Integer = 0
            ''' <summary>
            ''' Paired by position with _possibleFrequencyRanges: ten codes for ten ranges, from
            ''' 0..10000 at position 0 to 0..10 at position 9.
            ''' </summary>
            Dim _possibleGainIndexes As New List(Of Integer) From {DI4208GainIndex._10000, DI4208GainIndex._5000, DI4208GainIndex._2000, DI4208GainIndex._1000, _
                                                                   DI4208GainIndex._500, DI4208GainIndex._200, DI4208GainIndex._100, DI4208GainIndex._50, _
                                                                   DI4208GainIndex._20, DI4208GainIndex._10}

            ''' <summary>
            ''' Builds the ten frequency ranges, highest first, so position 0 is the 0..10000
            ''' default that gGainIndex falls back to.
            ''' </summary>
            Public Sub New(ByVal number As Integer)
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
                _supportedTypes.Add(GetType(DI4208FrequencyIn))
                _iODirection = DI4208DigitalDirections.Input
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(0.0, 10000.0)
                _windowSlope = 1
                _windowOffset = 0
                ' For 0 to 10000 the scaling is 10000 / 16384 = 0.6103515625 per count and the
                ' offset is 10000 / 32768 = 0.30517578125.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Hz"
                _physicalChannel = number
                _mvFullScaleIndex = &H0
                _gainIndex = DI4208GainIndex._10000
                _acquisitionMode = DI4208AcquisitionMode.FrequencyOn
                _thermocoupleIndex = 0
            End Sub

            ''' <summary>
            ''' Leaves _number at 0, so Number and physicalChannel are 0 for channels built this
            ''' way.
            ''' </summary>
            Public Sub New()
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
                _supportedTypes.Add(GetType(DI4208FrequencyIn))
                _iODirection = DI4208DigitalDirections.Input
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(0.0, 10000.0)
                _windowSlope = 1
                _windowOffset = 0
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Hz"
                _physicalChannel = Number
                _mvFullScaleIndex = &H0
                _gainIndex = DI4208GainIndex._10000
                _acquisitionMode = DI4208AcquisitionMode.FrequencyOn
                _thermocoupleIndex = 0
            End Sub

            Public Function Initialize() As Integer Implements IChannel.Initialize
                ' initialize this channel back to default values
                Dim result As Integer = 0
                Try
                    _iODirection = DI4208DigitalDirections.Input
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    ' Replaces _inputRange with a new 0..10000 object and leaves _inputRangeIndex
                    ' and _rate as they were.
                    _inputRange = New Range(Of Double)(0.0, 10000.0)
                    _windowSlope = 1
                    _windowOffset = 0
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                    _engineeringUnits = "Hz"
                    _physicalChannel = Number
                    _mvFullScaleIndex = &H0
                    _gainIndex = DI4208GainIndex._10000
                    _acquisitionMode = DI4208AcquisitionMode.FrequencyOn
                    _thermocoupleIndex = 0
                Catch ex As Exception
                    result = -1
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return result
            End Function

            ReadOnly Property DataRange As Range(Of Double) Implements IChannel.DataRange
                Get
                    Return _dataRange
                End Get
            End Property


            Property Enabled As Boolean Implements IChannel.Enabled
                'will enable or disable the selected channel(s)
                Get
                    Return _enabled
                End Get
                Set(ByVal value As Boolean)
                    _enabled = value
                End Set
            End Property

            ReadOnly Property Number As Integer Implements IChannel.Number
                Get
                    Return _number
                End Get
            End Property

            Property OversamplingFactor As Double Implements IChannel.OversamplingFactor
                Get
                    Return _oversamplingFactor
                End Get
                Set(ByVal value As Double)
                    _oversamplingFactor = value
                End Set
            End Property

            Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = value
                End Set
            End Property

            Property Annotation As String Implements IChannel.Annotation
                Get
                    Return _annotation
                End Get

                Set(ByVal value As String)
                    _annotation = value
                End Set


            End Property

            Property Units As String Implements IChannel.Units
                Get
                    Return _units
                End Get

                Set(ByVal value As String)

                End Set

            End Property

            ReadOnly Property SupportedTypes As List(Of System.Type) Implements IChannel.SupportedTypes
                Get
                    Dim types As New List(Of System.Type)(_supportedTypes)
                    Return types
                End Get

            End Property

            ''' <summary>
            ''' Direction is fixed to input. Writes are ignored.
            ''' </summary>
            Property Direction As Integer Implements IDigital.Direction
                Get
                    Return _iODirection
                End Get
                Set(ByVal value As Integer)
                End Set
            End Property


            ReadOnly Property Available As Integer Implements IIn.Available
                Get
                    If _available Then
                        Return -1
                    Else
                        Return 0
                    End If
                End Get
            End Property

            ''' <summary>
            ''' Copies the bounds into the stored object without touching _inputRangeIndex.
            ''' </summary>
            Property InputRange As Range(Of Double) Implements IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _inputRange.Maximum = value.Maximum
                    _inputRange.Minimum = value.Minimum
                End Set
            End Property

            Property Ports As Range(Of Integer) Implements IDigital.Ports
                Get
                    Return _ports
                End Get

                Set(ByVal value As Range(Of Integer))
                    _ports = value
                End Set
            End Property

            ' DI-4208 specific code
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

            ''' <summary>
            ''' _rate is stored before the lookup, so a rate that is not a key (e.g. 750) keeps 750
            ''' but throws KeyNotFoundException and leaves _gainIndex unchanged.
            ''' </summary>
            Public Property Rate As Double Implements IFrequency.Rate
                Get
                    Return _rate
                End Get
                Set(ByVal value As Double)
                    _rate = value
                    ' CInt rounds before the lookup, so 999.6 becomes 1000 and maps to code 6. The
                    ' gGainIndex getter does not read the stored _gainIndex.
                    _gainIndex = _frequencyIndex(CInt(_rate))
                End Set

            End Property

            Public ReadOnly Property SupportedFrequencyRanges() As List(Of Range(Of Double)) Implements IFrequency.SupportedFrequencyRanges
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
                    Return _acquisitionMode
                End Get
                Set(ByVal value As Byte)

                End Set

            End Property

            Public Property gGainIndex As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    ' Reports the code at the current range index, e.g. index 3 (0..1000) reports
                    ' the _1000 code.
                    Return _possibleGainIndexes(_inputRangeIndex)
                End Get
                Set(ByVal value As Byte)
                    Dim gainFound As Boolean = False
                    ' --- mosT of the DI-4008 family is backwards compatible
                    ' --- with the DI-149, this is part of the legacy supported
                    ' --- devices. The gGainIndex legacy values 
                    ' --- for are listed below:
                    ' ---------------------------------------
                    ' --- DI4008 gain index values
                    ' --- 0=+-100mV, 1=+-50mV, 2=+-20mV, 3=+-10mV, 10=+-5mV, 4=+2mV(2.21mV available)
                    ' ---------------------------------------
                    Dim x As Integer
                    ' Searches for the code in the paired list. A code that is not in the list
                    ' selects position 0, the 0..10000 range.
                    _gainIndex = value And &HFFFF
                    For x = 0 To _possibleGainIndexes.Count - 1
                        If _gainIndex = _possibleGainIndexes(x) Then
                            gainFound = True
                            Exit For
                        End If
                    Next
                    If gainFound Then
                        _inputRangeIndex = x
                    Else
                        _inputRangeIndex = 0
                    End If
                    ' Copies the selected bounds into _inputRange, which InputRange returns.
                    _inputRange.Minimum = PossibleInputRanges.Item(_inputRangeIndex).Minimum
                    _inputRange.Maximum = PossibleInputRanges.Item(_inputRangeIndex).Maximum
                End Set
            End Property

            ''' <summary>
            ''' Out-of-range values are ignored. A valid value changes what gGainIndex reports and
            ''' the stored _inputRange that InputRange returns.
            ''' </summary>
            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                Get
                    Return _inputRangeIndex
                End Get
                Set(ByVal value As Integer)

                    ' Valid indexes are 0 through 9. For example, 3 selects 0..1000 and makes
                    ' gGainIndex report the _1000 code.
                    If value >= 0 And value < Me.PossibleInputRanges.Count Then
                        '  --- valid value passed in ---
                        _inputRangeIndex = value
                        _inputRange.Minimum = PossibleInputRanges.Item(_inputRangeIndex).Minimum
                        _inputRange.Maximum = PossibleInputRanges.Item(_inputRangeIndex).Maximum

                    End If
                End Set
            End Property
            Public Property engineeringUnits As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(ByVal value As String)
                    ' Pads or cuts to exactly five characters: "Hz" becomes "Hz   ".
                    If value.Length > 5 Then
                        _engineeringUnits = value.Substring(0, 5)
                    ElseIf value.Length < 1 Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = value & Space(5 - (value.Length))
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
                    Return _mvFullScaleIndex
                End Get
                Set(ByVal value As Byte)
                    _mvFullScaleIndex = value And &HFF
                End Set
            End Property

            Public Property physicalChannel As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return _physicalChannel
                End Get
                Set(ByVal value As Byte)
                    _physicalChannel = value And &HFF
                End Set
            End Property

            Public Property thermocoupleType As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return _thermocoupleIndex
                End Get
                Set(ByVal value As Byte)
                    _thermocoupleIndex = value And &HFF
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

            Public Property useNewRangeFlag() As Boolean Implements IWelrovanChannel.useNewRangeFlag
                Get
                    Return False
                End Get
                Set(ByVal value As Boolean)
                End Set
            End Property

            ''' <summary>
            ''' Unlike the other channel types, this flag stores and returns whatever was last
            ''' written; it starts as False.
            ''' </summary>
            Public Property useNewGainFlag() As Boolean Implements IWelrovanChannel.useNewGainFlag
                Get
                    Return _newGainFlag
                End Get
                Set(ByVal value As Boolean)
                    _newGainFlag = value
                End Set
            End Property

        End Class

#End Region

    End Class



End Namespace
