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
    ''' <summary>Header FileStorageMode 0, compared by DI2108 (SAF) and DI2108P (Continuous).</summary>
    SAF = 0
    Continuous = 0
End Enum

''' <summary>
''' Header FileStorageMode values; all names are 0 (Header.Constants.FileStorageFormat.csvFormat).
''' </summary>
Public Enum FileStorageMode
    CSV = 0
    WHC = 0
    Continuous = 0
End Enum
End Namespace
