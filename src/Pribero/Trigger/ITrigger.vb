Namespace Pribero.Trigger
Public Interface ITrigger

    ''' <summary>
    ''' Both lengths are UInt32, so neither can be negative, and the largest value is 4294967295.
    ''' </summary>
    Property PreTriggerLength() As UInt32
    Property PostTriggerLength() As UInt32

End Interface
End Namespace
