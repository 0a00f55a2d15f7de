Namespace Pribero.Channels

''' <summary>
''' Input capable channel.
''' </summary>
Public Interface IIn

    ''' <summary>
    ''' Linear range the input sensor may acquire values from.
    ''' </summary>
    Property InputRange() As Range(Of Double)

    ''' <summary>
    ''' Returns a list of possible input ranges this channel may acquire from.
    ''' </summary>
    ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double))

    ''' <summary>
    ''' List of pairs of all possible reporting methods for this channel.  They are returned as KVP of an ID and the method name.
    ''' </summary>
    ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String)

    ''' <summary>
    ''' Returns the available channels that this device supports.
    ''' </summary>
    ReadOnly Property Available() As Integer

    ''' <summary>
    ''' Offset to be used as a reference to the PossibleInputRanges variable.
    ''' </summary>
    Property InputRangeIndex() As Integer

End Interface

End Namespace
