Namespace Pribero.Channels
''' <summary>
''' Analog current channel family, checked by Helpers.GetChannelTypeName.
''' </summary>
Public Interface IAnalogCurrent
    Inherits IChannel

End Interface
End Namespace
