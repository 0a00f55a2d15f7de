Namespace Pribero.Channels
''' <summary>
''' Interface for accessing a frequency type channel.
''' </summary>
Public Interface IFrequency
    Inherits IChannel

    Property Rate() As Double

    ''' <summary>
    ''' This is a list, so a channel may offer several separate frequency ranges.
    ''' </summary>
    ReadOnly Property SupportedFrequencyRanges() As List(Of Range(Of Double))

End Interface
End Namespace
