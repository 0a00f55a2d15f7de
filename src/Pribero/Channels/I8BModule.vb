' Extends the base channel contract with a settable index, a read-only name and output range, and
' a call that changes the module.
Namespace Pribero.Channels

''' <summary>
''' I8B Module type channel
''' </summary>
Public Interface I8BModule
    Inherits IChannel

    Property Index() As Integer

    ReadOnly Property Name() As String
    ReadOnly Property OutputRange() As Range(Of Double)

    '***** Methods
    Function ChangeModule(ByVal moduleIndex As Integer, ByVal bInputRange As Range(Of Double), ByVal units As String) As Integer

End Interface

End Namespace
