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
        ' IsAssignableFrom is true when channel converts to the listed interface, meaning channel
        ' is or implements that interface. The first match wins, so the order of checks
        ' decides the family.
        If GetType(IThermocouple).IsAssignableFrom(channel) Then
            name = "Thermocouple"
        ElseIf GetType(IAnalogVoltage).IsAssignableFrom(channel) Then
            name = "Analog Voltage"
        ElseIf GetType(IAnalogCurrent).IsAssignableFrom(channel) Then
            name = "Analog Current"
        ElseIf GetType(IDigital).IsAssignableFrom(channel) Then
            name = "Digital"
        ElseIf GetType(ICounter).IsAssignableFrom(channel) Then
            name = "Counter"
        ElseIf GetType(IFrequency).IsAssignableFrom(channel) Then
            name = "Frequency"
        ElseIf GetType(I8BModule).IsAssignableFrom(channel) Then
            name = "8B Module"
        Else
            ' "Unknown" still receives the In and Out suffixes.
            name = "Unknown"
        End If
        If GetType(IIn).IsAssignableFrom(channel) Then
            name = name + " In"
        End If
        If GetType(IOut).IsAssignableFrom(channel) Then
            name = name + " Out"
        End If
        Return name
    End Function
End Class
End Namespace
