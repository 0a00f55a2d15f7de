Namespace Pribero.Channels
''' <summary>
''' Strain type channel
''' </summary>
Public Interface IStrain

    ''' <summary>
    ''' Unlike the other channel types, IStrain does not inherit IChannel.
    ''' </summary>
    Property GaugeFactor() As Double

    Property Offset() As Double

End Interface
End Namespace
