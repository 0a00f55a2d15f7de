Imports System.IO.Ports

Namespace Pribero.Connections

''' <summary>
''' Abstraction for describing the available connections to a device.
''' </summary>
Public Interface IConnection

    Property ReadTimeout() As Integer
    Property WriteTimeout() As Integer

    ''' <summary>
    ''' Connect and Disconnect are Subs, so failure shows up only as an exception or through
    ''' IsConnected.
    ''' </summary>
    Sub Connect()

    Sub Disconnect()

    ReadOnly Property IsConnected() As Boolean

    ReadOnly Property Manufacturer() As String

    ReadOnly Property Model() As String

    ''' <summary>
    ''' Gets the underlying device type for a connection.
    ''' </summary>
    ReadOnly Property ModelType() As Type

    ReadOnly Property Series() As String

End Interface
End Namespace
