Namespace Pribero.Channels

''' <summary>
''' Counter type channel
''' </summary>
Public Interface ICounter
    Inherits IChannel

    ''' <summary>
    ''' Unlike Initialize, Reset returns no status code, so it cannot report failure through a
    ''' return value.
    ''' </summary>
    Sub Reset()

End Interface
End Namespace
