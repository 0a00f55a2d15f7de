' Adds a single settable unipolar flag to the base channel contract.
Namespace Pribero.Channels
Public Interface IAnalogVoltage
    Inherits IChannel

    Property unipolarFlag() As Boolean

End Interface
End Namespace
