' Holds acquisition trigger settings behind ITrigger as plain fields, one property per field.
' Setters store values unchanged with no range or consistency checks. No member reads any other,
' so nothing here ties the channel index to the channel number or the level to the units.
Imports WindowsApplication1.Pribero.Devices

Namespace Pribero.Trigger
Friend Class AcquisitionTrigger
    Implements ITrigger
    ''' <summary>
    ''' Kept independently of _channelNumber; setting one property does not update the other.
    ''' </summary>
    Private _channelIndex As Integer
    Private _channelNumber As Integer
    Private _hysteresisValue As Double
    Private _level As Double
    ''' <summary>
    ''' Starts empty at construction and is never filled by this class.
    ''' </summary>
    Private _PossibleHysteresisValues As New List(Of Double)
    ''' <summary>
    ''' Unsigned, so negative trigger lengths cannot be stored.
    ''' </summary>
    Private _postTriggerLength As UInteger
    Private _preTriggerLength As UInteger
    Private _reArm As Boolean
    Private _slope As Integer
    Private _units As String
    ''' <summary>
    ''' An Integer rather than a Boolean; the constructor starts it at 0 and the setter accepts any
    ''' value.
    ''' </summary>
    Private _enabled As Integer
    ''' <summary>
    ''' Every setting starts at zero, false or empty, except the post-trigger length, which starts
    ''' at 1.
    ''' </summary>
    Public Sub New()
        _channelIndex = 0
        _channelNumber = 0
        _hysteresisValue = 0
        _level = 0
        _postTriggerLength = 1
        _preTriggerLength = 0
        _reArm = False
        _slope = 0
        _units = ""
        _enabled = 0
    End Sub

    Public Property Enabled As Integer Implements ITrigger.Enabled
        Get
            Return _enabled
        End Get
        Set(ByVal value As Integer)
            _enabled = value
        End Set
    End Property
    Public Property ChannelNumber As Integer Implements ITrigger.ChannelNumber
        Get
            Return _channelNumber
        End Get
        Set(ByVal value As Integer)
            _channelNumber = value
        End Set
    End Property
    Public Property ChannelIndex As Integer Implements ITrigger.ChannelIndex
        Get
            Return _channelIndex
        End Get
        Set(ByVal value As Integer)
            _channelIndex = value
        End Set
    End Property
    Public Property HysteresisValue As Double Implements ITrigger.HysteresisValue
        Get
            Return _hysteresisValue
        End Get
        Set(ByVal value As Double)
            _hysteresisValue = value
        End Set
    End Property
    Public Property Level As Double Implements ITrigger.Level
        Get
            Return _level
        End Get
        Set(ByVal value As Double)
            _level = value
        End Set
    End Property
    Public ReadOnly Property PossibleHysteresisValues As List(Of Double) Implements ITrigger.PossibleHysteresisValues
        Get
            ' Returns the field itself, so callers add to or clear the very list this trigger
            ' holds; read-only only means the list cannot be replaced.
            Return _PossibleHysteresisValues
        End Get
    End Property
    Public Property PostTriggerLength As UInteger Implements ITrigger.PostTriggerLength
        Get
            Return _postTriggerLength
        End Get
        Set(ByVal value As UInteger)
            _postTriggerLength = value
        End Set
    End Property
    Public Property PreTriggerLength As UInteger Implements ITrigger.PreTriggerLength
        Get
            Return _preTriggerLength
        End Get
        Set(ByVal value As UInteger)
            _preTriggerLength = value
        End Set
    End Property
    Public Property ReArm As Boolean Implements ITrigger.ReArm
        Get
            Return _reArm
        End Get
        Set(ByVal value As Boolean)
            _reArm = value
        End Set
    End Property
    Public Property Slope As Integer Implements ITrigger.Slope
        Get
            Return _slope
        End Get
        Set(ByVal value As Integer)
            _slope = value
        End Set
    End Property
    Public Property Units As String Implements ITrigger.Units
        Get
            Return _units
        End Get
        Set(ByVal value As String)
            _units = value
        End Set
    End Property


End Class
End Namespace
