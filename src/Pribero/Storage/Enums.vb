Namespace Pribero.Storage
Public Enum FileFormat
    WHC
    WDH
    ASCII
End Enum

''' <summary>
''' Declared order fixes the values as NONCIRCULAR = 0, CIRCULAR = 1 and TRIGGERED = 2.
''' </summary>
Public Enum RecordingMode
    [NONCIRCULAR]
    [CIRCULAR]
    [TRIGGERED]
End Enum
End Namespace
