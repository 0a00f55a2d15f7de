' Adds a TCType selection and a keyed set of supported TCType values to the base channel contract.
Namespace Pribero.Channels
''' <summary>
''' Thermocouple type channel
''' </summary>
Public Interface IThermocouple
    Inherits IChannel

    Property Type() As TCType

    ReadOnly Property SupportedThermocoupleTypes() As Dictionary(Of Integer, TCType)

End Interface
End Namespace
