' Represents a DI-188 unit reached through an ArduinoConnection opened on a named comm port, and
' exposes it through the IDevice contract used by the rest of the program. The constructor builds
' the connection and sets up the device state, and the properties then pass that state straight
' through their backing fields. The standalone, Ethernet and record-on-power-up capability queries
' all return False. The timing fields hold defaults that work out to a 1 ms sample interval from a
' 60 MHz base clock. The connection and serial-number list that callers get are the device's own
' objects, so changes made through them reach the device.
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero.Channels
Namespace Pribero.Devices
   Public Class DI188
      Implements IDevice

      Friend Const ModelName As String = "DI-188"


#Region "Property Variables"
      Private _Description As String
      Private _Running As Boolean
      ''' <summary>
      ''' Declared as the concrete ArduinoConnection rather than IConnection, so the Connection
      ''' setter has to cast whatever it is given to this type.
      ''' </summary>
      Public WithEvents _Connection As ArduinoConnection

#End Region

#Region "Class Variables"
      Friend _commandBuffer() As Byte                  ' Command buffer
      Private _acquiring As Boolean = False            ' Currently Acquiring

      Private _DataBuffer() As Int16                   ' Buffer for short data
      Private _asciData As String = ""                 ' Buffer for scanned data

      ''' <summary>
      ''' Kept as a list to satisfy IDevice; the constructor puts exactly one entry in it, the
      ''' serial number passed by the caller.
      ''' </summary>
      Friend _serialNumber As List(Of String)              ' 8 digit string containing the units serial number

      ' Session Variables (set by user)
      Private _dllName As String                       ' Name of the dll being communicated to
      Friend _status As Integer = 0                     ' Return Code from last operation

      ' User settable parameters
      Private _ModelNumber As String = ModelName
      Friend _key As String = ""                        ' Multiple Command Key
      ''' <summary>
      ''' Together with _burstrateDivider and _decimationFactor this sets the default timing: 60000
      ''' × 1 / 60,000,000 = 0.001 s, the same as the _sampleInterval default.
      ''' </summary>
      Private _baseClockFrequency As Double = 60000000.0  ' Base clock frequency of the unit
      Private _sampleInterval As Double = 0.001          ' Time between samples
      Private _decimationFactor As Integer = 1           ' Decimation factor on master sample rate
      ''' <summary>
      ''' Must stay inside _burstRateDividerRange; the default 60000 lies within the 375 to 65535
      ''' range set by the constructor.
      ''' </summary>
      Private _burstrateDivider As Integer = 60000       ' Divider for Decimated sample rate
      Friend Const _maxDecimationFactor As Integer = 512       ' Maximum decimation factor
      ''' <summary>
      ''' The constructor sets this to 375 through 65535; at the 60 MHz base clock and a decimation
      ''' factor of 1, the lower bound gives 375 / 60,000,000 = 6.25 µs.
      ''' </summary>
      Friend _burstRateDividerRange As Range(Of Integer) ' Ranges for Sample Interval components (Burst Rate)
      Private _averagingCounter As Integer = 1           ' Turns on averaging
      Private _maxAveragingCounter As Integer = 32767    ' Maximum Averaging Counter value
      Private _HardwareRev As String = ""
      Private _StandaloneFlag As Boolean = False         ' Standalone supported flag
      Private _firwareRev As String = ""
      Private _ethernetSupportedFlag As Boolean = False
      Private _syncSupportedFlag As Boolean = False
      ''' <summary>
      ''' Starts at 0 here, while the DI-710 class starts the same field at 1.
      ''' </summary>
      Private _sampleIntervalMode As Integer = 0  'Dual Sample Interval rate mode= High Rate
      Private _Channels As List(Of IChannel)


      ' Multi-Device support
      Private Const DI245_DESCRIPTION_OFFSET As Integer = 1024                        ' Offset into the memstor

      ''' <summary>
      ''' The serial number comes from the caller rather than from a query to the unit, and the
      ''' connection is created from the comm port name alone.
      ''' </summary>
      Public Sub New(ByVal myCommport As String, ByVal SerialNumber As String)
         _Connection = New ArduinoConnection(myCommport)
         _Description = ""
         _Running = False
         _acquiring = False
         _serialNumber = New List(Of String)
         _serialNumber.Add(SerialNumber)
         ' This range is what divider values are checked against; DI-710 starts its range at (0,
         ' 0) instead.
         _burstRateDividerRange = New Range(Of Integer)(375, 65535)
      End Sub
#End Region

#Region "Private Methods"

#End Region

#Region "Public Methods"

#Region "IDevice Interface properties"
      Public ReadOnly Property Channels As System.Collections.Generic.List(Of WindowsApplication1.Pribero.Channels.IChannel) Implements WindowsApplication1.Pribero.Devices.IDevice.Channels
         Get
         End Get
      End Property
      Public ReadOnly Property IsRunning As Boolean Implements WindowsApplication1.Pribero.Devices.IDevice.IsRunning
         Get
         End Get
      End Property
      ''' <summary>
      ''' Always False for this model, whatever the connection or firmware.
      ''' </summary>
      Public ReadOnly Property StandaloneSupported As Boolean Implements WindowsApplication1.Pribero.Devices.IDevice.StandaloneSupported
         Get
            Return False
         End Get
      End Property
      Public ReadOnly Property EthernetSupported As Boolean Implements WindowsApplication1.Pribero.Devices.IDevice.EthernetSupported
         Get
            Return False
         End Get
      End Property
      Public ReadOnly Property RecordOnPUSupported As Boolean Implements WindowsApplication1.Pribero.Devices.IDevice.RecordOnPUSupported
         Get
            Return False
         End Get
      End Property
      ''' <summary>
      ''' Holds the return code left by the last operation; callers may overwrite it, and values are
      ''' stored without any check.
      ''' </summary>
      Public Property Status As Integer Implements WindowsApplication1.Pribero.Devices.IDevice.Status
         Get
            Return _status
         End Get
         Set(ByVal value As Integer)
            _status = value
         End Set
      End Property
      Public Property FirmwareRev As String Implements WindowsApplication1.Pribero.Devices.IDevice.FirmwareRev
         Get
         End Get
         Set(value As String)
         End Set
      End Property
      Public ReadOnly Property HardwareRev As String Implements WindowsApplication1.Pribero.Devices.IDevice.HardwareRev
         Get
         End Get
      End Property
      Public ReadOnly Property Key As String Implements WindowsApplication1.Pribero.Devices.IDevice.Key
         Get
         End Get
      End Property
      Public ReadOnly Property BaseClockFrequency As Double Implements WindowsApplication1.Pribero.Devices.IDevice.BaseClockFrequency
         Get
         End Get
      End Property
      Public Property SampleInterval As Double Implements WindowsApplication1.Pribero.Devices.IDevice.SampleInterval
         Get
         End Get
         Set(value As Double)
         End Set
      End Property
      Public ReadOnly Property sampleIntervalMode As Integer Implements WindowsApplication1.Pribero.Devices.IDevice.sampleIntervalMode
         Get
         End Get
      End Property
      Public Property DecimationFactor As Integer Implements WindowsApplication1.Pribero.Devices.IDevice.DecimationFactor
         Get
         End Get
         Set(value As Integer)
         End Set
      End Property
      Public Property AveragingCounter As Integer Implements WindowsApplication1.Pribero.Devices.IDevice.AveragingCounter
         Get
         End Get
         Set(value As Integer)
         End Set
      End Property
      Public Property Connection As WindowsApplication1.Pribero.Connections.IConnection Implements WindowsApplication1.Pribero.Devices.IDevice.Connection
         Get
            Return _Connection
         End Get
         Set(ByVal value As WindowsApplication1.Pribero.Connections.IConnection)
            ' CType throws InvalidCastException when given any IConnection that is not an
            ' ArduinoConnection, such as a TCP connection, so only Arduino connections can be
            ' assigned; Nothing is stored as Nothing.
            _Connection = CType(value, ArduinoConnection)
         End Set
      End Property
      ''' <summary>
      ''' Both accessors pass the list itself, not a copy: items a caller adds or edits change the
      ''' device's serial numbers, and the setter adopts the caller's list as given.
      ''' </summary>
      Public Property SerialNumber As System.Collections.Generic.List(Of String) Implements WindowsApplication1.Pribero.Devices.IDevice.SerialNumber
         Get
            Return _serialNumber
         End Get
         Set(value As System.Collections.Generic.List(Of String))
            _serialNumber = value
         End Set
      End Property
      ''' <summary>
      ''' Always ModelName, because no member of this class assigns _ModelNumber after its
      ''' initialiser.
      ''' </summary>
      Public ReadOnly Property ModelNumber As String Implements WindowsApplication1.Pribero.Devices.IDevice.ModelNumber
         Get
            Return _ModelNumber
         End Get
      End Property
      Public ReadOnly Property SampleIntervalRange As Range(Of Double) Implements WindowsApplication1.Pribero.Devices.IDevice.SampleIntervalRange
         Get
         End Get
      End Property
      Public Function SetSampleInterval(Interval As Double) As Double Implements WindowsApplication1.Pribero.Devices.IDevice.SetSampleInterval
      End Function

      Public Function GetSampleInterval() As Double Implements WindowsApplication1.Pribero.Devices.IDevice.GetSampleInterval
      End Function

#End Region


      Public Function SendCommandWithEcho(command As String, returnLength As Integer, timeout As Integer) As String Implements WindowsApplication1.Pribero.Devices.IDevice.SendCommandWithEcho
      End Function
#End Region
   End Class
End Namespace
