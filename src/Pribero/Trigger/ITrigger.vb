' Holds one trigger's settings: capture lengths around the trigger point, the watched channel,
' level with hysteresis, slope, re-arm and units.
Namespace Pribero.Trigger
Public Interface ITrigger

    Property PreTriggerLength() As UInt32
    Property PostTriggerLength() As UInt32
    ''' <summary>
    ''' Integer here, unlike the Boolean Enabled of IChannel.
    ''' </summary>
    Property Enabled() As Integer
    Property ChannelNumber() As Integer
    Property ChannelIndex() As Integer
    Property HysteresisValue() As Double
    Property Level() As Double
    Property Slope() As Integer
    Property ReArm() As Boolean
    Property Units() As String
    ReadOnly Property PossibleHysteresisValues() As List(Of Double)

End Interface
End Namespace
