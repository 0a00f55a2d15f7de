Namespace Pribero.Channels

''' <summary>
''' Sensor type channel
''' </summary>
Public Interface ISensor

    ''' <summary>
    ''' Gets or sets the input range of the sensor connected to this channel.
    ''' </summary>
    Property SensorInputRange() As Range(Of Double)

    ''' <summary>
    ''' Gets or sets the units of the sensor connected to this channel.
    ''' </summary>
    Property SensorUnits() As String

    ''' <summary>
    ''' Gets or sets the output range of the sensor connected to this channel.
    ''' </summary>
    Property SensorOutputRange() As Range(Of Double)

    ''' <summary>
    ''' Gets or sets the output units of the sensor connected to this channel.
    ''' </summary>
    Property SensorOutputUnits() As String

    ''' <summary>
    ''' Gets or sets the m value of det=mx+b.
    ''' </summary>
    Property m() As Double

    ''' <summary>
    ''' Gets or sets the b value of det=mx+b.
    ''' </summary>
    Property b() As Double

End Interface
End Namespace
