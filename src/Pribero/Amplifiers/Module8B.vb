' Describes one input module: its input, output and raw data ranges, its units, and a slope/offset
' pair (m, b), exposed through the I8BModule, IIn and ISensor interfaces. The full constructor
' builds all of this from explicit bounds. ChangeModule instead copies the name, units and ranges
' from an entry of the shared my8BModuleList and rederives m and b from that entry's data range.
' Reading InputRange reloads the bounds from PossibleInputRanges at InputRangeIndex, so that list
' must hold an entry at that index. StrainModule extends the class with a gauge factor and a
' strain offset.
Imports WindowsApplication1.Pribero.Channels

Namespace Pribero.Amplifiers
    Public Class Module8B
        Implements I8BModule, IIn, ISensor

        Private _modelName As String
        Private _inputRange As Range(Of Double)
        Private _outputRange As Range(Of Double)
        Private _units As String
        Private _annotation As String = ""
        Private _dataRange As Range(Of Double) = New Range(Of Double)(-32768, 32767)
        Private _enabled As Boolean
        Private _number As Integer = 0
        Private _oversamplingFactor As Double = 0
        Private _oversamplingMethod As KeyValuePair(Of Integer, String)
        Private _sampleRate As Double = 1
        Private _supportedTypes As New List(Of Type)
        Private _available As Boolean = True
        Private _possibleInputRanges As New List(Of Range(Of Double))
        Private _sensorInputRange As New Range(Of Double)
        Private _sensorOutputRange As New Range(Of Double)
        Private _sensorInputUnits As String = ""
        Private _sensorOutputUnits As String = ""
        ''' <summary>
        ''' Keys are the integer codes handed out through PossibleReportingMethods, and the values
        ''' are their display names.
        ''' </summary>
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
        Private _m As Double = 1
        Private _b As Double = 0
        Private _index As Integer = 0
        Private _inputRangeIndex As Integer = 0
        Private _possibleGainIndexes As New List(Of Integer) From {0, 1, 2, 3, 10, 4}

        ''' <summary>
        ''' Sets only the number. _inputRange and _outputRange stay Nothing and PossibleInputRanges
        ''' stays empty, while m = 1, b = 0 and DataRange = -32768..32767 keep their field defaults.
        ''' </summary>
        Public Sub New(ByVal number As Integer)
            _number = number
        End Sub

        ''' <summary>
        ''' Builds a module from explicit bounds. The given input range becomes the single entry of
        ''' PossibleInputRanges and also serves as both sensor ranges.
        ''' </summary>
        Public Sub New(ByVal number As Integer, ByVal name As String, ByVal InputRangeMin As Double, ByVal InputRangeMax As Double, _
                       ByVal units As String, ByVal OutputRangeMin As Double, ByVal OutputRangeMax As Double, ByVal Index As Integer)
            _modelName = name
            _inputRange = New Range(Of Double)(InputRangeMin, InputRangeMax)
            _units = units
            _annotation = ""
            _enabled = False
            _outputRange = New Range(Of Double)(OutputRangeMin, OutputRangeMax)
            ' Raw data limits are 6553.6 counts per output unit; for example, an output range of
            ' -5..5 gives a DataRange of -32768..32768.
            _dataRange.Maximum = 6553.6 * _outputRange.Maximum
            _dataRange.Minimum = 6553.6 * _outputRange.Minimum
            _number = number
            _possibleInputRanges.Add(_inputRange)
            ' Both sensor ranges are assigned the same Range object as _inputRange, so later
            ' in-place changes to the bounds of any of the three show up in all of them.
            _sensorInputRange = _inputRange
            _sensorOutputRange = _inputRange
            _sensorOutputUnits = units
            _sensorInputUnits = units
            ' Slope and intercept of the line running from input to output bounds; for example,
            ' input 0..100 and output -5..5 give m = 10 / 100 = 0.1 and b = 5 - 100 * 0.1 = -5, so
            ' an input of 0 maps to -5.
            _m = (OutputRangeMax - OutputRangeMin) / (InputRangeMax - InputRangeMin)
            _b = OutputRangeMax - InputRangeMax * _m
            _index = Index
        End Sub

        ''' <summary>
        ''' Returns 0 unless an exception is caught; in that case it logs the failing method,
        ''' message and stack trace and returns -1.
        ''' </summary>
        Public Function Initialize() As Integer Implements IChannel.Initialize

            Initialize = 0 '-1 = error, 0 = successfully initialized

            Try

            Catch ex As Exception
                Initialize = -1
                logText = "Error in " + ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try

        End Function

        ''' <summary>
        ''' Reconfigures this module to match entry moduleIndex of my8BModuleList, keeping
        ''' bInputRange as the input bounds and units as the sensor input units. It is reachable
        ''' through I8BModule even though it is declared Private.
        ''' </summary>
        Private Function ChangeModule(moduleIndex As Integer, bInputRange As Range(Of Double), units As String) As Integer Implements I8BModule.ChangeModule

            Try


                _possibleInputRanges.Clear()
                ' Or evaluates both tests. An index outside the list is reported in a message box
                ' and the log, and then entry 0 is used instead.
                If moduleIndex >= my8BModuleList.Count Or moduleIndex < 0 Then
                    logText = "8bModule index (" & moduleIndex & ") is not supported"
                    MsgBox(logText)
                    SaveToLogFile(logFileName, logText)
                    moduleIndex = 0
                End If
                ' Copies the bounds into a new Range, so later edits to this list do not touch the
                ' template module. After this line the list holds exactly one entry.
                _possibleInputRanges.Add(New Range(Of Double)(CType(my8BModuleList.Item(moduleIndex), IIn).InputRange.Minimum, CType(my8BModuleList.Item(moduleIndex), IIn).InputRange.Maximum))
                _modelName = CType(my8BModuleList.Item(moduleIndex), I8BModule).Name
                ' Mutates _inputRange in place. Reading InputRange later copies
                ' PossibleInputRanges(_inputRangeIndex) back over these bounds.
                _inputRange.Maximum = bInputRange.Maximum
                _inputRange.Minimum = bInputRange.Minimum
                _units = CType(my8BModuleList.Item(moduleIndex), I8BModule).Units
                _outputRange.Maximum = CType(my8BModuleList.Item(moduleIndex), I8BModule).OutputRange.Maximum
                _outputRange.Minimum = CType(my8BModuleList.Item(moduleIndex), I8BModule).OutputRange.Minimum
                _dataRange.Maximum = 6553.6 * _outputRange.Maximum
                _dataRange.Minimum = 6553.6 * _outputRange.Minimum
                _sensorInputRange.Maximum = _inputRange.Maximum
                _sensorInputRange.Minimum = _inputRange.Minimum
                _sensorOutputRange.Maximum = CType(my8BModuleList.Item(moduleIndex), ISensor).SensorOutputRange.Maximum
                _sensorOutputRange.Minimum = CType(my8BModuleList.Item(moduleIndex), ISensor).SensorOutputRange.Minimum
                _sensorOutputUnits = CType(my8BModuleList.Item(moduleIndex), ISensor).SensorOutputUnits
                _sensorInputUnits = units
                ' With these values, m*x + b equals the input minimum at x = DataRange.Minimum and
                ' the input maximum at DataRange.Maximum + 1; for example, input 0..100 and data
                ' -32768..32767 give m = 100 / 65536 and b = 100 - 32768 * m = 50.
                _m = (_inputRange.Maximum - _inputRange.Minimum) / (my8BModuleList.Item(moduleIndex).DataRange.Maximum - my8BModuleList.Item(moduleIndex).DataRange.Minimum + 1)
                _b = _inputRange.Maximum - (my8BModuleList.Item(moduleIndex).DataRange.Maximum + 1) * _m
                _index = moduleIndex

            Catch ex As Exception
                ' Errors are only logged. The result stays 0, and fields assigned before the
                ' failure keep their new values.
                logText = "Error in " + ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try

        End Function

        Public ReadOnly Property Name() As String Implements I8BModule.Name
            Get
                Name = _modelName
            End Get
        End Property

        Public Property Units() As String Implements I8BModule.Units
            Get
                Return _units
            End Get
            Set(ByVal value As String)

            End Set
        End Property

        Public Property Annotation() As String Implements I8BModule.Annotation
            Get
                Return _annotation
            End Get
            Set(ByVal value As String)
                _annotation = value
            End Set
        End Property

        Public ReadOnly Property DataRange() As Range(Of Double) Implements I8BModule.DataRange
            Get
                Return _dataRange
            End Get
        End Property

        Public ReadOnly Property OutputRange() As Range(Of Double) Implements I8BModule.OutputRange
            Get
                Return _outputRange
            End Get
        End Property

        Property Enabled As Boolean Implements I8BModule.Enabled
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
            End Set
        End Property

        ReadOnly Property Number() As Integer Implements I8BModule.Number
            Get
                Return _number
            End Get
        End Property

        Property Index() As Integer Implements I8BModule.Index
            Get
                Return _index
            End Get
            Set(ByVal value As Integer)
                _index = value
            End Set
        End Property

        Property OversamplingFactor() As Double Implements I8BModule.OversamplingFactor
            Get
                Return _oversamplingFactor
            End Get
            Set(value As Double)
                _oversamplingFactor = value
            End Set
        End Property

        Property OversamplingMethod() As System.Collections.Generic.KeyValuePair(Of Integer, String) Implements I8BModule.OversamplingMethod
            Get
                Return _oversamplingMethod
            End Get
            Set(value As System.Collections.Generic.KeyValuePair(Of Integer, String))
                _oversamplingMethod = value
            End Set
        End Property

        ReadOnly Property SupportedTypes() As System.Collections.Generic.List(Of System.Type) Implements I8BModule.SupportedTypes
            Get
                ' Returns a new list, so callers can add or remove types without changing this
                ' module's set.
                Dim returnList As New List(Of Type)(_supportedTypes)
                Return returnList
            End Get
        End Property

        ''' <summary>
        ''' The Boolean field is converted to Integer on return, so True reads as -1 and False as 0.
        ''' </summary>
        ReadOnly Property Available() As Integer Implements IIn.Available
            Get
                Return _available
            End Get
        End Property

        Property InputRangeIndex As Integer Implements IIn.InputRangeIndex
            Get
                Return _inputRangeIndex
            End Get
            Set(value As Integer)
                ' Values outside 0..Count-1 are ignored without notice. PossibleInputRanges holds
                ' one entry after the full constructor or ChangeModule, so only 0 is accepted
                ' then, and the number-only constructor leaves no valid value.
                If value >= 0 And value < Me.PossibleInputRanges.Count Then
                    _inputRangeIndex = value
                End If
            End Set
        End Property

        Property InputRange() As Range(Of Double) Implements IIn.InputRange
            Get
                ' Refreshes _inputRange from the selected entry on every read, which also changes
                ' any range object that shares the same instance.
                _inputRange.Maximum = Me.PossibleInputRanges.Item(_inputRangeIndex).Maximum
                _inputRange.Minimum = Me.PossibleInputRanges.Item(_inputRangeIndex).Minimum
                Return _inputRange
            End Get
            Set(value As Range(Of Double))

            End Set
        End Property

        ReadOnly Property PossibleInputRanges() As List(Of Range(Of Double)) Implements IIn.PossibleInputRanges
            Get
                ' Returns the live list, so callers' changes affect this module directly.
                Return _possibleInputRanges
            End Get
        End Property

        ReadOnly Property PossibleReportingMethods() As Dictionary(Of Integer, String) Implements IIn.PossibleReportingMethods
            Get
                ' Returns the live dictionary of codes 8, 0, 1 and 2 with their names.
                Return _possibleOversamplingModes
            End Get
        End Property

        Property SensorInputRange() As Range(Of Double) Implements ISensor.SensorInputRange
            Get
                Return _sensorInputRange
            End Get
            Set(value As Range(Of Double))
                ' Copies the bounds into the existing object instead of replacing the reference,
                ' so objects sharing this instance change too.
                _sensorInputRange.Maximum = value.Maximum
                _sensorInputRange.Minimum = value.Minimum
            End Set
        End Property

        Property SensorOutputRange() As Range(Of Double) Implements ISensor.SensorOutputRange
            Get
                Return _sensorOutputRange
            End Get
            Set(value As Range(Of Double))
                ' Copies the bounds in place, the same way as SensorInputRange.
                _sensorOutputRange.Maximum = value.Maximum
                _sensorOutputRange.Minimum = value.Minimum
            End Set
        End Property

        Property SensorOutputUnits() As String Implements ISensor.SensorOutputUnits
            Get
                Return _sensorOutputUnits
            End Get
            Set(value As String)
                _sensorOutputUnits = value
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes the sensor input units, the value ChangeModule sets from its units
        ''' argument.
        ''' </summary>
        Property SensorUnits() As String Implements ISensor.SensorUnits
            Get
                Return _sensorInputUnits
            End Get
            Set(value As String)
                _sensorInputUnits = value
            End Set
        End Property

        ''' <summary>
        ''' Slope of the linear scaling. Its meaning depends on which path set it: input-to-output
        ''' in the full constructor, data-counts-to-input in ChangeModule.
        ''' </summary>
        Property m() As Double Implements ISensor.m
            Get
                Return _m
            End Get
            Set(ByVal value As Double)
                _m = value
            End Set
        End Property

        Property b() As Double Implements ISensor.b
            Get
                Return _b
            End Get
            Set(ByVal value As Double)
                _b = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' A Module8B that also carries a gauge factor and a strain offset. Both constructors first run
    ''' the matching base constructor, which sets the ranges, the scaling and the index.
    ''' </summary>
    Public Class StrainModule
        Inherits Module8B
        Implements IStrain

        Private _modelName As String
        Private _inputRange As Range(Of Double)
        Private _outputRange As Range(Of Double)
        Private _units As String
        Private _annotation As String = ""
        Private _dataRange As Range(Of Double) = New Range(Of Double)(-32768, 32767)
        Private _enabled As Boolean
        Private _number As Integer = 0
        Private _oversamplingFactor As Double = 0
        Private _oversamplingMethod As KeyValuePair(Of Integer, String)
        Private _sampleRate As Double = 1
        Private _supportedTypes As New List(Of Type)
        Private _available As Boolean = True
        Private _possibleInputRanges As New List(Of Range(Of Double))
        Private _sensorInputRange As New Range(Of Double)
        Private _sensorOutputRange As New Range(Of Double)
        Private _sensorInputUnits As String = ""
        Private _sensorOutputUnits As String = ""
        Private _possibleOversamplingModes As New Dictionary(Of Integer, String) From {{8, "Last Point"}, {0, "Average/CIC"}, {1, "Max"}, {2, "Min"}}
        Private _m As Double = 1
        Private _b As Double = 0
        Private _index As Integer = 0
        ''' <summary>
        ''' Defaults to 1.0 until it is set through GaugeFactor.
        ''' </summary>
        Private _gaugeFactor As Double = 1.0
        ''' <summary>
        ''' Exposed through the Offset property and defaults to 0.
        ''' </summary>
        Private _strainOffset As Double = 0

        Public Sub New(ByVal number As Integer)
            MyBase.New(number)
            _number = number
        End Sub

        Public Sub New(ByVal number As Integer, ByVal name As String, ByVal InputRangeMin As Double, ByVal InputRangeMax As Double, _
                       ByVal units As String, ByVal OutputRangeMin As Double, ByVal OutputRangeMax As Double, ByVal Index As Integer)
            MyBase.New(number, name, InputRangeMin, InputRangeMax, units, OutputRangeMin, OutputRangeMax, Index)
            _modelName = name
            _inputRange = New Range(Of Double)(InputRangeMin, InputRangeMax)
            _units = units
            _annotation = ""
            _enabled = False
            _outputRange = New Range(Of Double)(OutputRangeMin, OutputRangeMax)
            _number = number
            _possibleInputRanges.Add(_inputRange)
            _sensorInputRange = _inputRange
            _sensorOutputRange = _inputRange
            _sensorOutputUnits = units
            _sensorInputUnits = units
            _m = (OutputRangeMax - OutputRangeMin) / (InputRangeMax - InputRangeMin)
            _b = OutputRangeMax - InputRangeMax * _m
            _index = Index
        End Sub

        Property GaugeFactor() As Double Implements IStrain.GaugeFactor
            Get
                Return _gaugeFactor
            End Get
            Set(value As Double)
                _gaugeFactor = value
            End Set
        End Property

        Public Property Offset() As Double Implements IStrain.Offset
            Get
                Return _strainOffset
            End Get
            Set(ByVal value As Double)
                _strainOffset = value
            End Set
        End Property

    End Class

End Namespace
