' Models one eight-channel acquisition device reached either over USB through LibUsbDotNet or over
' UDP, and presents it to the rest of the program through the device, storage, trigger,
' timed-storage and event-recorder interfaces. Most settings are plain fields held in memory.
' Revision, key and serial values are fetched on first use by sending short ASCII "info" commands,
' cutting the echoed command off the reply and caching what remains. Those cached revisions then
' decide feature flags such as standalone, Ethernet, record-on-power-up and local-time support. A
' brute-force search picks three clock dividers whose product, counted in ticks of a 60 MHz clock,
' lands closest to a requested sample interval while keeping within throughput limits that depend
' on the enabled channels. Private nested classes describe analog, digital, counter and frequency
' channels, each with its own range, scaling and byte-sized settings.
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Storage
Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.Pribero.Trigger
Imports WindowsApplication1.Pribero.EventRecorder
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading
Imports LibUsbDotNet.Main
Imports WindowsApplication1.Pribero.Debug
Imports WindowsApplication1.Pribero.Utilities

Namespace Pribero.Devices
    ''' <summary>
    ''' One instance carries the whole device state: the connection, the cached identity strings,
    ''' the sampling, storage, trigger and timed-recording settings, and the channel list. Both
    ''' constructors build the same starting state and differ only in how the serial numbers arrive,
    ''' so a change to the defaults has to be made in both.
    ''' </summary>
    Public Class DI2160
        Implements IDevice, Storage.IStorage, ITrigger, ITimedStorage, IEventRecorder

        ' Default and constant properties
        Friend Const ModelName As String = "DI-2160"
        ''' <summary>
        ''' Ticks per second of the clock that every divider search below works in. An interval in
        ''' seconds times this value gives the tick count that the three divider values must
        ''' multiply to, so 0.5 s needs 30,000,000 ticks and 1 s needs 60,000,000.
        ''' </summary>
        Friend Const BASE_CLOCK_FREQUENCY As Double = 60000000.0
        ''' <summary>
        ''' Limits for the sample-rate (burst) counter. The lower limit ties to MAX_THROUGHPUT:
        ''' 60,000,000 / 375 = 160,000 bursts per second, the same figure used as the throughput
        ''' cap.
        ''' </summary>
        Friend Const MAX_BURST_COUNTER As Integer = 3000
        Friend Const MIN_BURST_COUNTER As Integer = 375
        ''' <summary>
        ''' Limits for the decimation factor and, below, the decimation accumulator. Multiplying all
        ''' three maxima gives 3000 × 512 × 40000 = 61,440,000,000 ticks, which is 1024 seconds at
        ''' the base clock; FindClosestInterval returns -5 for any target longer than that.
        ''' </summary>
        Friend Const MAX_DEC_VALUE As Integer = 512
        Friend Const MIN_DEC_VALUE As Integer = 1
        Friend Const MAX_DECA_VALUE As Integer = 40000
        Friend Const MIN_DECA_VALUE As Integer = 1
        ''' <summary>
        ''' Throughput caps reported by MaxThroughput: the higher one applies while no enabled
        ''' channel is a frequency channel, the lower one as soon as one is.
        ''' </summary>
        Friend Const MAX_THROUGHPUT As Double = 160000R
        Friend Const MAX_THROUGHPUT_WITH_RATE As Double = 40000.0
        ''' <summary>
        ''' With a frequency channel enabled, FindClosestInterval starts its counter loop here
        ''' instead of at 375. Since the loop ends at MAX_BURST_COUNTER, the counter is then fixed
        ''' at 3000, which gives 60,000,000 / 3000 = 20,000 bursts per second.
        ''' </summary>
        Friend Const MIN_BURST_COUNTER_WITH_RATE As Integer = 3000
        ''' <summary>
        ''' Upper clamp used by the DecimationFactor setter; it has the same value as MAX_DEC_VALUE.
        ''' </summary>
        Friend Const _maxDecimationFactor As Integer = 512
        ''' <summary>
        ''' Revision thresholds compared against HardwareRev after it has been parsed as hexadecimal
        ''' with Val("&amp;H" &amp; ...), so 80 corresponds to a revision string of "50" and 256 to
        ''' a string of "100".
        ''' </summary>
        Friend Const HARDWARE_REV_STAND_ALONE_SUPPORTED As Integer = 80
        Friend Const HARDWARE_REV_RECORD_ON_PU_SUPPORTED As Integer = 80
        Friend Const HARDWARE_REV_ETHERNET_SUPPORTED As Integer = 256
        ''' <summary>
        ''' Compared in LocaltimeSupported against FirmwareRev, which GetFirmwareRev formats with
        ''' two decimals, so a revision string of "1.39" or higher passes.
        ''' </summary>
        Friend Const FIRMWARE_REV_UTC_SUPPORTED As Single = 1.39F
        ''' <summary>
        ''' Valid values for BurstRateDivider. The constructors replace this empty range with 375 to
        ''' 65535.
        ''' </summary>
        Friend _burstRateDividerRange As New Range(Of Integer)
        Private _Description As String
        Private _Running As Boolean

        ''' <summary>
        ''' The runtime type of this connection (UDPConnection or LibUSBConnection) selects which
        ''' overload of each query helper runs and whether the helpers open and close the link
        ''' themselves.
        ''' </summary>
        Public WithEvents _Connection As IConnection
        ''' <summary>
        ''' Only GetHardwareRev2 reads from this client, checking its Available count during its
        ''' first poll loop.
        ''' </summary>
        Public WithEvents _UDPListener As New UdpClient
        Friend _commandBuffer() As Byte
        Private _acquiring As Boolean = False
        Private _DataBuffer() As Short
        Dim _asciData As String = ""
        ''' <summary>
        ''' Filled by the constructors: the single-string constructor stores one entry and the list
        ''' constructor copies every entry.
        ''' </summary>
        Friend _serialNumber As List(Of String)
        Private _dllName As String
        ''' <summary>
        ''' Set to 2 by GetSerialNumber when its outer handler catches an exception; apart from that
        ''' it changes only through the Status property.
        ''' </summary>
        Friend _status As Integer = 0
        Private _ModelNumber As String = ModelName
        ''' <summary>
        ''' Cache for Key. An empty value means not yet read, so an empty reply from the device
        ''' leads to another query on the next read.
        ''' </summary>
        Friend _key As String = ""
        Private _analogChannelsRange As New Range(Of Integer)
        Private _digitalChannelsRange As New Range(Of Integer)
        Private _rateChannelsRange As New Range(Of Integer)
        Private _counterChannelsRange As New Range(Of Integer)
        ''' <summary>
        ''' Stored interval in seconds. SampleInterval and SetSampleInterval write it directly,
        ''' without rounding it to a value the dividers can produce.
        ''' </summary>
        Private _sampleInterval As Double = 0.001
        Private _decimationFactor As Integer = 1
        ''' <summary>
        ''' Starts at 3000 × 20 = 60,000, which lies inside the 375 to 65535 range that the
        ''' BurstRateDivider setter accepts.
        ''' </summary>
        Private _burstrateDivider As Integer = MAX_BURST_COUNTER * 20
        Private _averagingCounter As Integer = 1
        ''' <summary>
        ''' Ceiling applied by the AveragingCounter setter.
        ''' </summary>
        Private _maxAveragingCounter As Integer = 32767
        ''' <summary>
        ''' Cache for HardwareRev; an empty string means the revision must be fetched from the
        ''' device on the next read.
        ''' </summary>
        Private _HardwareRev As String = ""
        Private _StandaloneFlag As Boolean = False
        Private _connectionType As Type
        Private _ethernetSupportedFlag As Boolean = False
        Private _fileFormat As FileFormat = FileFormat.WHC
        Private _fileSize As Long = 0
        Private _recordingLength As Long = 0
        Private _recordingMode As RecordingMode
        ''' <summary>
        ''' Default header size in bytes. The HeaderSize property takes Long values and converts
        ''' them to Integer with CInt.
        ''' </summary>
        Private _headerSize As Integer = 1536
        ' Trigger properties

        Private _triggerChannel As Integer = 0
        Private _triggerIndex As Integer = 0
        Private _triggerHysteresis As Double = 0
        Private _triggerLevel As Double = 0
        Private _postTriggerLength As UInt32 = 0
        Private _preTriggerLength As UInt32 = 0
        Private _triggerReArm As Boolean = False
        Private _TriggerSlope As Integer = 0
        Private _triggerUnits As String = ""
        Private _triggerEnabled As Integer = 0 ' Enabled = 1; Disabled = 0; not used yet
        ''' <summary>
        ''' Filled by the constructors from the values of HYSTERESIS_VALUES and handed out by
        ''' reference through PossibleHysteresisValues.
        ''' </summary>
        Private _possibleHysteresisValues As New List(Of Double)
        Private _remoteStorageEnabled As Integer = 0
        Private _remoteStorageLevel As Integer = 0
        Private _viewerAvailable As Boolean = False
        ''' <summary>
        ''' Cache for FirmwareRev, filled by the GetFirmwareRev overloads.
        ''' </summary>
        Private _firwareRev As String = ""
        ''' <summary>
        ''' Returned by the private sampleIntervalMode property. Nothing in this class assigns it,
        ''' so it stays 0.
        ''' </summary>
        Private _sampleIntervalMode As Integer = 0
        Private _recordOnPUSupportedFlag As Boolean = False
        Private _syncSupportedFlag As Boolean = True
        Private _recordOnPowerUpFlag As Boolean = False
        Private _startDateTime As DateTime = Now
        Private _endDateTime As DateTime = Now
        Private _dailyRecordFlag As Boolean = False
        Private _timedStorageFlag As Boolean = False
        Private _channelType As ChannelType = ChannelType.State
        ''' <summary>
        ''' Starts true and is overwritten every time LocaltimeSupported is read, so UTCSupportFlag
        ''' reports the result of the most recent check.
        ''' </summary>
        Private _UTCSupportFlag As Boolean = True
        Private _UTCFlag As Boolean = True

        ' List of available channels
        Private _Channels As New List(Of IChannel)

        ''' <summary>
        ''' Keys run from 0 to 15 without gaps. The constructors copy only the values, in key order,
        ''' into _possibleHysteresisValues, so position n in that list holds the value stored under
        ''' key n.
        ''' </summary>
        Private HYSTERESIS_VALUES As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer) From {{0, 0}, {1, 16}, {2, 32}, _
 {3, 48}, {4, 64}, {5, 96}, {6, 144}, _
 {7, 208}, {8, 304}, {9, 448}, {10, 640}, _
 {11, 928}, {12, 1344}, {13, 1592}, {14, 2816}, _
 {15, 4080}}


        ''' <summary>
        ''' USB constructor taking several serial numbers. The connection is built against the first
        ''' entry only; an empty list makes serialNumber(0) throw, and the exception leaves the
        ''' constructor.
        ''' </summary>
        Public Sub New(ByVal myUSBDevice As UsbRegistry, ByVal serialNumber As List(Of String))
            ' This constructor is used for USB devices
            ' Set the private properties
            _Connection = New LibUSBConnection(myUSBDevice, serialNumber(0))
            _Description = ""
            _Running = False
            _acquiring = False
            _startDateTime = Now
            _endDateTime = Now
            _dailyRecordFlag = False
            _timedStorageFlag = False
            _UTCFlag = True
            _serialNumber = New List(Of String)
            ' Copies the entries into a new list, so later changes to the caller's list do not
            ' alter this device.
            For Each serial In serialNumber
                _serialNumber.Add(serial)
            Next
            _ModelNumber = ModelName

            ' Setup the analog input channels
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            ' Set burst rate divider range
            _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
            ' Create the CAdq channels...I like to create my own channel objects, but I'm 
            ' sticking with the Pribero Instruments channel objects to keep the friction down.
            ' Also, the possible ranges and hysteresis values are common for all channels.
            For i As Integer = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                Dim channel As DI2160AnalogIn = New DI2160AnalogIn(i)
                _Channels.Add(channel)
            Next
            ' Possible hysteresis values
            _possibleHysteresisValues.Clear()
            For Each item In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(item.Value)
            Next
            ' Both constructors end with the event-recorder channel type set to State, matching
            ' the field default.
            _channelType = ChannelType.State
        End Sub

        ''' <summary>
        ''' USB constructor for a single serial number. Apart from storing that one serial it sets
        ''' up the same state as the list overload.
        ''' </summary>
        Public Sub New(ByVal myUSBDevice As UsbRegistry, ByVal serialNumber As String)
            ' This constructor is used for USB devices
            ' Set the private properties
            _Connection = New LibUSBConnection(myUSBDevice, serialNumber)
            _Description = ""
            _Running = False
            _acquiring = False
            _startDateTime = Now
            _endDateTime = Now
            _dailyRecordFlag = False
            _timedStorageFlag = False
            _UTCFlag = True
            _serialNumber = New List(Of String)
            ' The single serial is both the connection target and the only entry of SerialNumber.
            _serialNumber.Add(serialNumber)
            _ModelNumber = ModelName

            ' Setup the analog input channels
            _analogChannelsRange = New Range(Of Integer)(0, 7)
            ' Set burst rate divider range
            _burstRateDividerRange = New Range(Of Integer)(MIN_BURST_COUNTER, 65535)
            ' Create the CAdq channels...I like to create my own channel objects, but I'm 
            ' sticking with the Pribero Instruments channel objects to keep the friction down.
            ' Also, the possible ranges and hysteresis values are common for all channels.
            For i As Integer = _analogChannelsRange.Minimum To _analogChannelsRange.Maximum
                Dim channel As DI2160AnalogIn = New DI2160AnalogIn(i)
                _Channels.Add(channel)
            Next
            ' Possible hysteresis values
            _possibleHysteresisValues.Clear()
            For Each item In HYSTERESIS_VALUES
                _possibleHysteresisValues.Add(item.Value)
            Next
            _channelType = ChannelType.State
        End Sub


#Region "IDevice Interface Implementation"
        ' Interface declarations
        Public Property Connection As IConnection Implements IDevice.Connection
            Get
                Return _Connection
            End Get
            Set(ByVal value As IConnection)
                _Connection = value
            End Set
        End Property

        ''' <summary>
        ''' Private implementation of the interface member, so it can be reached only through an
        ''' IDevice reference.
        ''' </summary>
        Private ReadOnly Property sampleIntervalMode() As Integer Implements IDevice.sampleIntervalMode
            Get
                Return _sampleIntervalMode
            End Get
        End Property

#Region "Sample Rate Properties"

        ''' <summary>
        ''' The setter stores the raw value with no range check and no divider search; the getter
        ''' returns that stored value through GetSampleInterval.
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
        ''' A new Range object is built on every read, so callers can modify the returned object
        ''' without affecting later reads.
        ''' </summary>
        Public ReadOnly Property SampleIntervalRange As Range(Of Double) Implements IDevice.SampleIntervalRange
            Get
                Return GetSampleIntervalRange()
            End Get
        End Property

        ' Sample interval is changed here.  Trigger state changes to off and save to non-volatile data is checked for periodic saves.
        ' Interval is in seconds, minimum value is 0.001 seconds (1 mS), maximum value is 86400 seconds (24 hr).  If interval is changed 
        ' while pc mode is running, serial communication will be temporarily disabled while changing interval.  When setting the interval to 1, 0.1 and 0.01 second
        ' values are calculated as follows:
        ' Base sample rate = 60000000 hz
        ' decimation factor  = maximum power of 2 that will divide largest integer number of intervals into base sample rate.
        '       largest integer number of  intervals is divisible by 2 raised to a power enclosed by brackets minus 1.
        ' largest interval that can be produced: 2 raised to 9th power * 3000 * 40000 = 61 minutes when desired interval is 1 second
        ' decimation factor = maximum power of 2 that will divide largest integer number of intervals into base sample rate 9 raised to a power enclosed by brackets.
        ' Set SRCounter burst rate divider such that product of these numbers is as close as possible to sample interval.
        ' Otherwise, the decimation factor will be set to 512, and Decimation Accumulator value will be set to a value to provide the most accurate interval.
        ' Whatever decimation accumulator value is calculated, product will be evenly divisible into base clock.
        ' 1-second resolution timer is set to nearest integer number of seconds in interval.
        ' When interval is .1 or .01 second larger values of decimation accumulator and decimation factor are used to optimize accuracy of interval
        ' values of decimation factor, decimation accumulator and sample rate divider combinations are calculated and stored as data members before the start
        ' of the acquisition. The sample rate divider is calculated as an integer number with range of 375 to 3000. If it is 3000, the decimation factor can be
        ' 1,2,4,...512. If it is 375, the decimation factor can be 8, 16, 32, 64.The decimation accumulator can be up to 40000. The product of the 3 numbers
        ' is always 60000000/integer number. The possible combinations of these 3 numbers for different intervals are calculated and the results put in an Object(I hope).
        ' When the user changes interval, the software must find the combination of these 3 numbers that will produce the element in the array that is closest
        ' in value to the desired interval.
        Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval
            Dim interval As Double = 0.0
            Dim sampleRate As Double = 0.0
            ' Only reads back _sampleInterval. No rounding to a producible interval happens here,
            ' so the value can differ from the product the divider search would choose.
            Try
                ' Get the user specified sample interval
                interval = _sampleInterval

            Catch ex As Exception
                ' Every handler in this class follows this pattern: build logText from the failing
                ' method's name, message and stack trace, append it to the log file, and swallow
                ' the exception so the caller receives the default return value, here 0.0.
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim errorString As String = ex.Message
            End Try
            Return interval

        End Function

        ''' <summary>
        ''' Searches counter, accumulator and decimation combinations for the tick product closest
        ''' to desiredInterval × 60,000,000. Here clockA is the burst (SR) counter, clockB the
        ''' decimation accumulator and clockC the decimation factor. Results come back through the
        ''' three ByRef arguments and as the achieved interval in seconds. A return of -5 means the
        ''' interval exceeds the largest product, -1 means an exception was caught, and 0 with zero
        ''' outputs means no candidate passed every check.
        ''' </summary>
        Private Function FindClosestInterval(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
            ' This function is new version for finding closest interval 07/13/09

            Dim closestInterval As Double = 0
            Dim clockA As Long
            Dim clockC As Long
            Dim clockB As Long
            Dim bestInterval As Double
            Dim bestSamplesPCycle As Long
            Dim bestDec As Long
            Dim bestDeca As Long
            Dim interval As Double
            Dim difference As Double
            Dim bestThroughput As Double
            Dim analogChannelsEnabled As Integer = 0
            Dim bestDifference As Double
            Dim desiredSamplesPCycle As Double
            Dim cycleValue As Double = 0
            Dim burstThroughput As Double = 0
            Dim bestSampleIntervalDifference As Double = 0
            Dim requestedInterval As Double = desiredInterval
            ' Assume digital counting mode
            Dim constants As Header.Constants = New Header.Constants
            Dim maxDec As Integer
            Dim minDec As Integer
            Dim freqFlag As Boolean = False
            ' Lowest counter value tried; raised to 3000 when any enabled channel is a frequency
            ' channel.
            Dim minSrCounter As Integer = MIN_BURST_COUNTER
            ' Starts equal to the analog cap and is lowered to 40,000 for frequency channels. It
            ' is checked against the count of all enabled channels, not just analog ones.
            Dim maxThroughputWithCounter As Integer = 160000
            Dim maxThroughput As Integer = 160000
            Dim numberEnabledChannels As Double = 0

            Try
                ' Determine how many analog channels are enabled
                For Each channel As IChannel In _Channels
                    If channel.Enabled Then
                        If TypeOf channel Is IAnalogVoltage Then
                            analogChannelsEnabled += 1
                        End If

                        ' If minimum sample rate is selected...57 Hz at base clock rate of 60MHz
                        If TypeOf channel Is IFrequency Then

                            freqFlag = True
                            minSrCounter = MIN_BURST_COUNTER_WITH_RATE
                            maxThroughputWithCounter = MAX_DECA_VALUE
                        End If

                        numberEnabledChannels += 1
                    End If
                Next
                ' When the header's storage mode is 0, intervals below one millisecond are raised
                ' to 0.001 s before the search, and candidates shorter than that are skipped
                ' later.
                If myHeader.FileStorageMode = 0 Then
                    If requestedInterval < 0.001 Then
                        requestedInterval = 0.001
                    End If
                End If

                ' Caps the combined frequency-channel rate at 40,000 samples per second by
                ' lengthening the interval. Example: 4 enabled channels at 0.00005 s would need 4
                ' / 0.00005 = 80,000 per second, so the interval becomes 4 / 40,000 = 0.0001 s.
                If freqFlag Then
                    ' can check for 40,000 Hz per channel
                    If maxThroughputWithCounter < 1 / requestedInterval * numberEnabledChannels Then
                        requestedInterval = numberEnabledChannels / maxThroughputWithCounter
                    End If
                End If
                ' Target in ticks: 1 s becomes 60,000,000.
                desiredSamplesPCycle = requestedInterval * BASE_CLOCK_FREQUENCY
                ' This product serves both as the size limit checked next and as the starting best
                ' difference, so the first candidate that passes all checks replaces it.
                difference = 40000.0R * 512 * 3000 ' maximum deca * maximum dec * maximum counter

                ' Return -5 if desired interval is too large to produce
                If desiredSamplesPCycle > difference Then
                    Return -5
                End If

                ' Outer loop over counter values, smallest first. Because only strictly better
                ' results replace the best, the first exact hit found, at the lowest counter, is
                ' the one kept.
                For clockA = minSrCounter To MAX_BURST_COUNTER 'SR Counter 
                    ' Despite its name, maxDec is the smallest accumulator value worth trying:
                    ' floor(ticks / (512 × clockA)) is where the decimation factor just reaches
                    ' its 512 ceiling. For 1 s and clockA = 375 it is floor(312.5) = 312. It is
                    ' raised to 1 when the target is very small.
                    maxDec = CInt(Math.Floor(desiredSamplesPCycle / (MAX_DEC_VALUE * clockA)))
                    If maxDec < 1 Then   ' maxdec could be 0 
                        maxDec = 1
                    End If
                    ' Largest accumulator before the decimation factor would fall below 1. For 1 s
                    ' and clockA = 375 this is 160,000, well above the accumulator's own 40,000
                    ' limit.
                    minDec = CInt(Math.Ceiling(desiredSamplesPCycle / (MIN_DEC_VALUE * clockA)))
                    ' A counter whose smallest useful accumulator is already above 40,000 cannot
                    ' reach the target, so the next counter is tried.
                    If (maxDec > MAX_DECA_VALUE) Then
                        Continue For
                    End If
                    ' Only eleven accumulator values, maxDec to maxDec + 10, are tried per
                    ' counter; the decimation factor is then derived from them rather than
                    ' searched.
                    For clockB = maxDec To (maxDec + 10)
                        If clockB > MAX_DECA_VALUE Or clockB > minDec Then
                            Continue For
                        End If
                        ' CLng rounds to the nearest whole number, halves to even. For 1 s and
                        ' clockA = 375, clockB = 312 gives 512.82 → 513 and is skipped as too
                        ' large, while clockB = 313 gives 511.18 → 511.
                        clockC = CLng(desiredSamplesPCycle / (clockA * clockB))         ' Decimation factor
                        If clockC > MAX_DEC_VALUE Then
                            Continue For
                        End If
                        If clockC < MIN_DEC_VALUE Then
                            Continue For
                        End If
                        bestThroughput = BASE_CLOCK_FREQUENCY / (clockB * clockC * clockA) * analogChannelsEnabled
                        ' Interval in seconds of this candidate; it is used only for the
                        ' one-millisecond floor in storage mode 0.
                        bestSampleIntervalDifference = (clockB * clockC * clockA) / (BASE_CLOCK_FREQUENCY)
                        If myHeader.FileStorageMode = 0 Then
                            If bestSampleIntervalDifference < 0.001 Then
                                Continue For
                            End If
                        End If
                        ' Burst throughput depends only on the counter and the analog channel
                        ' count. With two analog channels, 60,000,000 / clockA × 2 exceeds 160,000
                        ' for every clockA below 750, so all those counters are rejected.
                        burstThroughput = BASE_CLOCK_FREQUENCY / clockA * analogChannelsEnabled
                        cycleValue = (clockA * clockC * clockB) / BASE_CLOCK_FREQUENCY
                        If burstThroughput > maxThroughput Then
                            Continue For
                        End If

                        ' Candidate period in ticks: counter × decimation factor × accumulator.
                        bestInterval = clockA * clockC * clockB

                        ' For frequency channels the check uses the full period and every enabled
                        ' channel: numberEnabledChannels × 60,000,000 / ticks must not exceed
                        ' 40,000.
                        If freqFlag Then
                            ' see if maximum throughput is exceeded.  If it is, continue trying
                            cycleValue = numberEnabledChannels * BASE_CLOCK_FREQUENCY / bestInterval
                            If cycleValue > maxThroughputWithCounter Then
                                Continue For
                            End If

                        End If

                        ' Only a strictly smaller difference replaces the current best, so among
                        ' equal results the earliest one (lower counter, then lower accumulator)
                        ' is kept; an exact hit also ends the accumulator loop.
                        bestDifference = Math.Abs(bestInterval - desiredSamplesPCycle)
                        If bestDifference < difference Then
                            bestSamplesPCycle = clockA
                            bestDec = clockC
                            difference = bestDifference
                            interval = bestInterval
                            bestDeca = clockB
                            If bestDifference = 0 Then

                                Exit For
                            End If
                        End If
                    Next
                    ' After an exact hit with at least one analog channel, the whole search stops
                    ' when the resulting rate fits under 160,000. For 1 s with one analog channel,
                    ' clockA = 375, clockB = 320 and clockC = 500 give exactly 60,000,000 ticks
                    ' and the search ends there. With two analog channels it ends at 750, 160 and
                    ' 500.
                    If bestDifference = 0 Then
                        'if counter enabled, maximum throughput is the same for all clock rates
                        If analogChannelsEnabled > 0 Then
                            bestThroughput = (BASE_CLOCK_FREQUENCY * analogChannelsEnabled) / ((bestSamplesPCycle * bestDec * bestDeca))
                            If bestThroughput <= MAX_THROUGHPUT Then
                                Exit For
                            End If
                        End If
                    End If
                Next
                ' We have found an interval that will work...check it against the array 
                srCounter = CInt(bestSamplesPCycle)
                dec = CInt(bestDec)
                deca = CInt(bestDeca)
                ' Return the closest sample interval
                closestInterval = (bestSamplesPCycle * bestDec * bestDeca) / BASE_CLOCK_FREQUENCY
            Catch ex As Exception
                ' -1 signals that an exception was caught; the message is kept only in a local.
                closestInterval = -1
                Dim errorString As String = ex.Message
            End Try
            Return closestInterval
        End Function

        ''' <summary>
        ''' Searches the other way round. The decimation factor clockB runs from 512 down to 1, the
        ''' accumulator clockA is the smallest value that keeps the burst counter at or under 3000,
        ''' and the burst counter clockC is derived by rounding. Return codes match
        ''' FindClosestInterval: -5 for too long, -1 for an exception. The local Dim statements
        ''' shadow the class constants of the same names with equal values.
        ''' </summary>
        Private Function FindClosestInterval4(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
            ' This function is older version of FindClosestInterval

            Dim closestInterval As Double = 0
            Dim clockC As Long
            Dim clockB As Long
            Dim clockA As Long
            Dim bestInterval As Double
            Dim bestSamplesPCycle As Long
            Dim bestDec As Long
            Dim bestDeca As Long
            Dim interval As Double
            Dim maxSamplesPCycle As Double
            Dim bestThroughput As Double
            Dim analogChannelsEnabled As Integer = 0
            Dim bestDifference As Double
            Dim desiredSamplesPCycle As Double
            Dim cycleValue As Double = 0
            Dim burstThroughput As Double = 0
            Dim bestSampleIntervalDifference As Double = 0
            Dim BASE_CLOCK As Integer = 60000000
            Dim MAX_BURST_COUNTER As Integer = 3000
            Dim MIN_BURST_COUNTER As Integer = 375
            Dim MAX_DEC_VALUE As Integer = 512
            Dim MAX_DECA_VALUE As Integer = 40000
            Dim MAX_THROUGHPUT As Double = 160000R
            Try
                ' In storage mode 0, an interval under one millisecond only triggers a message
                ' box. The search still runs with the requested interval, and sub-millisecond
                ' candidates are skipped inside the loop.
                If myHeader.FileStorageMode = 0 Then
                    If desiredInterval < 0.001 Then
                        MsgBox("Sampling interval exceeds the maximum storage throughput of the device")
                    End If
                End If
                ' Determine how many analog channels are enabled
                For Each channel As IChannel In _Channels
                    If channel.Enabled Then
                        If TypeOf channel Is IAnalogVoltage Then
                            analogChannelsEnabled += 1
                        End If
                    End If
                Next
                ' Converts the target to ticks and sets the largest reachable product, 3000 × 512
                ' × 40000, as both the limit and the starting best difference.
                desiredSamplesPCycle = desiredInterval * BASE_CLOCK
                maxSamplesPCycle = CDbl(MAX_BURST_COUNTER) * CDbl(MAX_DEC_VALUE) * MAX_DECA_VALUE

                ' Return -5 if desired interval is too large to produce
                If desiredSamplesPCycle > maxSamplesPCycle Then
                    Return -5
                End If

                ' Example for 1 s: clockB = 512 gives clockA = ceil(39.0625) = 40 and clockC =
                ' 2929.6875 → 2930, a period of 60,006,400 ticks, 6,400 off. Continuing down,
                ' clockB = 500 gives clockA = 40 and clockC = 3000, exactly 60,000,000, which ends
                ' the loop.
                For clockB = MAX_DEC_VALUE To MIN_DEC_VALUE Step -1
                    clockA = CLng(Math.Ceiling(desiredSamplesPCycle / (MAX_BURST_COUNTER * clockB)))
                    clockC = CLng(desiredSamplesPCycle / (clockA * clockB))
                    ' Throughput = (BaseRate / (smp.rate * dec. rate)) * Number of Enabled Channels
                    bestThroughput = (BASE_CLOCK / (clockA * clockB * clockC)) * analogChannelsEnabled
                    bestSampleIntervalDifference = (clockA * clockB * clockC) / (BASE_CLOCK)
                    If myHeader.FileStorageMode = 0 Then
                        If bestSampleIntervalDifference < 0.001 Then
                            Continue For
                        End If
                    End If
                    ' Burst throughput here is computed from clockC, because in this search clockC
                    ' is the burst counter.
                    burstThroughput = (BASE_CLOCK / clockC) * analogChannelsEnabled
                    cycleValue = (clockC * clockB * clockA) / BASE_CLOCK
                    If burstThroughput > MAX_THROUGHPUT Then
                        Continue For
                    End If
                    ' A burst counter above 3000 stops the whole loop, while one below 375 only
                    ' skips this decimation factor.
                    If clockC > MAX_BURST_COUNTER Then
                        Exit For
                    End If
                    If clockC < MIN_BURST_COUNTER Then
                        Continue For
                    End If
                    bestInterval = clockC * clockB * clockA
                    bestDifference = Math.Abs(bestInterval - desiredSamplesPCycle)
                    ' maxSamplesPCycle starts as the largest product and is then reused as the
                    ' best difference found so far; only a strictly smaller difference replaces
                    ' it.
                    If bestDifference < maxSamplesPCycle Then
                        bestSamplesPCycle = clockC
                        bestDec = clockB
                        bestDeca = clockA
                        maxSamplesPCycle = bestDifference
                        interval = bestInterval
                        If bestDifference = 0 Then
                            Exit For
                        End If
                    End If
                Next

                ' We have found an interval that will work...check it against the array 
                srCounter = CInt(bestSamplesPCycle)
                dec = CInt(bestDec)
                deca = CInt(bestDeca)
                ' Return the closest sample interval
                closestInterval = bestSamplesPCycle * bestDec * bestDeca / BASE_CLOCK
            Catch ex As Exception
                closestInterval = -1
                Dim errorString As String = ex.Message
            End Try
            Return closestInterval
        End Function

        ''' <summary>
        ''' Same decimation-first search with the same return codes, but without the storage-mode
        ''' floor, channel counting or any throughput check, so the result depends only on
        ''' desiredInterval.
        ''' </summary>
        Private Function FindClosestInterval2(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
            ' This function is previous version of FindClosestInterval

            Dim closestInterval As Double = 0
            Dim clockC As Long
            Dim clockB As Long
            Dim clockA As Long
            Dim bestInterval As Double
            Dim bestSamplesPCycle As Long
            Dim bestDec As Long
            Dim bestDeca As Long
            Dim interval As Double
            Dim maxSamplesPCycle As Double

            ' Determine how many analog channels are enabled
            Dim analogChannelsEnabled As Integer = 0
            Dim bestDifference As Double
            Dim desiredSamplesPCycle As Double
            Dim BASE_CLOCK As Integer = 60000000
            Dim MAX_BURST_COUNTER As Integer = 3000
            Dim MIN_BURST_COUNTER As Integer = 375
            Dim MAX_DEC_VALUE As Integer = 512
            Dim MAX_DECA_VALUE As Integer = 40000
            Try
                desiredSamplesPCycle = desiredInterval * BASE_CLOCK
                maxSamplesPCycle = CDbl(MAX_BURST_COUNTER) * CDbl(MAX_DEC_VALUE) * MAX_DECA_VALUE

                ' Return -5 if desired interval is too large to produce
                If desiredSamplesPCycle > maxSamplesPCycle Then
                    Return -5
                End If

                ' For each programmable decimation value...MAX_DECA_VALUE probably is the breaking point...if the
                ' capture rate falls below the break even point, then MAX_BURST_COUNTER.. make sense???

                For clockB = MAX_DEC_VALUE To MIN_DEC_VALUE Step -1 'Decimation Factor
                    ' Smallest accumulator that keeps the derived burst counter at or below 3000
                    ' for this decimation factor.
                    clockA = CLng(Math.Ceiling(desiredSamplesPCycle / (MAX_BURST_COUNTER * clockB)))
                    clockC = CLng(desiredSamplesPCycle / (clockA * clockB))
                    If clockC > MAX_BURST_COUNTER Then
                        Exit For
                    End If
                    If clockC < MIN_BURST_COUNTER Then
                        Continue For
                    End If
                    ' Calculate the interval for this decimation factor
                    bestInterval = clockC * clockB * clockA
                    ' Calculate the difference between the desired and the calculated interval.  
                    bestDifference = Math.Abs(bestInterval - desiredSamplesPCycle)

                    ' If the calculated interval is closer to the BestDifference 
                    If bestDifference < maxSamplesPCycle Then
                        bestSamplesPCycle = clockC
                        bestDec = clockB
                        bestDeca = clockA
                        maxSamplesPCycle = bestDifference
                        interval = bestInterval
                        If bestDifference = 0 Then
                            Exit For
                        End If
                    End If
                Next

                ' We have found an interval that will work...check it against the array 
                srCounter = CInt(bestSamplesPCycle)
                dec = CInt(bestDec)
                deca = CInt(bestDeca)
                ' Return the closest sample interval
                closestInterval = bestSamplesPCycle * bestDec * bestDeca / BASE_CLOCK
            Catch ex As Exception
                closestInterval = -1
                Dim errorString As String = ex.Message
            End Try
            Return closestInterval

        End Function

        ''' <summary>
        ''' Fixes the accumulator first, as the smallest value that lets 3000 × 512 cover the
        ''' target, then scans every counter from 375 to 3000, trying the truncated decimation
        ''' factor and the one above it. Returns -2 when the accumulator would exceed 40,000 and -1
        ''' after a logged exception.
        ''' </summary>
        Private Function FindClosestInterval1(ByVal desiredInterval As Double, ByRef srCounter As Integer, ByRef dec As Integer, ByRef deca As Integer) As Double
            ' This function is first version of FindClosestInterval

            Dim bestSamplesPCycle As Long
            Dim bestDec As Long
            Dim bestDeca As Long
            Dim bestDifference As Double
            Dim closestInterval As Double = 0
            Dim samplesPCycle As Long
            Dim decValue As Long
            Dim decaValue As Long
            Dim bestInterval As Double
            Dim interval As Double

            ' Determine how many analog channels are enabled
            Dim analogChannelsEnabled As Integer = 0
            Try
                Dim difference As Double
                Dim desiredSamplesPCycle As Double = desiredInterval * BASE_CLOCK_FREQUENCY

                ' Ceiling division by 1,536,000 (3000 × 512): integer division first, then one
                ' more unless the division was exact. For 1 s, 60,000,000 \ 1,536,000 = 39 with a
                ' remainder, so the accumulator becomes 40.
                decaValue = CLng(desiredSamplesPCycle) \ 1536000
                If (decaValue = desiredSamplesPCycle / 1536000.0) Then
                Else
                    decaValue = decaValue + 1
                End If
                ' Reached for targets above 40,000 × 1,536,000 ticks, that is longer than 1024 s.
                If (decaValue > MAX_DECA_VALUE) Then
                    Return -2
                End If
                bestDeca = decaValue
                ' From here on the target is per accumulator step; for 1 s it becomes 60,000,000 /
                ' 40 = 1,500,000.
                desiredSamplesPCycle = desiredSamplesPCycle / decaValue
                ' bestDifference starts at 0, so this flag forces the first usable candidate to be
                ' accepted.
                Dim largestDifference As Boolean = True
                samplesPCycle = MIN_BURST_COUNTER
                Do
                    ' Truncating division gives the largest decimation factor that does not
                    ' overshoot. With a target of 1,500,000, every counter below 2924 yields more
                    ' than 512 and is passed over.
                    decValue = CLng(desiredSamplesPCycle) \ samplesPCycle
                    If (decValue > MAX_DEC_VALUE) Then
                    Else
                        bestInterval = samplesPCycle * decValue

                        difference = Math.Abs(bestInterval - desiredSamplesPCycle)
                        If difference < bestDifference Or largestDifference Then
                            bestSamplesPCycle = samplesPCycle
                            bestDec = decValue
                            bestDifference = difference
                            interval = bestInterval
                            largestDifference = False
                        Else
                        End If

                        ' Try one more decimation factor
                        decValue = decValue + 1
                        ' The factor one above the truncated value is tried as well, since it may
                        ' land closer. At counter 2924, factor 512 gives 1,497,088 (2,912 short),
                        ' and 513 is over the limit, so the code jumps straight to the next
                        ' counter.
                        If decValue > MAX_DEC_VALUE Then
                            GoTo NextSamplesPCycle ' try next srCounter 
                        End If
                        bestInterval = samplesPCycle * decValue
                        difference = Math.Abs(bestInterval - desiredSamplesPCycle)

                        If difference < bestDifference Or difference = -1 Then
                            bestSamplesPCycle = samplesPCycle
                            bestDec = decValue
                            bestDifference = difference
                            interval = bestInterval
                        Else
                        End If
                    End If
' Both paths advance the counter here. For 1 s the scan later reaches counter 3000 with factor
' 500, exactly 1,500,000, giving 3000 × 500 × 40 = 60,000,000 ticks.
NextSamplesPCycle:  samplesPCycle = samplesPCycle + 1
                Loop Until samplesPCycle > MAX_BURST_COUNTER

                ' We have found an interval that will work...check it against the array 
                srCounter = CInt(bestSamplesPCycle) 'Set SRBurstRateDivider
                dec = CInt(bestDec) ' Set decimation factor
                deca = CInt(bestDeca) ' Set decimation accumulator

                ' Return the closest sample interval

                closestInterval = bestSamplesPCycle * bestDec * bestDeca / BASE_CLOCK_FREQUENCY

            Catch ex As Exception
                ' Error in calculations.  Return -1 as error.
                closestInterval = -1
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim errorString As String = ex.Message
            End Try
            Return closestInterval

        End Function

        ' This function is used by the ModelDetails.vb form.  It does NOT alter anything.  This just returns the
        ' closest acceptable interval to the desiredInterval
        Private Function FindClosestInterval3(ByVal desiredInterval As Double, ByVal srCounter As Integer, ByVal dec As Integer, ByVal deca As Integer) As Double


            Dim theDesiredInterval As Double = 0.0
            ' Returns desiredInterval as given. The counter, decimation and accumulator arguments
            ' are passed ByVal and are not read, so nothing is computed or changed.
            Try
                theDesiredInterval = desiredInterval
                Return theDesiredInterval
            Catch ex As Exception
                Dim errorString As String = ex.Message
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                theDesiredInterval = -1
            End Try
            Return theDesiredInterval
        End Function

        ''' <summary>
        ''' Stores Interval as the new sample interval without rounding it to a producible value and
        ''' without computing divider values. Returns 0 on success and -1 if storing threw.
        ''' </summary>
        Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval
            ' Sample interval is changed here. Trigger state changes to off and save to non-volatile data is checked for periodic saves.
            ' Interval is in seconds. If interval is changed 
            ' while pc mode is running, serial communication will be temporarily disabled while changing interval.  When setting the interval to 1, 0.1 and 0.01 second
            ' values are calculated as follows:
            ' Base sample rate = 60000000 hz
            ' decimation factor  = maximum power of 2 that will divide largest integer number of intervals into base sample rate.
            '       largest integer number of  intervals is divisible by 2 raised to a power enclosed by brackets minus 1.
            ' largest interval that can be produced: 2 raised to 9th power * 3000 * 40000 = 61 minutes when desired interval is 1 second
            ' decimation factor = maximum power of 2 that will divide largest integer number of intervals into base sample rate 9 raised to a power enclosed by brackets.
            ' Set SRCounter burst rate divider such that product of these numbers is as close as possible to sample interval.
            ' 1-second resolution timer is set to nearest integer number of seconds in interval.
            ' When interval is .1 or .01 second larger values of decimation accumulator and decimation factor are used to optimize accuracy of interval
            ' values of decimation factor, decimation accumulator and sample rate divider combinations are calculated and stored as data members before the start
            ' of the acquisition. The sample rate divider is calculated as an integer number with range of 375 to 3000. If it is 3000, the decimation factor can be
            ' 1,2,4,...512. If it is 375, the decimation factor can be 8, 16, 32, 64.The decimation accumulator can be up to 40000. The product of the 3 numbers
            ' is always 60000000/integer number. The possible combinations of these 3 numbers for different intervals are calculated and the results put in an Object(I hope).
            ' When the user changes interval, the software must find the combination of these 3 numbers that will produce the element in the array that is closest
            ' in value to the desired interval.
            Dim retValue As Double = 0.0
            Dim newInterval As Double
            Dim sampleRate As Double = 0.0
            Dim intervalA As Double = Interval
            Try
                ' Get the user specified sample interval
                newInterval = Interval
                ' Update the device
                _sampleInterval = newInterval
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                retValue = -1
            End Try
            Return retValue

        End Function

        Private Function GetSampleIntervalRange() As Range(Of Double)
            Dim sampleIntervalRange As New Range(Of Double)
            ' Fixed bounds of 1 s to 86,400 s, rebuilt on every call.
            Try
                sampleIntervalRange.Maximum = 86400.0R
                sampleIntervalRange.Minimum = 1.0R
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim errorString As String = ex.Message
            End Try
            Return sampleIntervalRange
        End Function
#End Region

#Region "Decimation Factor Properties"
        Public Property DecimationFactor As Integer Implements IDevice.DecimationFactor
            ' Minimum and maximum values are product of interval clock values.
            ' Interval is set to nearest useful value

            Get
                ' Return the current decimation factor
                Return _decimationFactor
            End Get

            Set(ByVal Value As Integer)
                ' Values above 512 are clamped (1000 becomes 512); zero and negative values are
                ' stored unchanged.
                If (Value > _maxDecimationFactor) Then
                    _decimationFactor = _maxDecimationFactor
                Else
                    _decimationFactor = Value
                End If
            End Set
        End Property

#End Region

#Region "Averaging Counter Properties"
        ' Minimum and maximum values are product of interval clock values.
        ' Interval is set to nearest useful value
        Public Property AveragingCounter() As Integer Implements IDevice.AveragingCounter
            Get
                ' Return the current averaging counter
                Return _averagingCounter
            End Get
            Set(ByVal Value As Integer)
                ' Values above 32,767 are clamped (40,000 becomes 32,767); there is no lower
                ' clamp.
                If (Value > _maxAveragingCounter) Then
                    _averagingCounter = _maxAveragingCounter
                Else
                    _averagingCounter = Value
                End If
            End Set
        End Property


#End Region

#Region "Burst Rate Divider Properties"
        ''' <summary>
        ''' Not part of IDevice. Out-of-range values are dropped silently and the previous divider
        ''' stays in place, so a caller cannot tell from the setter whether a value was accepted.
        ''' </summary>
        Public Property BurstRateDivider As Integer
            Get
                Return _burstrateDivider
            End Get
            Set(ByVal Value As Integer)
                If _burstRateDividerRange.ContainsValue(Value) Then
                    _burstrateDivider = Value
                End If

            End Set
        End Property


#End Region
#End Region

        Public ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
            Get
            End Get
        End Property

        ''' <summary>
        ''' Reading this may contact the device, because HardwareRev fetches and caches the revision
        ''' on first use. An empty or non-hexadecimal revision parses to 0, which reports no
        ''' standalone support.
        ''' </summary>
        Public ReadOnly Property StandaloneSupported As Boolean Implements IDevice.StandaloneSupported
            ' Test for standalone mode, first digit in firmware = 8
            Get
                Dim retString As String = ""
                ' The parsed number is held in a String and converted back for the numeric
                ' comparison below; "50" parses to 80 and just meets the threshold.
                retString = Val("&H" & HardwareRev)

                If retString >= HARDWARE_REV_STAND_ALONE_SUPPORTED Then
                    _StandaloneFlag = True
                Else
                    _StandaloneFlag = False
                End If
                Return _StandaloneFlag
            End Get
        End Property

        ''' <summary>
        ''' Needs a hardware revision of at least hexadecimal 100. A UDP connection then counts as
        ''' support by itself; any other connection is cast to LibUSBConnection and asked with "info
        ''' E", opening the link first if needed and closing it afterwards only when this getter
        ''' opened it. The result is stored in _ethernetSupportedFlag but recomputed on every read.
        ''' </summary>
        Public ReadOnly Property EthernetSupported() As Boolean Implements IDevice.EthernetSupported
            Get
                Dim wasConnected As Boolean = False
                Dim command As String = "info E"
                Dim returnString As String = ""
                Dim retString As String = ""
                retString = Val("&H" & HardwareRev)
                If (retString >= HARDWARE_REV_ETHERNET_SUPPORTED) Then
                    'ethernet mode is available on this device
                    If _Connection.GetType Is GetType(UDPConnection) Then
                        _ethernetSupportedFlag = True
                    Else
                        'Communications and query for Ethernet mode should be made on USB or
                        'Rs-232
                        If (DirectCast(_Connection, LibUSBConnection).IsConnected = False) Then
                            DirectCast(_Connection, LibUSBConnection).Connect()
                        Else
                            wasConnected = True
                        End If
                        command = "info E"
                        ' Expects one reply character within 200 ms; any reply containing "1"
                        ' anywhere counts as support.
                        returnString = SendCommandWithEcho(command, 1, 200)
                        If returnString.Contains("1") Then
                            _ethernetSupportedFlag = True
                        Else
                            _ethernetSupportedFlag = False
                        End If
                        If (wasConnected = False) Then
                            DirectCast(_Connection, LibUSBConnection).Disconnect()
                        End If

                    End If
                Else
                    _ethernetSupportedFlag = False
                End If

                Return _ethernetSupportedFlag
            End Get

        End Property

        ''' <summary>
        ''' Plain stored flag, true by default; nothing here checks it against the device.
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
        ''' Same hexadecimal parse and the same threshold of 80 as StandaloneSupported, so both
        ''' flags agree for a given revision.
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

        ''' <summary>
        ''' Returns the live list, so changes made through the returned reference change this
        ''' device's serials.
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
            Set(ByVal Value As Integer)
                _status = Value
            End Set
        End Property

        ''' <summary>
        ''' Queried on first read and cached; if the query returns an empty string, the next read
        ''' asks the device again.
        ''' </summary>
        Public ReadOnly Property Key As String Implements IDevice.Key
            Get
                If _key = "" Then
                    _key = GetKey()
                End If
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

        ''' <summary>
        ''' Cached once read. A USB reply of "timeout" or a zero revision is cleared so the next
        ''' read retries. A connection of any other type leaves it empty. The setter ignores its
        ''' value.
        ''' </summary>
        Public Property FirmwareRev As String Implements IDevice.FirmwareRev
            Get
                Dim clockRetryCount As Integer = 3
                If (_firwareRev = "") Then
                    ' We need to pick up firmware revision from unit
                    If TypeOf (_Connection) Is LibUSBConnection Then
                        _firwareRev = GetFirmwareRev(DirectCast(_Connection, LibUSBConnection))

                        If _firwareRev = "timeout" OrElse Val(_firwareRev) = 0 Then
                            _firwareRev = ""
                        End If
                    ElseIf TypeOf (_Connection) Is UDPConnection Then
                        _firwareRev = GetFirmwareRev(DirectCast(_Connection, UDPConnection))

                    End If
                End If

                Return _firwareRev
            End Get
            Set(ByVal Value As String)


            End Set
        End Property

        ''' <summary>
        ''' Fetched once and cached. A USB reply of "timeout" is cleared so the next read retries; a
        ''' UDP reply is cached as returned, including an error message. With any other connection
        ''' type nothing is fetched and an empty string is returned.
        ''' </summary>
        Public ReadOnly Property HardwareRev As String Implements IDevice.HardwareRev
            Get
                Dim clockRetryCount As Integer = 3
                If (_HardwareRev = "") Then
                    ' We need to pick up hardware revision from unit
                    If TypeOf (_Connection) Is LibUSBConnection Then
                        _HardwareRev = GetHardwareRev(DirectCast(_Connection, LibUSBConnection))

                        If _HardwareRev = "timeout" Then
                            _HardwareRev = ""
                        End If
                    ElseIf TypeOf (_Connection) Is UDPConnection Then
                        _HardwareRev = GetHardwareRev(DirectCast(_Connection, UDPConnection))
                    End If
                End If

                Return _HardwareRev
            End Get

        End Property


        ''' <summary>
        ''' Returns a new list each time, so callers can add or remove entries without changing the
        ''' device's own list.
        ''' </summary>
        Public ReadOnly Property Channels As List(Of IChannel) Implements IDevice.Channels
            Get
                Return New List(Of IChannel)(_Channels)
            End Get
        End Property

        ' FileFormat Property
        Public Property FileFormat As FileFormat Implements IStorage.FileFormat
            Get
                Return _fileFormat
            End Get
            Set(ByVal value As FileFormat)
                _fileFormat = value
            End Set
        End Property

        ' FileSize Property
        Public Property FileSize As Long Implements IStorage.FileSize
            Get
                Return _fileSize
            End Get
            Set(ByVal value As Long)
                _fileSize = value
            End Set
        End Property

        ' HeaderSize Property
        Public Property HeaderSize As Long Implements IStorage.HeaderSize
            Get
                Return _headerSize
            End Get
            Set(ByVal value As Long)
                ' Stored as Integer, so a value above Integer.MaxValue makes CInt throw an
                ' OverflowException out of the setter.
                _headerSize = CInt(value)
            End Set
        End Property

        ' RecordingLength Property
        Public Property RecordingLength As Long Implements IStorage.RecordingLength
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
            Set(ByVal Value As RecordingMode)
                _recordingMode = Value
            End Set
        End Property

        ''' <summary>
        ''' The trigger properties from here through PossibleHysteresisValues only store and return
        ''' values; none of them is validated or sent to the device in this class.
        ''' </summary>
        Public Property Enabled As Integer Implements ITrigger.Enabled
            Get
                Return _triggerEnabled
            End Get
            Set(ByVal Value As Integer)
                _triggerEnabled = Value
            End Set
        End Property
        Public Property ChannelNumber As Integer Implements ITrigger.ChannelNumber
            Get
                Return _triggerChannel
            End Get
            Set(ByVal Value As Integer)
                _triggerChannel = Value
            End Set
        End Property

        Public Property ChannelIndex As Integer Implements ITrigger.ChannelIndex
            Get
                Return _triggerIndex
            End Get
            Set(ByVal Value As Integer)
                _triggerIndex = Value
            End Set
        End Property

        ''' <summary>
        ''' The value is not checked against PossibleHysteresisValues.
        ''' </summary>
        Public Property HysteresisValue As Double Implements ITrigger.HysteresisValue
            Get
                Return _triggerHysteresis
            End Get
            Set(ByVal Value As Double)
                _triggerHysteresis = Value
            End Set
        End Property

        Public Property Level As Double Implements ITrigger.Level
            Get
                Return _triggerLevel
            End Get
            Set(ByVal Value As Double)
                _triggerLevel = Value
            End Set
        End Property

        ''' <summary>
        ''' Pre- and post-trigger lengths are unsigned, so negative lengths cannot be stored.
        ''' </summary>
        Public Property PostTriggerLength As UInteger Implements ITrigger.PostTriggerLength
            Get
                Return _postTriggerLength
            End Get
            Set(ByVal Value As UInteger)
                _postTriggerLength = Value
            End Set
        End Property

        Public Property PreTriggerLength As UInteger Implements ITrigger.PreTriggerLength
            Get
                Return _preTriggerLength
            End Get
            Set(ByVal Value As UInteger)
                _preTriggerLength = Value
            End Set
        End Property

        Public Property ReArm As Boolean Implements ITrigger.ReArm
            Get
                Return _triggerReArm
            End Get
            Set(ByVal Value As Boolean)
                _triggerReArm = Value
            End Set
        End Property

        Public Property Slope As Integer Implements ITrigger.Slope
            Get
                Return _TriggerSlope
            End Get
            Set(ByVal Value As Integer)
                _TriggerSlope = Value
            End Set
        End Property

        Public Property Units As String Implements ITrigger.Units
            Get
                Return _triggerUnits
            End Get
            Set(ByVal Value As String)
                _triggerUnits = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the list itself, so edits by callers change the list this device reports.
        ''' </summary>
        Public ReadOnly Property PossibleHysteresisValues As List(Of Double) Implements ITrigger.PossibleHysteresisValues
            Get
                Return _possibleHysteresisValues
            End Get
        End Property

        ''' <summary>
        ''' The storage and timed-storage properties that follow are likewise plain stored values,
        ''' except MaxThroughput and LocaltimeSupported, which compute their results.
        ''' </summary>
        Public Property RemoteStorageEnabled As Integer Implements IStorage.RemoteStorageEnabled
            Get
                Return _remoteStorageEnabled
            End Get
            Set(ByVal Value As Integer)
                _remoteStorageEnabled = Value
            End Set
        End Property

        Public Property RemoteStorageLevel As Integer Implements IStorage.RemoteStorageLevel
            Get
                Return _remoteStorageLevel
            End Get
            Set(ByVal Value As Integer)
                _remoteStorageLevel = Value
            End Set
        End Property

        Public Property VeiwerAvailable As Boolean Implements IStorage.VeiwerAvailable
            Get
                Return _viewerAvailable
            End Get
            Set(ByVal Value As Boolean)
                _viewerAvailable = Value
            End Set
        End Property

        ''' <summary>
        ''' Recomputed on every read from the current Enabled flags: 40,000 if any enabled channel
        ''' implements IFrequency, otherwise 160,000.
        ''' </summary>
        Public ReadOnly Property MaxThroughput() As Double Implements IStorage.MaxThroughput
            Get
                If _Channels.Exists(Function(c) c.Enabled AndAlso TypeOf c Is IFrequency) Then
                    Return MAX_THROUGHPUT_WITH_RATE
                Else
                    Return MAX_THROUGHPUT
                End If
            End Get
        End Property
        ''' <summary>
        ''' Both dates default to the time the object was created.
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

        ' DailyRecordFlag Property
        Public Property DailyRecordFlag As Boolean Implements ITimedStorage.DailyRecordFlag
            Get
                Return _dailyRecordFlag
            End Get
            Set(ByVal value As Boolean)
                _dailyRecordFlag = value
            End Set
        End Property

        ' TimedStorageFlag Property
        Public Property TimedStorageFlag As Boolean Implements ITimedStorage.TimedStorageFlag
            Get
                Return _timedStorageFlag
            End Get
            Set(ByVal value As Boolean)
                _timedStorageFlag = value
            End Set
        End Property

        ''' <summary>
        ''' Reflects the most recent LocaltimeSupported read; before the first read it returns true.
        ''' </summary>
        Public ReadOnly Property UTCSupportFlag() As Boolean Implements ITimedStorage.UTCSupportFlag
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

        ' Record on power up
        Public Property RecordOnPowerUp() As Boolean Implements IStorage.RecordOnPowerUp
            Get
                Return _recordOnPowerUpFlag
            End Get
            Set(ByVal Value As Boolean)
                _recordOnPowerUpFlag = Value
            End Set
        End Property

        'LocaltimeSupported
        Public ReadOnly Property LocaltimeSupported() As Boolean Implements IStorage.LocaltimeSupported
            Get
                ' Reading FirmwareRev may query the device. The string is compared numerically
                ' with 1.39, so "1.40" passes and "1.38" fails; an empty revision short-circuits
                ' to false.
                If FirmwareRev <> "" AndAlso FirmwareRev >= FIRMWARE_REV_UTC_SUPPORTED Then
                    _UTCSupportFlag = True
                Else
                    _UTCSupportFlag = False
                End If

                Return _UTCSupportFlag
            End Get
        End Property

        ' ChannelType Property
        Public Property ChannelType() As ChannelType Implements IEventRecorder.ChannelType
            Get
                Return _channelType
            End Get
            Set(ByVal Value As ChannelType)
                _channelType = Value
            End Set
        End Property

        ''' <summary>
        ''' Reads the serial number over UDP with its own connect, write, one-second wait and single
        ''' read, and returns an 8-character serial or an empty string. The connection is closed
        ''' afterwards even if it was open before the call.
        ''' </summary>
        Private Function GetSerialNumber() As String
            Dim serNumString As String = ""
            Dim convertString As String = ""
            Try
                serNumString = "info 6"
                Dim bView() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(serNumString)
                Try
                    DirectCast(_Connection, UDPConnection).Connect()
                    DirectCast(_Connection, UDPConnection).Write(bView, 0, Len(serNumString))
                    ' A fixed one-second pause gives the device time to answer before the single
                    ' read; there is no polling.
                    Thread.Sleep(1000)
                    Dim replyBytes(512) As Byte
                    ' Reads at most 16 bytes into the 513-byte buffer; VB array bounds are
                    ' inclusive, so (512) gives 513 elements.
                    Dim numCharsRead As Integer = CInt(DirectCast(_Connection, UDPConnection).Read(replyBytes, 0, 16))
                    serNumString = System.Text.ASCIIEncoding.ASCII.GetString(replyBytes, 0, numCharsRead)

                    ' The reply must hold at least 12 characters. The serial starts 7 characters
                    ' after the echoed "info 6" (6 characters plus one separator) and is 8
                    ' characters long; a reply too short for that makes Substring throw and the
                    ' result becomes empty.
                    If Len(serNumString) >= 12 Then
                        Try
                            Dim result As Integer = serNumString.IndexOf("info 6")
                            serNumString = serNumString.Substring(result + 7, 8)
                        Catch ex As Exception
                            serNumString = ""
                        End Try
                    Else
                        serNumString = ""
                    End If
                    convertString = serNumString
                Catch ex2 As Exception
                    logText = "Error in " & ex2.TargetSite.Name & vbNewLine & ex2.Message & vbNewLine & ex2.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                DirectCast(_Connection, UDPConnection).Disconnect()
                Return convertString

            Catch ex As Exception
                ' Failures outside the inner handler, such as the connection not being a
                ' UDPConnection when it is closed, set the device status to 2 and return whatever
                ' was gathered, normally an empty string.
                _status = 2
                Return convertString
            End Try

        End Function

        ''' <summary>
        ''' Writes the command through the _Connection field, reads up to the command length plus
        ''' returnLength characters, and returns the text that follows the echoed command and one
        ''' separator character. It returns an empty string if the reply is short, lacks the echo,
        ''' or the link is closed, and it neither opens nor closes the link.
        ''' </summary>
        Private Function SendCommandWithEcho1(ByVal myConnection As LibUSBConnection, ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String
            ' Send a command to the device with echo on.  First, flush the receivedData array in the myConnection.
            ' Second, send command to the DSPController.  Third, use a stopwatch to time the timeout.  
            ' When counterTimer exceeds readTimeout value call myConnection.
            ' myConnectionread to fill receivedData array in myConnection with characters through LF. 
            ' When myConnectiondll.read exits ascString is extracted from ReceivedData array 
            ' Fourth, return ascString (subscripted command string) from function.  Return 'timeout' in ascString reaches readTimeout value
            '
            ' Revision date: 4/8/10
            ' Testing History
            'state  - under testing 4/8/10
            'temp1  - under testing 4/8/10
            '
            ' Number of characters received from device is returned by the ‘Read’ command
            ' One or more characters received from the device are stored by ‘WelroVan_driver.dll’ in myConnection.ReceivedData array until ‘Read’ is called or array is full.
            '  When ‘Read’ is called, it returns characters until one of following conditions is met: number of characters returned by ‘Read’ equals nRead value in 
            ' ‘Receive’ callindividual.  timeoutValue msec is spent attempting to fill up the myConnection.ReceivedData array.
            Dim returnString As String = ""
            Dim SerNumberByteArray(512) As Byte
            Dim numCharsRead As Integer
            Dim inString As String = ""
            Dim commandString As String = command
            ' Expected reply length when the device echoes the command: "info 3" with returnLength
            ' 2 expects 8 characters.
            Dim numCharsInDevice As Integer = command.Length() + returnLength   ' eho on. 1 extra for space char 
            Dim bView() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(commandString)
            Try
                If DirectCast(_Connection, LibUSBConnection).IsConnected Then
                    DirectCast(_Connection, LibUSBConnection).Write(bView, 0, Len(commandString))
                    numCharsRead = DirectCast(_Connection, LibUSBConnection).Read(SerNumberByteArray, 0, numCharsInDevice)
                    inString = System.Text.ASCIIEncoding.ASCII.GetString(SerNumberByteArray, 0, numCharsRead)

                    If Len(inString) >= numCharsInDevice Then
                        ' Start of the payload: echo position plus echo length plus one separator.
                        ' The payload length then becomes everything from that start to the end of
                        ' the reply.
                        Dim result As Integer = inString.IndexOf(commandString) + commandString.Length + 1
                        If result > 0 Then
                            numCharsInDevice = inString.Length - result
                        End If
                        If inString.IndexOf(commandString) >= 0 Then returnString = inString.Substring(result, numCharsInDevice) Else returnString = ""
                    Else
                        returnString = ""
                    End If

                End If
            Catch ex2 As Exception
                logText = "Error in " & ex2.TargetSite.Name & vbNewLine & ex2.Message & vbNewLine & ex2.StackTrace
                SaveToLogFile(logFileName, logText)
                Dim errorString As String = ex2.Message
            End Try
            Return returnString
        End Function

        ''' <summary>
        ''' Public entry point for echoed commands. It picks the SendCommandEcho overload that
        ''' matches the connection's runtime type and returns an empty string for any other type or
        ''' after a logged exception. The USB hardware-revision query, both firmware queries, the
        ''' key query and the Ethernet check go through here.
        ''' </summary>
        Public Function SendCommandWithEcho(ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String _
            Implements IDevice.SendCommandWithEcho
            ' Send a command to the device with echo on. Note: LibUSB.MyConnection connection is established in LibUSBIO which 
            ' gets a list of connected USB devices including their connection info including an handle to connection
            Dim retString As String = ""
            Try
                ' Check for UDP connection here
                If TypeOf _Connection Is UDPConnection Then
                    retString = SendCommandEcho(DirectCast(_Connection, UDPConnection), command, returnLength, timeout)
                ElseIf TypeOf _Connection Is LibUSBConnection Then
                    retString = SendCommandEcho(DirectCast(_Connection, LibUSBConnection), command, returnLength, timeout)
                End If

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try

            Return retString
        End Function

        ''' <summary>
        ''' Asks for the hardware revision with "info 3", expecting 2 characters within 200 ms. It
        ''' opens the USB link if needed and closes it again only when it opened it, so a caller's
        ''' open connection stays open.
        ''' </summary>
        Private Function GetHardwareRev(ByVal myConnection As LibUSBConnection) As String
            Dim SerNumberByteArray(512) As Byte
            Dim serNumString As String = "info 3"
            Dim numCharsRead As Integer
            Dim bView() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(serNumString)
            Dim wasConnected As Boolean = False

            Try
                If (DirectCast(_Connection, LibUSBConnection).IsConnected = False) Then
                    DirectCast(_Connection, LibUSBConnection).Connect()
                Else
                    wasConnected = True
                End If

                serNumString = SendCommandWithEcho(serNumString, 2, 200)
                ' Trim drops surrounding whitespace, and the two Replace calls remove null
                ' characters and carriage returns anywhere in the reply, so "50" followed by nulls
                ' becomes "50".
                serNumString = serNumString.Trim
                serNumString = serNumString.Replace(vbNullChar, "")
                serNumString = serNumString.Replace(vbCr, "")


                If (wasConnected = False) Then
                    DirectCast(_Connection, LibUSBConnection).Disconnect()
                End If

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                serNumString = ""
            End Try

            Return serNumString

        End Function

        ''' <summary>
        ''' Reads the hardware revision by writing "info 3" and reading one 12-byte block directly,
        ''' without SendCommandWithEcho. It needs at least 9 characters and returns the 2 characters
        ''' after the echo and separator, or an empty string; the link is closed only if this method
        ''' opened it.
        ''' </summary>
        Private Function GetHardwareRev3(ByVal myConnection As LibUSBConnection) As String ' had to change this byref of function call when I moved this method 


            Dim SerNumberByteArray(512) As Byte
            Dim serNumString As String = "info 3"
            Dim numCharsRead As Integer
            Dim bView() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(serNumString)
            Dim wasConnected As Boolean = False

            Try


                If (DirectCast(_Connection, LibUSBConnection).IsConnected = False) Then

                    DirectCast(_Connection, LibUSBConnection).Connect()

                Else
                    wasConnected = True
                End If


                ' Send the command for the current hardware version
                DirectCast(_Connection, LibUSBConnection).Write(bView, 0, Len(serNumString))
                ' One read of at most 12 bytes; a reply split across reads is not reassembled.
                numCharsRead = DirectCast(_Connection, LibUSBConnection).Read(SerNumberByteArray, 0, 12)
                serNumString = System.Text.ASCIIEncoding.ASCII.GetString(SerNumberByteArray, 0, numCharsRead)

                If Len(serNumString) >= 9 Then
                    Dim result As Integer
                    Try
                        result = serNumString.IndexOf("info 3")
                        serNumString = serNumString.Substring(result + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        serNumString = ""
                    End Try

                Else
                    serNumString = ""
                End If
                If (wasConnected = False) Then
                    DirectCast(_Connection, LibUSBConnection).Disconnect()
                End If

            Catch ex2 As Exception
                logText = "Error in " & ex2.TargetSite.Name & vbNewLine & ex2.Message & vbNewLine & ex2.StackTrace
                SaveToLogFile(logFileName, logText)
                serNumString = ""
            End Try

            Return serNumString

        End Function

        ''' <summary>
        ''' UDP form of the revision query. On a closed link it sets the remote port, connects, and
        ''' sends a "port" command carrying the local port the socket was bound to. It then runs two
        ''' write-and-poll rounds, the second sending "info 3", and extracts the 2 revision
        ''' characters after the echo; the link is left open afterwards.
        ''' </summary>
        Private Function GetHardwareRev(ByVal myConnection As UDPConnection) As String

            Dim SerNumberByteArray(512) As Byte

            Dim serNumString As String = "info 3"

            Dim numCharsRead As Integer

            Dim bView() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(serNumString)


            Dim wasConnected As Boolean = False

            Dim myLocalIPEndPoint As New IPEndPoint(IPAddress.Any, 0)

            Dim data(512) As Byte


            Try
                If (myConnection.IsConnected = False) Then
                    wasConnected = False

                    myConnection.Port = 51235

                    myConnection.Connect()

                    ' The local port chosen when the socket was bound is read back here and
                    ' becomes the number in the "port" command.
                    myLocalIPEndPoint = CType(myConnection._UDPSocket.Client.LocalEndPoint, IPEndPoint)

                    serNumString = "port " + myLocalIPEndPoint.Port.ToString()

                    bView = System.Text.ASCIIEncoding.ASCII.GetBytes(serNumString)


                    myConnection.Write(bView, 0, Len(serNumString))
                Else

                    wasConnected = True

                End If

                ' Each poll round waits up to 200 ms for at least 9 bytes; setting timeOut to 0
                ' after a read ends the loop at once. Fewer than 9 bytes are left unread until the
                ' timeout expires.
                Dim timeOut As Integer = 200

                Dim watch As New Stopwatch()
                watch.Restart()


                ' On a freshly opened link bView still holds the port command, so that command is
                ' sent a second time here; on an already open link it holds "info 3".
                DirectCast(_Connection, UDPConnection).Write(bView, 0, Len(serNumString))

                While (watch.ElapsedMilliseconds < timeOut)
                    Dim available As Integer = DirectCast(_Connection, UDPConnection).Available

                    If (available >= 9) Then

                        numCharsRead = DirectCast(_Connection, UDPConnection).Read(data, 0, available)

                        ' Decodes the whole 513-byte buffer rather than only numCharsRead bytes,
                        ' so unused positions appear as null characters in the string.
                        serNumString = System.Text.ASCIIEncoding.ASCII.GetString(data)
                        timeOut = 0

                    End If
                End While


                ' Second round: the revision request itself, with a fresh 200 ms window.
                serNumString = "info 3"

                bView = System.Text.ASCIIEncoding.ASCII.GetBytes(serNumString)

                myConnection.Write(bView, 0, Len(serNumString))

                timeOut = 200

                watch.Restart()

                While (watch.ElapsedMilliseconds < timeOut)
                    Dim available As Integer = DirectCast(_Connection, UDPConnection).Available

                    If (available >= 9) Then

                        numCharsRead = DirectCast(_Connection, UDPConnection).Read(data, 0, available)

                        serNumString = System.Text.ASCIIEncoding.ASCII.GetString(data)
                        timeOut = 0

                    End If
                End While

                ' The revision is the 2 characters starting 7 past the echoed "info 3"; if the
                ' echo is missing, IndexOf gives -1 and the slice starts at position 6.
                If Len(serNumString) >= 9 Then
                    Dim result As Integer
                    Try
                        result = serNumString.IndexOf("info 3")
                        serNumString = serNumString.Substring(result + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        serNumString = ""
                    End Try

                Else
                    serNumString = ""
                End If

            Catch ex2 As Exception

                logText = "Error in " & ex2.TargetSite.Name & vbNewLine & ex2.Message & vbNewLine & ex2.StackTrace
                SaveToLogFile(logFileName, logText)
                ' Unlike the USB query, a failure returns the exception message, and HardwareRev
                ' caches that text for UDP connections.
                serNumString = ex2.Message
            End Try

            Return serNumString

        End Function

        ''' <summary>
        ''' Same connect, port announcement and two-round sequence as the UDP GetHardwareRev, with
        ''' the same 2-character extraction and the same exception-message result on failure.
        ''' </summary>
        Private Function GetHardwareRev2(ByVal myConnection As UDPConnection) As String

            Dim SerNumberByteArray(512) As Byte

            Dim serNumString As String = "info 3"

            Dim numCharsRead As Integer

            Dim bView() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(serNumString)


            Dim wasConnected As Boolean = False

            Dim myLocalIPEndPoint As New IPEndPoint(IPAddress.Any, 0)

            Dim data(512) As Byte


            Try
                If (myConnection.IsConnected = False) Then
                    wasConnected = False

                    myConnection.Port = 51235

                    myConnection.Connect()

                    myLocalIPEndPoint = CType(myConnection._UDPSocket.Client.LocalEndPoint, IPEndPoint)

                    serNumString = "port " + myLocalIPEndPoint.Port.ToString()

                    bView = System.Text.ASCIIEncoding.ASCII.GetBytes(serNumString)


                    myConnection.Write(bView, 0, Len(serNumString))
                Else

                    wasConnected = True

                End If

                Dim timeOut As Integer = 200

                Dim watch As New Stopwatch()
                watch.Restart()


                DirectCast(_Connection, UDPConnection).Write(bView, 0, Len(serNumString))

                While (watch.ElapsedMilliseconds < timeOut)
                    ' The first poll waits on _UDPListener's Available count while reading the
                    ' bytes through the connection.
                    Dim available As Integer = _UDPListener.Available

                    If (available >= 9) Then

                        numCharsRead = DirectCast(_Connection, UDPConnection).Read(data, 0, available)

                        serNumString = System.Text.ASCIIEncoding.ASCII.GetString(data)
                        timeOut = 0

                    End If
                End While


                serNumString = "info 3"

                bView = System.Text.ASCIIEncoding.ASCII.GetBytes(serNumString)

                myConnection.Write(bView, 0, Len(serNumString))
                watch.Restart()

                While (watch.ElapsedMilliseconds < timeOut)
                    Dim available As Integer = DirectCast(_Connection, UDPConnection).Available

                    If (available >= 9) Then

                        numCharsRead = DirectCast(_Connection, UDPConnection).Read(data, 0, available)

                        serNumString = System.Text.ASCIIEncoding.ASCII.GetString(data)
                        timeOut = 0

                    End If
                End While

                If Len(serNumString) >= 9 Then
                    Dim result As Integer
                    Try
                        result = serNumString.IndexOf("info 3")
                        serNumString = serNumString.Substring(result + 7, 2)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        serNumString = ""
                    End Try

                Else
                    serNumString = ""
                End If

            Catch ex2 As Exception

                logText = "Error in " & ex2.TargetSite.Name & vbNewLine & ex2.Message & vbNewLine & ex2.StackTrace
                SaveToLogFile(logFileName, logText)
                serNumString = ex2.Message
            End Try

            Return serNumString

        End Function

        ''' <summary>
        ''' Firmware revision over UDP: sends "info 2" for 2 characters, cleans the reply, and turns
        ''' it from hexadecimal hundredths into a two-decimal string. The link is opened if needed
        ''' and closed only if this method opened it.
        ''' </summary>
        Private Function GetFirmwareRev(ByVal myConnection As UDPConnection) As String

            Dim SerNumberByteArray(512) As Byte

            Dim serNumString As String = "info 2"

            Dim numCharsRead As Integer

            Dim bView() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(serNumString)

            Dim wasConnected As Boolean = False


            Try

                If (DirectCast(_Connection, UDPConnection).IsConnected = False) Then

                    DirectCast(_Connection, UDPConnection).Connect()

                Else
                    wasConnected = True
                End If

                ' Send the command for the current firmware version
                serNumString = SendCommandWithEcho(serNumString, 2, 200)

                serNumString = serNumString.Trim
                serNumString = serNumString.Replace(vbNullChar, "")
                serNumString = serNumString.Replace(vbCr, "")
                ' Example: a reply of "8B" parses to 139 and becomes "1.39". An empty or
                ' non-hexadecimal reply parses to 0 and becomes "0.00", which FirmwareRev treats
                ' as a failed read on USB and clears.
                serNumString = (Val("&H" + serNumString) / 100).ToString("F2")


                If (wasConnected = False) Then
                    DirectCast(_Connection, UDPConnection).Disconnect()
                End If

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                serNumString = ""
            End Try

            Return serNumString

        End Function

        ''' <summary>
        ''' USB counterpart of the firmware query, with the same parsing and the same rule of
        ''' closing the link only when this method opened it.
        ''' </summary>
        Private Function GetFirmwareRev(ByVal myConnection As LibUSBConnection) As String

            Dim SerNumberByteArray(512) As Byte

            Dim serNumString As String = "info 2"

            Dim numCharsRead As Integer

            Dim bView() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(serNumString)

            Dim wasConnected As Boolean = False


            Try

                If (DirectCast(_Connection, LibUSBConnection).IsConnected = False) Then

                    DirectCast(_Connection, LibUSBConnection).Connect()

                Else
                    wasConnected = True
                End If

                ' Send the command for the current firmware version
                serNumString = SendCommandWithEcho(serNumString, 2, 200)

                serNumString = serNumString.Trim
                serNumString = serNumString.Replace(vbNullChar, "")
                serNumString = serNumString.Replace(vbCr, "")
                serNumString = (Val("&H" + serNumString) / 100).ToString("F2")


                If (wasConnected = False) Then
                    DirectCast(_Connection, LibUSBConnection).Disconnect()
                End If

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                serNumString = ""
            End Try

            Return serNumString

        End Function

        ''' <summary>
        ''' Asks for the 16-character key with "info 4". Only a USB link is opened and closed here;
        ''' a UDP link is used in whatever state it is in. Any exception returns an empty string, so
        ''' Key queries again on its next read.
        ''' </summary>
        Private Function GetKey() As String

            Dim SerNumberByteArray(512) As Byte

            Dim serNumString As String = "info 4"

            Dim numCharsRead As Integer

            Dim bView() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(serNumString)

            Dim wasConnected As Boolean = False

            Try

                If (TypeOf _Connection Is LibUSBConnection) Then

                    If (DirectCast(_Connection, LibUSBConnection).IsConnected = False) Then

                        DirectCast(_Connection, LibUSBConnection).Connect()

                    Else
                        wasConnected = True
                    End If

                End If

                ' Send the command for the current key
                serNumString = SendCommandWithEcho(serNumString, 16, 200)

                'Actual current key will not contain "info " so the command will be echoed back to the host.

                If (TypeOf _Connection Is LibUSBConnection) Then

                    If (wasConnected) Then
                        ' do nothing...this is how we tried to get the current key in the interface without messing up the flow.
                    Else
                        DirectCast(_Connection, LibUSBConnection).Disconnect()

                    End If
                End If

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                serNumString = ""
            End Try

            Return serNumString

        End Function

        ''' <summary>
        ''' Reads the key by writing "info 4" directly and reading one block, then takes 16
        ''' characters after the echo and separator. A reply shorter than 24 characters gives an
        ''' empty string, and the link is closed only if this method opened it.
        ''' </summary>
        Private Function GetKey1() As String


            Dim SerNumberByteArray(512) As Byte

            Dim serNumString As String = "info 4"

            Dim numCharsRead As Integer

            Dim bView() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(serNumString)

            Dim wasConnected As Boolean = False

            Dim responseStringByte As String

            Try

                If (DirectCast(_Connection, LibUSBConnection).IsConnected = False) Then

                    wasConnected = False
                    DirectCast(_Connection, LibUSBConnection).Connect()
                Else
                    wasConnected = True


                End If

                ' Send the command for the current key
                DirectCast(_Connection, LibUSBConnection).Write(bView, 0, Len(serNumString))

                numCharsRead = CInt(DirectCast(_Connection, LibUSBConnection).Read(SerNumberByteArray, 0, 5)) '"info 4"+sp+ chr% + chr% + chr% + chr% + chr%

                responseStringByte = System.Text.ASCIIEncoding.ASCII.GetString(SerNumberByteArray, 0, numCharsRead)


                If Len(responseStringByte) >= 16 + 8 Then
                    Try


                        Dim result As Integer = responseStringByte.IndexOf("info 4")
                        responseStringByte = responseStringByte.Substring(result + 7, 16)
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        responseStringByte = ""
                    End Try
                Else
                    responseStringByte = ""
                End If

                If (wasConnected = False) Then
                    DirectCast(_Connection, LibUSBConnection).Disconnect()
                End If

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                responseStringByte = ""
            End Try

            Return responseStringByte

        End Function

        ''' <summary>
        ''' Analog input channel with a single ±10 V range and signed 16-bit raw data. Its
        ''' byte-sized settings (acquisitionMode, gGainIndex, physicalChannel and the rest) are set
        ''' by the constructors and restored by Initialize, and changedFlag starts true in both.
        ''' </summary>
        Private Class DI2160AnalogIn
            Implements IChannel
            Implements IAnalogVoltage
            Implements IIn
            Implements ISensor

            Implements IWelrovanChannel

            Private _number As Integer

            ''' <summary>
            ''' Raw sample range of a signed 16-bit value.
            ''' </summary>
            Private _dataRange As New Range(Of Double)(-32768, 32767)

            Private _enabled As Boolean = False

            Private _oversamplingFactor As Double = 0

            Private _oversamplingMethod As KeyValuePair(Of Integer, String)

            Private _sampleRate As Double = 1

            Private _supportedTypes As New List(Of Type)

            Private _available As Boolean = True

            Private _inputRange As New Range(Of Double)(-10.0, 10.0)

            Private _possibleInputRanges As New List(Of Range(Of Double))

            Private _sensorInputRange As New Range(Of Double)(-10.0, 10.0)

            Private _sensorOutputRange As New Range(Of Double)(-10.0, 10.0)

            Private _sensorOutputUnits As String = "Volts"

            Private _sensorInputUnits As String = "Volts"


            Private _annotation As String = " "

            ''' <summary>
            ''' Reporting modes keyed by code. ElementAt(1) in the constructors and in Initialize
            ''' picks the second entry as written here, code 0 "Average/CIC".
            ''' </summary>
            Private _possibleOversamplingModes As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String) From {{8, "Last Point"}, _
                                                                                                                             {0, "Average/CIC"}, _
                                                                                                                             {1, "Max"}, _
                                                                                                                             {2, "Min"}
                                                                                                                            }

            Private _units As String = "Volts"

            ''' <summary>
            ''' Sensor slope and offset, default 1 and 0; this class only stores and returns them.
            ''' </summary>
            Private _m As Double = 1.0
            Private _b As Double = 0.0


            Private _changedFlag As Boolean = False
            Private _windowSlope As Single = 1.0
            Private _windowOffset As Single = 0F
            ''' <summary>
            ''' These field initializers are overwritten by the constructors, which derive the scale
            ''' from the input range.
            ''' </summary>
            Private _euSlope As Double = 0.001220703125
            Private _euOffset As Double = 0.0
            Private _engineeringUnits As String = "Volts"
            Private _physicalChannel As Integer = 1
            Private _mvFullScaleIndex As Integer = 1
            Private _gainIndex As Integer = 0
            Private _acquisitionMode As Integer = 1
            Private _thermocoupleIndex As Integer = 0

            Private _inputRangeIndex As Integer = 0
            Private _possibleGainIndexes As New List(Of Integer) From {0}

            ''' <summary>
            ''' The channel number doubles as the physical channel. The constructor sets
            ''' _acquisitionMode to 0, replacing the field default of 1.
            ''' </summary>
            Public Sub New(ByVal number As Integer)
                _number = number

                ' Also, the possible ranges and hysteresis values are common for all channels.
                _possibleInputRanges.Add(New Range(Of Double)(-10.0R, 10.0R))
                _supportedTypes.Add(GetType(DI2160AnalogIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0F
                _windowOffset = 0F
                ' Scale from the input span: (10 − (−10)) / 16384 = 0.001220703125 per count.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                ' Offset from the range midpoint: (10 + (−10)) / 32768 = 0 for this symmetric
                ' range.
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Volts"
                _physicalChannel = number
                _mvFullScaleIndex = 1
                _gainIndex = 0
                _acquisitionMode = 0
                _thermocoupleIndex = 0
            End Sub

            ''' <summary>
            ''' Number reads _number, which is still 0 at this point, so a channel built this way
            ''' has number 0 and physical channel 0.
            ''' </summary>
            Public Sub New()
                _number = Number
                ' Also, the possible ranges and hysteresis values are common for all channels.
                _possibleInputRanges.Add(New Range(Of Double)(-10.0R, 10.0R))
                _supportedTypes.Add(GetType(DI2160AnalogIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0F
                _windowOffset = 0F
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
            ''' Restores every default the constructor sets and additionally copies the input range
            ''' into both sensor ranges. Returns 0, or -1 after a logged exception.
            ''' </summary>
            Public Function Initialize() As Integer Implements IChannel.Initialize
                ' This initializes the channel
                Dim retVal As Integer = 0
                Try
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRange.Maximum = _possibleInputRanges(0).Maximum
                    _inputRange.Minimum = _possibleInputRanges(0).Minimum
                    _windowSlope = 1.0F
                    _windowOffset = 0F
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 'DQS_FULL_SCALE_OUTPUT_VALUE_RD_DEVICES
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768 'DQS_FULL_SCALE_OUTPUT_VALUE_RD_DEVICES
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
                    retVal = -1
                    logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return retVal
            End Function

            Public ReadOnly Property DataRange As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IChannel.DataRange
                Get
                    Return _dataRange
                End Get
            End Property

            Public Property Enabled As Boolean Implements IChannel.Enabled
                Get
                    Return _enabled
                End Get
                Set(ByVal Value As Boolean)
                    _enabled = Value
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
                Set(ByVal Value As Double)
                    _oversamplingFactor = Value
                End Set
            End Property

            Public Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal Value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = Value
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
                    ' Count is the number of characters. Longer unit strings are cut to their
                    ' first 5 characters, while shorter ones are stored unpadded, unlike
                    ' engineeringUnits.
                    If value.Count > 5 Then
                        Dim newUnits As String = value.Substring(0, 5)
                        _units = newUnits
                    Else
                        _units = value
                    End If
                End Set
            End Property

            Public ReadOnly Property SupportedTypes As List(Of Type) Implements IChannel.SupportedTypes
                Get
                    Dim retList As New List(Of Type)(_supportedTypes)
                    Return retList
                End Get
            End Property

            ''' <summary>
            ''' -CInt(True) is -(-1) = 1 and -CInt(False) is 0, so the interface sees 1 for an
            ''' available channel.
            ''' </summary>
            Public ReadOnly Property Available As Integer Implements IIn.Available
                Get
                    Return -CInt(_available)
                End Get
            End Property

            ''' <summary>
            ''' Only indexes inside PossibleInputRanges are accepted. This channel has one range, so
            ''' 0 is the only value kept and any other is ignored.
            ''' </summary>
            Public Property InputRangeIndex() As Integer Implements IIn.InputRangeIndex
                ' This property is tied to the transducer type combobox on the Channels form
                Get
                    Return _inputRangeIndex
                End Get
                Set(ByVal value As Integer)
                    If value >= 0 And value < PossibleInputRanges.Count Then
                        _inputRangeIndex = value
                    End If
                End Set
            End Property

            Public Property InputRange As Range(Of Double) Implements IIn.InputRange
                Get
                    ' The getter refreshes the shared range object from the selected index on each
                    ' read; the setter ignores its value.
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
            ''' Both sensor setters copy the bounds into the existing range object instead of
            ''' replacing it, so references handed out earlier see the new values.
            ''' </summary>
            Public Property SensorInputRange As Range(Of Double) Implements ISensor.SensorInputRange
                Get
                    Return _sensorInputRange
                End Get
                Set(value As Range(Of Double))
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
                Set(value As Boolean)
                    _changedFlag = value
                End Set
            End Property

            ''' <summary>
            ''' The byte is stored in an Integer field and converted back with CByte on read.
            ''' </summary>
            Public Property acquisitionMode() As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return CByte(_acquisitionMode)
                End Get
                Set(Value As Byte)
                    _acquisitionMode = Value And &HFF
                End Set
            End Property

            Public Property gGainIndex() As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    ' Reads the gain code from _possibleGainIndexes at the current range index,
                    ' not from _gainIndex; with the single entry 0 it returns 0.
                    Return CByte(_possibleGainIndexes(_inputRangeIndex))
                End Get

                Set(Value As Byte)

                    ' Looks the code up in _possibleGainIndexes and selects that position as the
                    ' range index. After a full loop without a match, i equals Count and is reset
                    ' to 0, so an unknown code such as 5 selects range 0. The range bounds are
                    ' refreshed afterwards in either case.
                    Dim i As Integer = 0
                    _gainIndex = Value And &HFFFF
                    For i = 0 To _possibleGainIndexes.Count - 1 Step 1
                        If (_gainIndex = _possibleGainIndexes.Item(i)) Then Exit For
                    Next
                    If i >= _possibleGainIndexes.Count Then i = 0
                    _inputRangeIndex = i
                    _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                    _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
                End Set
            End Property

            Public Property engineeringUnits() As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(Value As String)

                    ' Forces exactly 5 characters: "V" becomes "V" plus 4 spaces, an empty string
                    ' becomes 5 spaces, and "Voltage" becomes "Volta".
                    If (Value.Length > 5) Then
                        _engineeringUnits = Value.Substring(0, 5)
                    ElseIf (Value.Length < 1) Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = Value & Space(5 - Value.Length)
                    End If
                End Set
            End Property

            Public Property euOffset() As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(Value As Double)
                    _euOffset = Value
                End Set
            End Property

            Public Property euSlope() As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(Value As Double)
                    _euSlope = Value
                End Set
            End Property

            Public Property mvFullScale() As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return CByte(_mvFullScaleIndex)
                End Get
                Set(Value As Byte)
                    _mvFullScaleIndex = Value And &HFF
                End Set
            End Property

            Public Property physicalChannel() As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return CByte(_physicalChannel)
                End Get
                Set(Value As Byte)
                    _physicalChannel = Value And &HFF
                End Set
            End Property

            Public Property thermocoupleType() As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return CByte(_thermocoupleIndex)
                End Get
                Set(Value As Byte)
                    _thermocoupleIndex = Value And &HFF
                End Set
            End Property

            Public Property windowOFfset() As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(Value As Single)
                    _windowOffset = Value
                End Set
            End Property
            Public Property windowSlope() As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return _windowSlope
                End Get
                Set(Value As Single)
                    _windowSlope = Value
                End Set
            End Property
            ''' <summary>
            ''' Always reports false and ignores writes; useNewGainFlag and unipolarFlag behave the
            ''' same way.
            ''' </summary>
            Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
                ' Range and Gain settings moved to channel properties
                Get
                    Return False
                End Get
                Set(value As Boolean)
                End Set
            End Property

            Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
                ' Range and Gain settings moved to channel properties
                Get
                    Return False
                End Get
                Set(value As Boolean)
                End Set
            End Property

            Public Property unipolarFlag As Boolean Implements IAnalogVoltage.unipolarFlag
                ' Range and Gain settings moved to channel properties
                Get
                    Return False
                End Get
                Set(value As Boolean)
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Digital input channel with a fixed raw range of −128 to 128, ports 0 to 6 and the unit
        ''' text "LSB  ". The Units, InputRangeIndex and acquisitionMode setters ignore their
        ''' values.
        ''' </summary>
        Private Class DI2160DigitalIn
            Implements IChannel
            Implements IDigital
            Implements IIn
            Implements IWelrovanChannel

            Private _number As Integer

            Private _priberoRange As New Range(Of Double)(-32768, 32767)

            Private _enabled As Boolean = False

            Private _oversamplingFactor As Double = 0

            Private _oversamplingMethod As KeyValuePair(Of Integer, String)

            Private _sampleRate As Double = 1


            Private _supportedTypes As New List(Of Type)

            Private _available As Boolean = True

            Private _inputRange As New Range(Of Double)(-128.0, 128.0)

            Private _possibleInputRanges As New List(Of Range(Of Double))

            Private _iODirection As Integer = Nothing

            Private _annotation As String = " "

            Private _possibleOversamplingModes As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String) From {{8, "Last Point"}, _
                                                                                                                             {0, "Average/CIC"}, _
                                                                                                                             {1, "Max"}, _
                                                                                                                             {2, "Min"}
                                                                                                                            }
            Private _units As String = "LSB  "

            ''' <summary>
            ''' This range object is returned, and replaced by reference, through the Ports
            ''' property.
            ''' </summary>
            Private _ports As New Range(Of Integer)(0, 6)

            Private _changedFlag As Boolean = False
            Private _windowSlope As Single = 1.0
            Private _windowOffset As Single = 0F
            Private _euSlope As Double = 0.001220703125
            Private _euOffset As Double = 0.0
            Private _engineeringUnits As String = "LSB  "
            Private _physicalChannel As Integer = 9
            Private _mvFullScaleIndex As Integer = 0
            Private _gainIndex As Integer = 0
            Private _acquisitionMode As Integer = 40
            Private _thermocoupleIndex As Integer = 0

            Public Sub New(ByVal number As Integer)
                _number = number

                ' Also, the possible ranges and hysteresis values are common for all channels.
                _possibleInputRanges.Add(New Range(Of Double)(-128.0, 128.0))
                _supportedTypes.Add(GetType(DI2160DigitalIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0F
                _windowOffset = 0F
                ' (128 − (−128)) / 16384 = 0.015625 per count, and the symmetric range gives an
                ' offset of 0.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "LSB  "
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = 40
                _thermocoupleIndex = 0
            End Sub

            ''' <summary>
            ''' This form never assigns _number, so Number and the physical channel are both 0.
            ''' </summary>
            Public Sub New()
                ' Also, the possible ranges and hysteresis values are common for all channels.
                _possibleInputRanges.Add(New Range(Of Double)(-128.0, 128.0))
                _supportedTypes.Add(GetType(DI2160DigitalIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0F
                _windowOffset = 0F
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "LSB  "
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 0
                _acquisitionMode = 40
                _thermocoupleIndex = 0
            End Sub

            Public Function Initialize() As Integer Implements IChannel.Initialize
                ' This initializes the channel
                Dim retVal As Integer = 0
                Try
                    _iODirection = 0
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRange.Maximum = _possibleInputRanges(0).Maximum
                    _inputRange.Minimum = _possibleInputRanges(0).Minimum
                    _windowSlope = 1.0F
                    _windowOffset = 0F
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 'DQS_FULL_SCALE_OUTPUT_VALUE_RD_DEVICES
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768 'DQS_FULL_SCALE_OUTPUT_VALUE_RD_DEVICES
                    _engineeringUnits = "LSB  "
                    _physicalChannel = Number
                    _mvFullScaleIndex = 0
                    _gainIndex = 0
                    _acquisitionMode = 40
                    _thermocoupleIndex = 0

                Catch ex As Exception
                    retVal = -1
                    logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return retVal
            End Function

            Public ReadOnly Property DataRange As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IChannel.DataRange
                Get
                    Return _priberoRange
                End Get
            End Property

            Public Property Enabled As Boolean Implements IChannel.Enabled
                Get
                    Return _enabled
                End Get
                Set(ByVal Value As Boolean)
                    _enabled = Value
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
                Set(ByVal Value As Double)
                    _oversamplingFactor = Value
                End Set
            End Property

            Public Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal Value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = Value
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

            Public ReadOnly Property SupportedTypes As List(Of Type) Implements IChannel.SupportedTypes
                Get
                    Dim retList As New List(Of Type)(_supportedTypes)
                    Return retList
                End Get
            End Property


            ''' <summary>
            ''' Direction is stored as set; the counter and frequency channels ignore writes to it.
            ''' </summary>
            Public Property Direction As Integer Implements IDigital.Direction
                Get
                    Return _iODirection
                End Get
                Set(ByVal Value As Integer)
                    _iODirection = Value
                End Set
            End Property

            Public ReadOnly Property Available As Integer Implements IIn.Available
                Get
                    Return -CInt(_available)
                End Get
            End Property

            ''' <summary>
            ''' Fixed at 0, since the channel has only one range.
            ''' </summary>
            Public Property InputRangeIndex() As Integer Implements IIn.InputRangeIndex
                Get
                    Return 0
                End Get
                Set(ByVal value As Integer)
                    ' relevant only for other type channels ignore
                End Set
            End Property

            ''' <summary>
            ''' Unlike the analog channel, the setter here copies new bounds into the stored range
            ''' object.
            ''' </summary>
            Public Property InputRange As Range(Of Double) Implements IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _inputRange.Maximum = value.Maximum
                    _inputRange.Minimum = value.Minimum
                End Set
            End Property

            Public Property Ports As Range(Of Integer) Implements IDigital.Ports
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

            Public Property changedFlag As Boolean Implements IWelrovanChannel.changedFlag
                Get
                    Return _changedFlag
                End Get
                Set(value As Boolean)
                    _changedFlag = value
                End Set
            End Property

            ''' <summary>
            ''' Fixed at 40 by the constructors and Initialize; writes are ignored.
            ''' </summary>
            Public Property acquisitionMode() As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return CByte(_acquisitionMode)
                End Get
                Set(Value As Byte)
                End Set
            End Property

            ''' <summary>
            ''' Reads and writes _gainIndex directly; the &amp;HFFFF mask keeps the whole byte.
            ''' </summary>
            Public Property gGainIndex() As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    Return CByte(_gainIndex)
                End Get
                Set(Value As Byte)
                    _gainIndex = Value And &HFFFF
                End Set
            End Property

            Public Property engineeringUnits() As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(Value As String)

                    If (Value.Length > 5) Then
                        _engineeringUnits = Value.Substring(0, 5)
                    ElseIf (Value.Length < 1) Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = Value & Space(5 - Value.Length)
                    End If
                End Set
            End Property

            Public Property euOffset() As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(Value As Double)
                    _euOffset = Value
                End Set
            End Property

            Public Property euSlope() As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(Value As Double)
                    _euSlope = Value
                End Set
            End Property

            Public Property mvFullScale() As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return CByte(_mvFullScaleIndex)
                End Get
                Set(Value As Byte)
                    _mvFullScaleIndex = Value And &HFF
                End Set
            End Property

            Public Property physicalChannel() As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return CByte(_physicalChannel)
                End Get
                Set(Value As Byte)
                    _physicalChannel = Value And &HFF
                End Set
            End Property

            Public Property thermocoupleType() As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return CByte(_thermocoupleIndex)
                End Get
                Set(Value As Byte)
                    _thermocoupleIndex = Value And &HFF
                End Set
            End Property

            Public Property windowOFfset() As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(Value As Single)
                    _windowOffset = Value
                End Set
            End Property
            Public Property windowSlope() As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return _windowSlope
                End Get
                Set(Value As Single)
                    _windowSlope = Value
                End Set
            End Property
            Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
                ' Range and Gain settings moved to channel properties
                Get
                    Return False
                End Get
                Set(value As Boolean)
                End Set
            End Property

            Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
                ' Range and Gain settings moved to channel properties
                Get
                    Return False
                End Get
                Set(value As Boolean)
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Counter input channel on port 3 with a raw range of 0 to 65,536 and the unit "Cnts".
        ''' Units, Direction, InputRange, InputRangeIndex, acquisitionMode and gGainIndex ignore
        ''' writes, and Reset does nothing.
        ''' </summary>
        Private Class DI2160CounterIn
            Implements IChannel
            Implements IDigital
            Implements IIn
            Implements ICounter
            Implements IWelrovanChannel

            Private _number As Integer

            Private _dataRange As New Range(Of Double)(-32768, 32767)

            Private _enabled As Boolean = False

            Private _oversamplingFactor As Double = 0

            Private _oversamplingMethod As KeyValuePair(Of Integer, String)

            Private _sampleRate As Double = 1


            Private _supportedTypes As New List(Of Type)

            Private _available As Boolean = True

            Private _inputRange As New Range(Of Double)(0.0, 65536.0)

            Private _possibleInputRanges As New List(Of Range(Of Double))

            Private _iODirection As Integer

            Private _annotation As String = " "

            Private _possibleOversamplingModes As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String) From {{8, "Last Point"}, _
                                                                                                                             {0, "Average/CIC"}, _
                                                                                                                             {1, "Max"}, _
                                                                                                                             {2, "Min"}
                                                                                                                            }

            Private _units As String = "Cnts"
            ''' <summary>
            ''' A single-port range: port 3 only.
            ''' </summary>
            Private _ports As New Range(Of Integer)(3, 3)

            Private _changedFlag As Boolean = False
            Private _windowSlope As Single = 1.0
            Private _windowOffset As Single = 0F
            Private _euSlope As Double = 0.001220703125
            Private _euOffset As Double = 0.0
            Private _engineeringUnits As String = "Cnts"
            Private _physicalChannel As Integer = 1
            Private _mvFullScaleIndex As Integer = 0
            Private _gainIndex As Integer = 16
            Private _acquisitionMode As Integer = 102
            Private _thermocoupleIndex As Integer = 0

            Public Sub New(ByVal number As Integer)
                _number = number

                ' Also, the possible ranges and hysteresis values are common for all channels.
                _possibleInputRanges.Add(New Range(Of Double)(0.0, 65536.0))
                _supportedTypes.Add(GetType(DI2160CounterIn))
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)

                _iODirection = 0
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0F
                _windowOffset = 0F
                ' (65,536 − 0) / 16384 = 4 per count and (65,536 + 0) / 32768 = 2 as offset,
                ' because this range is not centred on zero.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                ' Assigned directly, so this 4-character unit is not padded to 5 characters as the
                ' engineeringUnits setter would pad it.
                _engineeringUnits = "Cnts"
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = 16
                _acquisitionMode = 102
                _thermocoupleIndex = 0
            End Sub

            ''' <summary>
            ''' Like the digital channel, this form leaves _number at 0, so the physical channel
            ''' becomes 0.
            ''' </summary>
            Public Sub New()
                ' Also, the possible ranges and hysteresis values are common for all channels.
                _possibleInputRanges.Add(New Range(Of Double)(0.0, 65536.0))
                _supportedTypes.Add(GetType(DI2160CounterIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange.Maximum = _possibleInputRanges(0).Maximum
                _inputRange.Minimum = _possibleInputRanges(0).Minimum
                _windowSlope = 1.0F
                _windowOffset = 0F
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768
                _engineeringUnits = "Cnts"
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 16
                _acquisitionMode = 102
                _thermocoupleIndex = 0
            End Sub

            Public Function Initialize() As Integer Implements IChannel.Initialize
                ' This initializes the channel
                Dim retVal As Integer = 0
                Try
                    _iODirection = 0
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRange.Maximum = _possibleInputRanges(0).Maximum
                    _inputRange.Minimum = _possibleInputRanges(0).Minimum
                    _windowSlope = 1.0F
                    _windowOffset = 0F
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 'DQS_FULL_SCALE_OUTPUT_VALUE_RD_DEVICES
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768 'DQS_FULL_SCALE_OUTPUT_VALUE_RD_DEVICES
                    _engineeringUnits = "Cnts"
                    _physicalChannel = Number
                    _mvFullScaleIndex = 0
                    _gainIndex = 16
                    _acquisitionMode = 102
                    _thermocoupleIndex = 0

                Catch ex As Exception
                    retVal = -1
                    logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return retVal
            End Function

            Public ReadOnly Property DataRange As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IChannel.DataRange
                Get
                    Return _dataRange
                End Get
            End Property

            Public Property Enabled As Boolean Implements IChannel.Enabled
                Get
                    Return _enabled
                End Get
                Set(ByVal Value As Boolean)
                    _enabled = Value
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
                Set(ByVal Value As Double)
                    _oversamplingFactor = Value
                End Set
            End Property

            Public Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal Value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = Value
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
            ''' Writes are ignored, so the unit stays "Cnts".
            ''' </summary>
            Public Property Units() As String Implements IChannel.Units
                Get
                    Return _units
                End Get
                Set(ByVal value As String)
                End Set
            End Property
            Public ReadOnly Property SupportedTypes As List(Of Type) Implements IChannel.SupportedTypes
                Get
                    Dim retList As New List(Of Type)(_supportedTypes)
                    Return retList
                End Get
            End Property

            Public Property Direction As Integer Implements IDigital.Direction
                Get
                    Return _iODirection
                End Get
                Set(ByVal Value As Integer)
                End Set
            End Property


            Public ReadOnly Property Available As Integer Implements IIn.Available
                Get
                    Return -CInt(_available)
                End Get
            End Property

            Public Property InputRangeIndex() As Integer Implements IIn.InputRangeIndex
                Get
                    Return 0
                End Get
                Set(ByVal value As Integer)
                    ' relevant only for other type channels ignore
                End Set
            End Property

            Public Property InputRange As Range(Of Double) Implements IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))

                End Set
            End Property

            Public Property Ports As Range(Of Integer) Implements IDigital.Ports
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

            ''' <summary>
            ''' Does nothing; this class holds no count to clear.
            ''' </summary>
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

            Public Property acquisitionMode() As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return CByte(_acquisitionMode)
                End Get
                Set(Value As Byte)
                End Set
            End Property

            Public Property gGainIndex() As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    Return CByte(_gainIndex)
                End Get
                Set(Value As Byte)
                End Set
            End Property

            Public Property engineeringUnits() As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(Value As String)

                    If (Value.Length > 5) Then
                        _engineeringUnits = Value.Substring(0, 5)
                    ElseIf (Value.Length < 1) Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = Value & Space(5 - Value.Length)
                    End If
                End Set
            End Property

            Public Property euOffset() As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(Value As Double)
                    _euOffset = Value
                End Set
            End Property

            Public Property euSlope() As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(Value As Double)
                    _euSlope = Value
                End Set
            End Property

            Public Property mvFullScale() As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return CByte(_mvFullScaleIndex)
                End Get
                Set(Value As Byte)
                    _mvFullScaleIndex = Value And &HFF
                End Set
            End Property

            Public Property physicalChannel() As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return CByte(_physicalChannel)
                End Get
                Set(Value As Byte)
                    _physicalChannel = Value And &HFF
                End Set
            End Property

            Public Property thermocoupleType() As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return CByte(_thermocoupleIndex)
                End Get
                Set(Value As Byte)
                    _thermocoupleIndex = Value And &HFF
                End Set
            End Property

            Public Property windowOFfset() As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(Value As Single)
                    _windowOffset = Value
                End Set
            End Property
            Public Property windowSlope() As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return _windowSlope
                End Get
                Set(Value As Single)
                    _windowSlope = Value
                End Set
            End Property
            Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
                ' Range and Gain settings moved to channel properties
                Get
                    Return False
                End Get
                Set(value As Boolean)
                End Set
            End Property

            Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
                ' Range and Gain settings moved to channel properties
                Get
                    Return False
                End Get
                Set(value As Boolean)
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Frequency input channel on port 2 with ten selectable full-scale ranges from 10,000 Hz
        ''' down to 10 Hz. _frequencyIndex maps rates to gain codes, and _possibleGainIndexes holds
        ''' the code for each range position, which is how Rate and gGainIndex relate a rate or code
        ''' to a range.
        ''' </summary>
        Private Class DI2160FrequencyIn
            Implements IChannel
            Implements IIn
            Implements IFrequency
            Implements IDigital
            Implements IWelrovanChannel

            Private _number As Integer

            Private _dataRange As New Range(Of Double)(-32768, 32767)

            Private _enabled As Boolean = False

            Private _oversamplingFactor As Double = 0

            Private _oversamplingMethod As KeyValuePair(Of Integer, String)

            Private _sampleRate As Double = 1


            Private _supportedTypes As New List(Of Type)

            Private _available As Boolean = True

            Private _inputRange As New Range(Of Double)(0.0, 65536.0)

            Private _iODirection As Integer

            ''' <summary>
            ''' The default rate of 10,000 matches the default gain code 3, which _frequencyIndex
            ''' assigns to 10,000.
            ''' </summary>
            Private _rate As Double = 10000

            Private _possibleFrequencyRanges As New List(Of Range(Of Double))

            Private _annotation As String = " "

            Private _possibleOversamplingModes As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String) From {{8, "Last Point"}, _
                                                                                                                             {0, "Average/CIC"}, _
                                                                                                                             {1, "Max"}, _
                                                                                                                             {2, "Min"}
                                                                                                                            }

            ''' <summary>
            ''' Twelve rates map to codes 1 to 12. Only codes 3 to 12 appear in
            ''' _possibleGainIndexes, so the rates 50,000 and 20,000 have codes without a matching
            ''' range.
            ''' </summary>
            Private _frequencyIndex As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer) From {{50000, 1}, _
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
                                                                                                                   {10, 12}
                                                                                                                  }

            Private _units As String = "Hz"
            Private _ports As New Range(Of Integer)(2, 2)
            Private _changedFlag As Boolean = False
            Private _windowSlope As Single = 1.0
            Private _windowOffset As Single = 0F
            Private _euSlope As Double = 0.001220703125
            Private _euOffset As Double = 0.0
            Private _engineeringUnits As String = "Hz"
            Private _physicalChannel As Integer = 1
            Private _mvFullScaleIndex As Integer = 0
            Private _gainIndex As Integer = 3
            Private _acquisitionMode As Integer = 101
            Private _thermocoupleIndex As Integer = 0
            Private _newGainFlag As Boolean = False
            Private myConstants As New Header.Constants()
            Private _baseFrequency As Double = 100000.0
            Private _inputRangeIndex As Integer = 0
            ''' <summary>
            ''' Parallel to the range list: position 0 (0–10,000 Hz) holds code 3 and position 9
            ''' (0–10 Hz) holds code 12.
            ''' </summary>
            Private _possibleGainIndexes As New List(Of Integer) From {3, 4, 5, 6, 7, 8, 9, 10, 11, 12}

            Public Sub New(ByVal number As Integer)
                _number = number

                ' Also, the possible ranges and hysteresis values are common for all channels.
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
                _supportedTypes.Add(GetType(DI2160FrequencyIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                ' Replaces the field's range object with a fresh 0 to 10,000 range, the widest
                ' entry.
                _inputRange = New Range(Of Double)(0, 10000)
                _windowSlope = 1.0F
                _windowOffset = 0F
                ' 10,000 / 16384 = 0.6103515625 per count, and 10,000 / 32768 = 0.30517578125 as
                ' offset.
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 'DQS_FULL_SCALE_OUTPUT_VALUE_RD_DEVICES
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768 'DQS_FULL_SCALE_OUTPUT_VALUE_RD_DEVICES
                _engineeringUnits = "Hz"
                _physicalChannel = number
                _mvFullScaleIndex = 0
                _gainIndex = 3
                _acquisitionMode = 101
                _thermocoupleIndex = 0

            End Sub

            ''' <summary>
            ''' This form leaves _number at 0, so the physical channel becomes 0.
            ''' </summary>
            Public Sub New()
                ' Also, the possible ranges and hysteresis values are common for all channels.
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
                _supportedTypes.Add(GetType(DI2160FrequencyIn))
                _iODirection = 0
                _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                _changedFlag = True
                _inputRange = New Range(Of Double)(0, 10000)
                _windowSlope = 1.0F
                _windowOffset = 0F
                _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 'DQS_FULL_SCALE_OUTPUT_VALUE_RD_DEVICES
                _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768 'DQS_FULL_SCALE_OUTPUT_VALUE_RD_DEVICES
                _engineeringUnits = "Hz"
                _physicalChannel = Number
                _mvFullScaleIndex = 0
                _gainIndex = 3
                _acquisitionMode = 101
                _thermocoupleIndex = 0
            End Sub

            Public Function Initialize() As Integer Implements IChannel.Initialize
                ' This initializes the channel
                Dim retVal As Integer = 0
                Try
                    _iODirection = 0
                    _oversamplingMethod = _possibleOversamplingModes.ElementAt(1)
                    _changedFlag = True
                    _inputRange = New Range(Of Double)(0, 10000)
                    _windowSlope = 1.0F
                    _windowOffset = 0F
                    _euSlope = (_inputRange.Maximum - _inputRange.Minimum) / 16384 'DQS_FULL_SCALE_OUTPUT_VALUE_RD_DEVICES
                    _euOffset = (_inputRange.Maximum + _inputRange.Minimum) / 32768 'DQS_FULL_SCALE_OUTPUT_VALUE_RD_DEVICES
                    _engineeringUnits = "Hz"
                    _physicalChannel = Number
                    _mvFullScaleIndex = 0
                    _gainIndex = 3
                    _acquisitionMode = 101
                    _thermocoupleIndex = 0

                Catch ex As Exception
                    retVal = -1
                    logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
                Return retVal
            End Function

            Public ReadOnly Property DataRange As Range(Of Double) Implements WindowsApplication1.Pribero.Channels.IChannel.DataRange
                Get
                    Return _dataRange
                End Get
            End Property

            Public Property Enabled As Boolean Implements IChannel.Enabled
                Get
                    Return _enabled
                End Get
                Set(ByVal Value As Boolean)
                    _enabled = Value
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
                Set(ByVal Value As Double)
                    _oversamplingFactor = Value
                End Set
            End Property

            Public Property OversamplingMethod As KeyValuePair(Of Integer, String) Implements IChannel.OversamplingMethod
                Get
                    Return _oversamplingMethod
                End Get
                Set(ByVal Value As KeyValuePair(Of Integer, String))
                    _oversamplingMethod = Value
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

            Public ReadOnly Property SupportedTypes As List(Of Type) Implements IChannel.SupportedTypes
                Get
                    Dim retList As New List(Of Type)(_supportedTypes)
                    Return retList
                End Get
            End Property


            ''' <summary>
            ''' I/O direction for digital input
            ''' </summary>
            ''' <value>Integer representing I/O direction</value>
            ''' <returns>Integer representing I/O direction</returns>
            Public Property Direction As Integer Implements IDigital.Direction
                Get
                    Return _iODirection
                End Get
                Set(ByVal Value As Integer)
                End Set
            End Property

            Public ReadOnly Property Available As Integer Implements IIn.Available
                Get
                    Return -CInt(_available)
                End Get
            End Property

            ''' <summary>
            ''' The getter returns the stored range as is; it is updated by this setter and by the
            ''' gGainIndex setter, not by InputRangeIndex.
            ''' </summary>
            Public Property InputRange As Range(Of Double) Implements IIn.InputRange
                Get
                    Return _inputRange
                End Get
                Set(ByVal value As Range(Of Double))
                    _inputRange.Maximum = value.Maximum
                    _inputRange.Minimum = value.Minimum
                End Set
            End Property

            Public Property Ports As Range(Of Integer) Implements IDigital.Ports
                Get
                    Return _ports
                End Get

                Set(ByVal value As Range(Of Integer))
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

            ''' <summary>
            ''' Frequency input only.  Input rate
            ''' </summary>
            Public Property Rate As Double Implements IFrequency.Rate
                Get
                    Return _rate
                End Get
                Set(ByVal Value As Double)
                    ' CInt turns the rate into an Integer key and looks up its code: Rate = 1,000
                    ' stores code 6. A rate that is not one of the twelve keys, such as 1,500,
                    ' makes the lookup throw KeyNotFoundException after _rate has already been
                    ' updated.
                    _rate = Value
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

            Public Property acquisitionMode() As Byte Implements IWelrovanChannel.acquisitionMode
                Get
                    Return CByte(_acquisitionMode)
                End Get
                Set(Value As Byte)
                End Set
            End Property

            ''' <summary>
            ''' The getter derives the code from _inputRangeIndex, so range position 3 (0–1,000 Hz)
            ''' returns 6.
            ''' </summary>
            Public Property gGainIndex() As Byte Implements IWelrovanChannel.gGainIndex
                Get
                    Return CByte(_possibleGainIndexes(_inputRangeIndex))
                End Get
                Set(Value As Byte)

                    ' Finds the code's position in _possibleGainIndexes and selects that range:
                    ' code 6 selects position 3 (0–1,000 Hz), and an unknown code such as 50 falls
                    ' back to position 0 (0–10,000 Hz). The stored range bounds are refreshed in
                    ' both cases.
                    Dim found As Boolean = False
                    Dim i As Integer = 0
                    _gainIndex = Value And &HFFFF
                    For i = 0 To _possibleGainIndexes.Count - 1 Step 1
                        If (_gainIndex = _possibleGainIndexes.Item(i)) Then
                            found = True
                            Exit For
                        End If
                    Next
                    If found = True Then
                        _inputRangeIndex = i
                    Else
                        _inputRangeIndex = 0
                    End If
                    _inputRange.Minimum = PossibleInputRanges(_inputRangeIndex).Minimum
                    _inputRange.Maximum = PossibleInputRanges(_inputRangeIndex).Maximum
                End Set
            End Property

            ''' <summary>
            ''' Accepts 0 to 9, one index per range, and ignores other values; the stored InputRange
            ''' is not refreshed here.
            ''' </summary>
            Public Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
                ' This property is tied to the transducer type combobox on the Channels form
                Get
                    Return _inputRangeIndex
                End Get
                Set(ByVal value As Integer)
                    If value >= 0 And value < PossibleInputRanges.Count Then
                        _inputRangeIndex = value
                    End If
                End Set
            End Property
            Public Property engineeringUnits() As String Implements IWelrovanChannel.engineeringUnits
                Get
                    Return _engineeringUnits
                End Get
                Set(Value As String)

                    If (Value.Length > 5) Then
                        _engineeringUnits = Value.Substring(0, 5)
                    ElseIf (Value.Length < 1) Then
                        _engineeringUnits = Space(5)
                    Else
                        _engineeringUnits = Value & Space(5 - Value.Length)
                    End If
                End Set
            End Property

            Public Property euOffset() As Double Implements IWelrovanChannel.euOffset
                Get
                    Return _euOffset
                End Get
                Set(Value As Double)
                    _euOffset = Value
                End Set
            End Property

            Public Property euSlope() As Double Implements IWelrovanChannel.euSlope
                Get
                    Return _euSlope
                End Get
                Set(Value As Double)
                    _euSlope = Value
                End Set
            End Property

            Public Property mvFullScale() As Byte Implements IWelrovanChannel.mvFullScale
                Get
                    Return CByte(_mvFullScaleIndex)
                End Get
                Set(Value As Byte)
                    _mvFullScaleIndex = Value And &HFF
                End Set
            End Property

            Public Property physicalChannel() As Byte Implements IWelrovanChannel.physicalChannel
                Get
                    Return CByte(_physicalChannel)
                End Get
                Set(Value As Byte)
                    _physicalChannel = Value And &HFF
                End Set
            End Property

            Public Property thermocoupleType() As Byte Implements IWelrovanChannel.thermocoupleType
                Get
                    Return CByte(_thermocoupleIndex)
                End Get
                Set(Value As Byte)
                    _thermocoupleIndex = Value And &HFF
                End Set
            End Property

            Public Property windowOFfset() As Single Implements IWelrovanChannel.windowOFfset
                Get
                    Return _windowOffset
                End Get
                Set(Value As Single)
                    _windowOffset = Value
                End Set
            End Property
            Public Property windowSlope() As Single Implements IWelrovanChannel.windowSlope
                Get
                    Return _windowSlope
                End Get
                Set(Value As Single)
                    _windowSlope = Value
                End Set
            End Property
            ''' <summary>
            ''' Always reports false and ignores writes, as does useNewGainFlag below.
            ''' </summary>
            Public Property useNewRangeFlag As Boolean Implements IWelrovanChannel.useNewRangeFlag
                ' Range and Gain settings moved to channel properties
                Get
                    Return False
                End Get
                Set(value As Boolean)
                End Set
            End Property

            Public Property useNewGainFlag As Boolean Implements IWelrovanChannel.useNewGainFlag
                ' Range and Gain settings moved to channel properties
                Get
                    Return False
                End Get
                Set(value As Boolean)
                End Set
            End Property
        End Class
    End Class
End Namespace
