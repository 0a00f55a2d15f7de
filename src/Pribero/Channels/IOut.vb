Namespace Pribero.Channels

''' <summary>
''' Output capable channel.
''' </summary>
Public Interface IOut
    ''' <summary>
    ''' SetData is generic in T, so one channel can take any element type, and offset and size index
    ''' into buffer.
    ''' </summary>
    Function SetData(Of T)(ByVal buffer() As T, ByVal offset As Integer, ByVal size As Integer) As Integer
End Interface

End Namespace
