Imports System.Xml.Serialization

''' <summary>
''' The root element takes the class name with an empty namespace. Renaming the class or changing
''' this namespace stops previously written XML from loading.
''' </summary>
<XmlTypeAttribute(AnonymousType:=True)> _
<XmlRootAttribute([Namespace]:="", IsNullable:=False)> _
Public Class WHCHeader
    Implements Pribero.Storage.ITimedStorage

    REM This class is a partial object that holds the primary members for each file
    REM The simple data types are represented as public properties
    REM See the section for LocType in DDQRTypes.H in the Welrovan API

    REM String = " "                maps to CHAR paddedName[x]              Name may be a bit long or short it will be adjusted as necessary for the target data type 

    Public Property ModelNumber() As String = " "
    ''' <summary>
    ''' Each property below is written as an element named after the property, so renaming one
    ''' breaks reading of existing headers. The single-space default keeps these strings from
    ''' starting out as Nothing.
    ''' </summary>
    Public Property SerialNumber() As String = " "
    Public Property HardwareRevision() As String = " "
    Public Property FirmwareRevision() As String = " "


    REM short = 0                   maps to WORD ChanCount
    Public Property ChannelCount() As Int16 = 1
    REM short = 0                   maps to WORD OverSamplingFactor()
    Private overSamplingFactorField As Short = 0
    ''' <summary>
    ''' Exposed as Integer but stored in a Short backing field to match the two-byte field it maps
    ''' to. Reads always widen without loss; only the setter can fail.
    ''' </summary>
    Public Property OverSamplingFactor As Integer
        Get
            Return overSamplingFactorField
        End Get
        Set(value As Integer)
            ' CShort throws an OverflowException for any value outside -32768 to 32767, so this
            ' setter fails instead of wrapping. Deserializing an XML value above 32767 fails the
            ' same way, even though the property type is Integer.
            overSamplingFactorField = CShort(value)
        End Set
    End Property

    REM byte = 110        maps to BYTE ChannelTablePointer
    Public Property ChannelTablePointer() As Byte = 110
    REM byte = 36         maps to BYTE ChannelEntrySize
    Public Property ChannelInfoSize() As Byte = 36


    REM ushort = 1536                maps to WORD HeaderBytes
    Public Property HeaderSize() As UShort = 1536                  REM could be obtained from constant
    REM uint = 0                   maps to ULONG DataBlockBytes(2)
    Public Property DataSize() As UInteger = 0                    REM derived tests set in DataFileHeader_WHC_Get
    REM uint = 0                   maps to ULONG TrailerBytes(2)
    Public Property TrailerSize() As UInteger = 0                 REM could be obtained from constant
    REM ushort = 0                   maps to WORD UserAnnotationSize()
    Public Property UserAnnotationSize() As UShort = 0           REM defaults to 0 since new files do nto seem to have text here

    REM ushort = 480                 maps to WORD GraphsMaxVerticalSize()
    Public Property GraphicsHeight() As UShort = 480
    REM ushort = 640                 maps to WORD GraphsMaxHorizontalSize()
    Public Property GraphicsWidth() As UShort = 640

    REM short = 0                   maps to WORD HorzCursorPos()
    Public Property CursorPosition() As Short = 0
    REM byte = 1      maps to BYTE MaxOverlappingWaveforms
    Public Property MaxOverlappingWaveforms() As Byte = 1
    REM byte = 1      maps to BYTE MaxHorizontalWindows
    Public Property MaxHorizontalWindows() As Byte = 1
    REM byte = 1      maps to BYTE MaxVertialWindows
    Public Property MaxVertialWindows() As Byte = 1
    REM byte = 0      maps to BYTE Reserved1()
    Public Property Reserved1() As Byte = 0

    REM float = 0                   maps to FLOAT SampleIntervalSecs
    Public Property SampleInterval() As Double = 0.000000000000000
    REM ulong = 0                   maps to ULONG NewFileOpenTime
    Public Property FileOpenTime() As Int32 = 0
    REM ulong = 0                   maps to  ULONG NewFileCloseTime
    Public Property FileCloseTime() As Int32 = 0

    REM ulong = 0                   maps to ULONG OverSamplingFlags
    ' Circular Record Mode; default to no circular record
    Public Property CircularRecordState() As Int32 = 1

    REM ulong = 1                   maps to ULONG CompressionFlag
    Public Property Compression() As Int32 = 1

    REM ulong = 0                   maps to ULONG CurrentDataLocation
    Public Property DataIndex() As Int32 = 0
    REM ulong = 0                $
    Public Property TimeMarkerIndex() As Int32 = 0

    REM short = 0                   maps to WORD NextAddDataLocation
    Private nextDataLocationField As Short = 0
    ''' <summary>
    ''' Exposed as Int32 but kept in a Short, like OverSamplingFactor, so only values that fit in
    ''' two bytes survive a set.
    ''' </summary>
    Public Property NextDataLocation As Int32
        Get
            Return nextDataLocationField
        End Get
        Set(value As Int32)
            ' Same narrowing as OverSamplingFactor: values outside the Short range throw here, so
            ' the Int32 type allows more than can be stored.
            nextDataLocationField = CShort(value)
        End Set
    End Property
    REM ulong = 0                   maps to ULONG PreTrigSampleCount
    Public Property PretriggerCount() As Int32 = 0
    REM ulong = 0                $
    Public Property PostTriggerCount() As Int32 = 0
    REM ulong = -1                $
    Public Property EventIndex() As Int32 = -1

    REM short = -320                maps to SHORT FileLeftLimit
    Public Property LeftLimitPosition() As Short = -320
    REM short = 319                   maps to SHORT FileRightLimit
    Public Property RightLimitPosition() As Short = 319

    REM byte = 0      maps to BYTE PlaybackState
    Public Property PlaybackState() As Byte = 0
    REM byte = 1      maps to BYTE CompressionMode
    Public Property CompressionMode() As Byte = 1
    REM byte = 1      maps to BYTE WhcStateFlag
    Public Property AnnotationState() As Byte = 1
    REM byte = 1      maps to BYTE AnnotationFlag
    Public Property AnnotationEnabled() As Byte = 1
    REM byte = 1      maps to BYTE GridFlag
    Public Property GridEnabled() As Byte = 1
    REM byte = 0      maps to BYTE ChanAdjust
    Public Property DisplayChannelAdjustment() As Byte = 0
    REM byte = 0      maps to BYTE ScrollingOrientation
    Public Property ScrollOrientation() As Byte = 0
    REM byte = 0      maps to BYTE LeftRightScrolling
    Public Property ScrollDirection() As Byte = 0
    REM byte = 1      maps to BYTE WindowDisplayState
    Public Property FileDisplayState() As Byte = 1
    REM byte = 0      maps to BYTE ColorPalletChoice
    Public Property PaletteState() As Byte = 0
    REM byte(32)
    <XmlArray, XmlArrayItem("Window", IsNullable:=False)> _
    Public Property WaveformAssignment() As Byte() = {0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31}
    REM byte = 1      maps to BYTE HighResFlag()
    Public Property HiResFlag() As Byte = 1
    REM byte = 0      maps to BYTE TCType()
    Public Property ThermocoupleType() As Byte = 0  'This is confusing PribeRo's terminology in WelroVan. 
    REM byte = 0      maps to BYTE DispTrigChan()
    Public Property TriggerChannel() As Byte = 0
    REM byte = 1      maps to BYTE FreeRunFlag()
    Public Property FreeRunFlag() As Byte = 1
    REM byte = 1      maps to BYTE ChanIndexingFlag()
    Public Property PhysicalChannelIndexing() As Byte = 1
    REM byte = 0      maps to BYTE F3KeyPressed()
    Public Property F3Key() As Byte = 0
    REM byte = 0      maps to BYTE F4KeyPressed()
    Public Property F4Key() As Byte = 0
    REM byte = 0      maps to BYTE PackedFlag()
    Public Property PackedFlag() As Byte = 0
    REM byte = 0      maps to BYTE FftModeFlag()
    Public Property FFTMode() As Byte = 0
    REM byte = 0      maps to byte WndoType()
    Public Property FFTWindowType() As Byte = 0
    REM byte = 0      maps to BYTE FftAveragesFlag()
    Public Property FFTType() As Byte = 0
    REM short = 0     maps to WORD FftCenterFreqPos()     'THIS WILL NEED TO BE CONVERTED. THIS IS THE CENTER FREQUENCY SLIDER POSITION. USE 0-12,500
    Public Property FFTFrequency() As UInt16 = 0
    REM byte = 0      maps to BYTE NumOfAverages()
    Public Property FFTMovingAverageFactor() As Byte = 0
    REM byte = 0      maps to BYTE FftBoost()
    Public Property FFTMagnification() As Byte = 0
    REM byte = 0      maps to BYTE TrigPourout()          'Trigger Slope - 0 -  Falling, 1 -  Rising
    Public Property TriggerSlope() As Byte = 0
    REM byte = 0      maps to BYTE DispModeFlags() 'Can either be Single or Dual. 0 - Dual, 1 - Single
    Public Property DisplayMode() As Byte = 0
    REM byte = 1      maps to BYTE EraseBarFlag()
    Public Property EraseBarFlag() As Byte = 1
    REM byte          maps to BYTE TrigChanFlag
    Public Property TriggerChannelSource() As Byte = 0
    REM short = 0     short two bytes
    <XmlElement("TriggerLevel")> _
    Public Property TriggerLevel() As Short = 0
    REM byte = 0      maps to byte TrigFlags()
    <XmlElement("TriggerMode")> _
    Public Property triggerMode() As Byte = 0   ' 0 - Analog;  1 - Digital; 2 - Window; 3 - Pattern
    REM byte = 0       maps to BYTE TrigXY
    Public Property XYCursor() As Byte = 0
    REM byte = 0      maps to BYTE XyDisplayedStripes()
    Public Property XYStripesCount() As Byte = 0

    REM byte = 0      maps to byte SecStoreTrigger Pour out
    Public Property StorageTriggerSlope() As Byte = 0
    REM byte = 0      maps to byte SecEventTrigger
    Public Property EventTriggerSlope() As Byte = 0

    REM byte = 0      maps to byte SecStoreTrigger
    Public Property RemoteStorageEnabled() As Byte = 0
    REM byte = 0      maps to byte SecEventTrigger
    Public Property RemoteEventsEnabled() As Byte = 0
    REM byte = 0      maps to byte HysteresisIndex
    Public Property HysteresisIndex() As Byte = 0

    '==================================================================================
    ' ADDITIONAL FIELDS ADDED IN TO SUPPORT 'NEW' FILE FORMATS
    ' Put date back in
    Public Property StartDateTime() As DateTime = Now Implements Pribero.Storage.ITimedStorage.StartDateTime
    'StartDateTime is read from the file on load, and set manually for new file or save functions
    Public Property endDateTime() As DateTime = Now Implements Pribero.Storage.ITimedStorage.endDateTime
    'EndDateTime is read at Get time, or projected at set, so all we ever have to do is set it

    REM This class member is set true at startup measures tests the low bit of ' Daily Record Flag', 
    Public Property DailyRecordFlag() As Boolean Implements Pribero.Storage.ITimedStorage.DailyRecordFlag

    REM This class member is set at Get time where we test the delta between Start and End time to see 
    REM if it is greater than 30 seconds.
    Public Property TimedStorageFlag() As Boolean Implements Pribero.Storage.ITimedStorage.TimedStorageFlag

    REM This class member is set at Get time where we test the whether the file Starts with the string UTC 
    REM nd read eight bytes into a UTC structure
    Public ReadOnly Property UTCSupportFlag() As Boolean Implements Pribero.Storage.ITimedStorage.UTCSupportFlag

    ''' <summary>
    ''' Unlike UTCSupportFlag, this flag has a setter and defaults to True for a new header.
    ''' </summary>
    Public Property UTCFlag As Boolean = True Implements Pribero.Storage.ITimedStorage.UTCFlag


    Public Function GetWDHInputRange(ByVal channelNumber As Object) As Pribero.Range(Of Double)
        ' Made before the Try, but only returned on success; a failure returns Nothing rather than
        ' this empty Range.
        Dim Range As New Pribero.Range(Of Double)
        ' The gain and full-scale values are looked up in these tables through the channel's
        ' GainIndex and MVFullScale indexes. An index outside a table's bounds falls through to
        ' the Catch below.
        Dim constants As New Header.Constants
        Try
            'Try to do the calculation here using the member variables 
            Dim gain As Double = constants.GAIN(Me.ChannelInfo(channelNumber).GainIndex)
            Dim V_FULL_SCALE As Double = constants.V_FULL_SCALE(Me.ChannelInfo(channelNumber).MVFullScale)
            ' The range is always symmetric about zero: full scale divided by gain. For example, a
            ' full scale of 10 with a gain of 2 gives -5 to 5. A gain of zero does not throw,
            ' because Double division gives infinite bounds.
            Dim posigntarget As Double = V_FULL_SCALE / gain
            Dim negsigntarget As Double = -V_FULL_SCALE / gain

            Range.Maximum = posigntarget
            Range.Minimum = negsigntarget
            Return Range

        Catch ex As Exception
            ' Every failure ends here and returns Nothing, not the Range built above. That covers
            ' ChannelInfo still being Nothing, a channel that does not exist, a channelNumber that
            ' cannot index the list, and a table lookup that fails. Callers must check for Nothing
            ' before using the range.
            Return Nothing
        End Try

    End Function

    REM Boolean True = 1; false = 0
    Public Property RecordOnPowerUp As Boolean


    '########################################################################
    <XmlElement("ChannelInfo")> _
    Public Property ChannelInfo() As List(Of ChannelInfo)

    '################################################################################
    '########################################################################
    REM Boolean True = 1; false = 0
    Public Property RearmAfterTrigger As Boolean

    REM string Events as seperated by terminators
    Public Property EventMarks() As String
    ''' <summary>
    ''' Defaults to 1 for a new header and is serialized like the other byte fields.
    ''' </summary>
    Public Property FileStorageMode() As Byte = 1
End Class
