Namespace Pribero.Channels

''' <summary>
''' Base class for an input/output channel in a Pribero device.
''' </summary>
Public Interface IChannel

    ''' <summary>
    ''' Gets or sets the enabled state of the current channel.
    ''' </summary>
    Property Enabled() As Boolean

    ''' <summary>
    ''' Gets the channel number.
    ''' </summary>
    ReadOnly Property Number() As Integer

    ''' <summary>
    ''' Gets or sets the oversampling factor for collecting data on each channel.
    ''' </summary>
    Property OversamplingFactor() As Double

    ''' <summary>
    ''' Gets or sets a string text field for each channel.
    ''' </summary>
    Property Annotation() As String

    ''' <summary>
    ''' Gets or sets the base units of the channel.
    ''' </summary>
    Property Units() As String

    ''' <summary>
    ''' Gets or sets the method defined as a pair of value and name pairs. These value pairs are enumerated in the OversamplingMethod
    ''' in the Device namespace
    ''' </summary>
    Property OversamplingMethod() As KeyValuePair(Of Integer, String)

    ''' <summary>
    ''' Gets the range of acceptable values for this channel in BaseUnits.  The integer values can be normalized to this 100% range
    ''' based on the actual range values supplied.
    ''' </summary>
    ReadOnly Property DataRange() As Range(Of Double)
    ''' <summary>
    ''' This is a read-only list of System.Type values rather than names, so checks against it
    ''' compare Type instances.
    ''' </summary>
    ReadOnly Property SupportedTypes() As List(Of Type)

    ''' <summary>
    ''' Every Channel is able to be initialized.
    ''' </summary>
    ''' <remarks>0 = success. 1 = failed.</remarks>
    Function Initialize() As Integer

End Interface
End Namespace
