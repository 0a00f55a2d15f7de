Namespace Pribero.Storage
''' <summary>
''' Storage capable Usb4 channels.
''' </summary>
Public Interface IStorage

    Property RecordingLength As Long '(seconds)
    ''' <summary>
    ''' When backed by an unset field, RecordingMode reads as NONCIRCULAR and FileFormat reads as
    ''' WHC, their zero members.
    ''' </summary>
    Property RecordingMode As RecordingMode
    Property FileSize As Long
    Property FileFormat As FileFormat
    Property HeaderSize As Long

    'Remote/Network
    Property RemoteStorageEnabled As Integer
    ''' <summary>
    ''' RemoteStorageEnabled is an Integer, not a Boolean.
    ''' </summary>
    Property RemoteStorageLevel As Integer
    ReadOnly Property MaxThroughput() As Double ' (MB/s )

    'Recording
    Property VeiwerAvailable() As Boolean
    ''' <summary>
    ''' Flag to record on power up.
    ''' </summary>
    ''' <returns>True to enable, otherwise false.</returns>
    Property RecordOnPowerUp() As Boolean
    ReadOnly Property LocaltimeSupported() As Boolean

End Interface
End Namespace
