Namespace Pribero.Channels
''' <summary>
''' The private constructor stops instances from being created.
''' </summary>
Public NotInheritable Class Helpers
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Builds a display name from one family name followed by " In", " Out" or both, since the two
    ''' suffixes are checked independently.
    ''' </summary>
    Function GetChannelTypeName(ByVal channel As Type) As String
        Dim name As String
        ' IsAssignableFrom is true when the listed interface converts to channel, meaning channel
        ' is that interface or one of its base types. The first match wins, so the order of checks
        ' decides the family.
        If channel.IsAssignableFrom(GetType(IThermocouple)) Then
            name = "Thermocouple"
        ElseIf channel.IsAssignableFrom(GetType(IAnalogVoltage)) Then
            name = "Analog Voltage"
        ElseIf channel.IsAssignableFrom(GetType(IAnalogCurrent)) Then
            name = "Analog Current"
        ElseIf channel.IsAssignableFrom(GetType(IDigital)) Then
            name = "Digital"
        ElseIf channel.IsAssignableFrom(GetType(ICounter)) Then
            name = "Counter"
        ElseIf channel.IsAssignableFrom(GetType(IFrequency)) Then
            name = "Frequency"
        ElseIf channel.IsAssignableFrom(GetType(I8BModule)) Then
            name = "8B Module"
        Else
            ' "Unknown" still receives the In and Out suffixes.
            name = "Unknown"
        End If
        If channel.IsAssignableFrom(GetType(IIn)) Then
            name = name + " In"
        End If
        If channel.IsAssignableFrom(GetType(IOut)) Then
            name = name + " Out"
        End If
        Return name
    End Function
End Class
End Namespace
