Namespace Pribero.Trigger
''' <summary>
''' Explicit values keep each member's number fixed when stored or compared.
''' </summary>
Public Enum TriggerSlope
    SLOPE_POS = 1
End Enum

Public Enum TriggerEnabled
    SW_Trigger = 0
End Enum
End Namespace
