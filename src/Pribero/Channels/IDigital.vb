Namespace Pribero.Channels
''' <summary>
''' Interface for Digital type channels. on/off &amp; input/output directions are determined here.
''' </summary>
Public Interface IDigital
    Inherits IChannel

    ''' <summary>
    ''' Gets or sets the Input/Output direction of a digital channel.
    ''' </summary>
    Property Direction() As Integer

    ''' <summary>
    ''' Gets or sets the starting and ending port number this channel is associated with.
    ''' </summary>
    Property Ports() As Range(Of Integer)


End Interface

End Namespace
