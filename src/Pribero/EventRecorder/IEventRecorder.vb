' A recorder contract exposing one settable ChannelType.
Namespace Pribero.EventRecorder
Public Interface IEventRecorder

    Property ChannelType() As ChannelType

End Interface

''' <summary>
''' Values run from 4 to 7, so an unset ChannelType (0) matches no member.
''' </summary>
Public Enum ChannelType
    [State] = 4
    Events = 5
    Counter = 6
    AC_Counter = 7
End Enum
End Namespace
