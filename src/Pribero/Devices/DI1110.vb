' Implements IDevice for one USB device over a LibUSBConnection, storing timing, serial numbers,
' capability flags and revision strings in fields. Sample timing lives in two settings, a
' burst-rate divider and a decimation factor, scaled by a 60 MHz base clock. Writes to
' SampleInterval are converted into a divider, and reads are recomputed from it in
' GetSampleInterval. Key is filled lazily by a short command exchange that opens and closes the
' connection. The divider range is created only in the constructors, so BurstRateDivider depends
' on one of them having run.
Imports System.Threading
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Channels
Imports LibUsbDotNet
Imports LibUsbDotNet.Info
Imports LibUsbDotNet.LudnMonoLibUsb
Imports LibUsbDotNet.Main
Namespace Pribero.Devices
Public Class DI1110
    Implements IDevice

    Friend Const ModelName As String = "DI-1110"
    Private _Description As String
    Private _Running As Boolean
    Public WithEvents _Connection As LibUSBConnection
    Friend _commandBuffer() As Byte

    Private _acquiring As Boolean = False
    Private _DataBuffer() As Short

    Private _asciData As String = ""
    Friend _serialNumber As List(Of String)
    Private _dllName As String
    Friend _status As Integer = 0
    Private _ModelNumber As String = ModelName

    Friend _key As String = "" 'registration key
    ''' <summary>
    ''' Base clock in hertz. The defaults line up: divider 60000 at decimation 1 is 60000 / 60000000
    ''' = 0.001 s, the same as _sampleInterval.
    ''' </summary>
    Private _baseClockFrequency As Double = 60000000
    Private _sampleInterval As Double = 1 / 1000
    Private _decimationFactor As Integer = 1
    Private _burstrateDivider As Integer = 60000

    ''' <summary>
    ''' DecimationFactor never stores more than this; bigger requests become 512.
    ''' </summary>
    Friend Const _maxDecimationFactor As Integer = 512

    ''' <summary>
    ''' Set to 375 through 65535 by both constructors; the BurstRateDivider setter accepts only
    ''' values inside it.
    ''' </summary>
    Friend _burstRateDividerRange As Range(Of Integer)

    Private _averagingCounter As Integer = 1
    Private _maxAveragingCounter As Integer = 32767

    Private _HardwareRev As String = ""
    Private _StandaloneFlag As Boolean = False
    Private _ethernetSupportedFlag As Boolean = False

    Private _syncSupportedFlag As Boolean = False 'if sync is supported
    Private _firwareRev As String = ""
    Private _sampleIntervalMode As Integer = 0

    Private _Channels As List(Of IChannel)
    Private Const DI245_DESCRIPTION_OFFSET As Integer = 1024

    ''' <summary>
    ''' SerialNumber(0) alone names the connection, and all entries are copied into a fresh list. An
    ''' empty list throws ArgumentOutOfRangeException on the first statement.
    ''' </summary>
    Public Sub New(ByVal myUSBDevice As UsbRegistry, ByVal SerialNumber As List(Of String))



        _Connection = New LibUSBConnection(myUSBDevice, SerialNumber(0))
        _Description = ""
        _Running = False
        _acquiring = False
        _serialNumber = New List(Of String)
        For Each serial As String In SerialNumber
            _serialNumber.Add(serial)
        Next

        _burstRateDividerRange = New Range(Of Integer)(375, 65535)


    End Sub

    Public Sub New(ByVal myUSBDevice As UsbRegistry, ByVal SerialNumber As String)


        _Connection = New LibUSBConnection(myUSBDevice, SerialNumber)
        _Description = ""
        _Running = False
        _acquiring = False
        _serialNumber = New List(Of String)

        _serialNumber.Add(SerialNumber)

        _burstRateDividerRange = New Range(Of Integer)(375, 65535)


    End Sub

    Public Property Connection As IConnection Implements IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(value As IConnection)
            ' Only a LibUSBConnection can be assigned; any other IConnection makes CType throw
            ' InvalidCastException.
            _Connection = CType(value, LibUSBConnection)
        End Set
    End Property

    Private ReadOnly Property sampleIntervalMode As Integer Implements IDevice.sampleIntervalMode
        Get
            Return _sampleIntervalMode
        End Get
    End Property

    Property SampleInterval As Double Implements IDevice.SampleInterval
        Get
            Return GetSampleInterval()
        End Get
        Set(value As Double)
            _sampleInterval = value
            ' Seconds become a divider: 0.002 × 60000000 / 4 = 30000 is accepted, while 0.000001 ×
            ' 60000000 / 1 = 60 is below 375 and is ignored, leaving the previous divider and
            ' interval in effect. _sampleInterval keeps the requested value either way, but the
            ' getter does not read it.
            BurstRateDivider = CInt(value * _baseClockFrequency / _decimationFactor)
        End Set
    End Property
    ReadOnly Property SampleIntervalRange As Range(Of Double) Implements IDevice.SampleIntervalRange

        Get
            Dim Temp As Range(Of Double)


            Return Temp
        End Get
    End Property


    Property DecimationFactor As Integer Implements IDevice.DecimationFactor
        Get
            Return _decimationFactor
        End Get
        Set(value As Integer)
            ' Zero and negative values fall into this branch and are kept as given.
            If value <= _maxDecimationFactor Then
                _decimationFactor = value
            Else
                _decimationFactor = _maxDecimationFactor
            End If
        End Set
    End Property
    Public Property BurstRateDivider As Integer
        Get
            Return _burstrateDivider
        End Get
        Set(value As Integer)
            'bo se the value entered by the user is not scaled. scaling dies if not called
            If _burstRateDividerRange.ContainsValue(value) = True Then
                ' A value outside 375 to 65535 leaves _burstrateDivider as it was, with no error
                ' raised.
                _burstrateDivider = value
            End If

        End Set
    End Property
    Public Property AveragingCounter As Integer Implements IDevice.AveragingCounter
        Get
            Return _averagingCounter
        End Get
        Set(value As Integer)
            'see comments above about setting to value for all modules before softwre can be used to change averagingcounter
            If value <= _maxAveragingCounter Then
                _averagingCounter = value
            Else
                _averagingCounter = _averagingCounter
            End If
        End Set
    End Property

    ReadOnly Property BaseClockFrequency As Double Implements IDevice.BaseClockFrequency
        Get
            Return _baseClockFrequency
        End Get
    End Property

    ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
        Get

        End Get
    End Property
    ReadOnly Property StandaloneSupported As Boolean Implements IDevice.StandaloneSupported
        Get

            Return _StandaloneFlag
        End Get

    End Property
    ReadOnly Property EthernetSupported As Boolean Implements IDevice.EthernetSupported
        Get
            Return _ethernetSupportedFlag
        End Get
    End Property

    Public Property SyncSupported As Boolean
        Get
            Return _syncSupportedFlag
        End Get
        Set(value As Boolean)

        End Set
    End Property


    ''' <summary>
    ''' The getter hands out the internal list, so callers share it with the device.
    ''' </summary>
    Public Property SerialNumber As List(Of String) Implements IDevice.SerialNumber
        Get
            Return _serialNumber
        End Get
        Set(value As List(Of String))
            _serialNumber = value
        End Set
    End Property

    Public Property Status() As Integer Implements IDevice.Status
        Get
            Return _status
        End Get
        Set(ByVal value As Integer)
            _status = value
        End Set
    End Property

    ReadOnly Property Key() As String Implements IDevice.Key
        Get
            ' Key is cached once non-empty; an empty answer means the device is asked again next
            ' time.
            If _key = "" Then
                _key = GetKey()
            End If
            Return _key
        End Get
    End Property

    ReadOnly Property ModelNumber() As String Implements IDevice.ModelNumber
        Get


            Return _ModelNumber
        End Get


    End Property
    Public Property FirmwareRev() As String Implements IDevice.FirmwareRev
        Get

            Return _firwareRev
        End Get

        Set(value As String)
            _firwareRev = value
        End Set
    End Property

    ReadOnly Property HardwareRev() As String Implements IDevice.HardwareRev
        Get
            Return _HardwareRev
        End Get
    End Property


    Public ReadOnly Property Channels As List(Of IChannel) Implements IDevice.Channels
        Get
            ' Copy of the list, so reordering or removing entries in the result does not touch
            ' _Channels.
            Return New List(Of IChannel)(_Channels)
        End Get
    End Property

    Public ReadOnly Property RecordOnPUSupported As Boolean Implements IDevice.RecordOnPUSupported
        Get
            Return False
        End Get
    End Property


    Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval

        Const ActualInterval As Double = 0

        'This code is done in the function not the property
        Dim _sampleIntervalDouble As Double = 0
        Try
            ' Divider × decimation / clock; e.g. 30000 × 4 / 60000000 = 0.002 s. The Integer
            ' product peaks at 65535 × 512 = 33553920 for in-range values.
            _sampleIntervalDouble = (_burstrateDivider * _decimationFactor) / _baseClockFrequency
        Catch ex As Exception
            Dim dummy As String = ex.Message
        End Try

        Return _sampleIntervalDouble
    End Function

    Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval

    End Function

    Private Function GetKey() As String
        Dim command As String = Chr(0) & "A4"
        Dim commandBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(command)


        ' Connect before the write and Disconnect after the read mean that Key leaves the
        ' connection closed when GetKey completes normally.
        _Connection.Connect()

        ' A NUL plus "A4" is written, followed by a 100 ms pause so the reply can arrive before
        ' the 16-byte read.
        _Connection.Write(commandBuffer, 0, Len(command))
        System.Threading.Thread.Sleep(100)
        _Connection.Read(commandBuffer, 0, 16)
        If Len(command) >= 16 Then
            Try
                Dim p As Integer = command.IndexOf("A4")
                command = command.Substring(p + 2, 16)
            Catch
                command = ""
            End Try

        Else
            command = ""
        End If
        _Connection.Disconnect()

        Return command
    End Function

    'provide an order to send a command to the device
    Function SendCommandWithEcho(ByVal command As String, ByVal waitTime As Integer, ByVal timeout As Integer) As String Implements IDevice.SendCommandWithEcho
        MsgBox(" SendCommandWithEcho is not implemented yet")
    End Function
End Class
End Namespace
