Namespace Pribero.Connections
''' <summary>
''' Will be passed to devices needing to read/write directly to a connection
''' </summary>
Friend Interface IConnectionIO

    ''' <summary>
    ''' This interface is Friend, so only this assembly sees it, and Read and Write both take
    ''' buffer, offset and size.
    ''' </summary>
    Function Read(ByVal buffer As Byte(), ByVal offset As Integer, ByVal size As Integer) As Integer
    Function Write(ByVal buffer As Byte(), ByVal offset As Integer, ByVal size As Integer) As Integer
    ReadOnly Property Available() As Integer

End Interface
End Namespace
