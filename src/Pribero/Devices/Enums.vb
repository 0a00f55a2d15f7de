Namespace Pribero.Devices
Public Enum StartResultCode
    Success = 0
    ''' <summary>
    ''' GeneralFailure is 1, the same number that IChannel.Initialize uses for failure.
    ''' </summary>
    GeneralFailure

End Enum

Public Enum DeviceStatus
    Ready
    Busy
    ConnectionError
End Enum
End Namespace
