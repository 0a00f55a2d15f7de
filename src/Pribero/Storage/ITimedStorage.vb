Namespace Pribero.Storage
''' <summary>
''' Storage capable Usb4 channels.
''' </summary>
Public Interface ITimedStorage

    'Timed Storage
    ''' <summary>
    ''' Time to start recording.
    ''' </summary>
    Property StartDateTime() As Date
    ''' <summary>
    ''' Time to stop recording.
    ''' </summary>
    Property endDateTime() As Date

    ''' <summary>
    ''' Record this device on a daily basis. (Over-rides StartDateTime &amp; EndDateTime)
    ''' </summary>
    Property DailyRecordFlag() As Boolean
    ''' <summary>
    ''' Enabling this will auto-start recording while you are away.. This is disabled when the program starts up.
    ''' </summary>
    Property TimedStorageFlag() As Boolean

    ''' <summary>
    ''' This capability is read-only while UTCFlag is settable, and nothing here stops UTCFlag being
    ''' set when this is false, so check both.
    ''' </summary>
    ReadOnly Property UTCSupportFlag() As Boolean
    ''' <summary>
    ''' Time=Local time
    ''' </summary>
    Property UTCFlag() As Boolean

End Interface
End Namespace
