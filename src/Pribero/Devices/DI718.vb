' Implements IDevice and IWelrovan over a general IConnection, which in practice is either a
' UsbConnection or a TCPConnection. The connection type is checked again when the serial number is
' read: only USB connections send the NUL + "NZ" query, and that happens lazily from the
' SerialNumber getter. Sample timing uses the same divider and decimation arithmetic against a 60
' MHz clock. Here, though, setting SampleInterval only records the seconds, so reads always come
' from the divider. Description writes are normalised to 16 characters and passed to StoreToFlash.
' Connect and Disconnect translate connection results and exceptions into StartResultCode values.
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Channels
Namespace Pribero.Devices
''' <summary>
''' Device class for the DI-718. The connection passed to the constructor decides the model number
''' and the WelroVan driver file names.
''' </summary>
Public Class DI718
    Implements IDevice, IWelrovan
    Friend Const ModelName As String = "DI-718"
    
    Public WithEvents _Connection As Connections.IConnection
    Private _Description As String
    Private _Running As Boolean

    Friend _commandBuffer() As Byte 'reference in main form is find, call it up...
    Private _acquiring As Boolean = False
    Private _DataBuffer() As Short
    Private _asciData As String = ""

    Private _serialNumber As List(Of String)
    Private _dllName As String
    Private _ModelNumber As String = ModelName
    Friend _status As Integer = 0
    Friend _key As String = "" 'registration key
    Private _HardwareRev As String = ""
    Private _StandaloneFlag As Boolean = False
    Private _firwareRev As String = ""
    Private _ethernetSupportedFlag As Boolean = False
    Private _syncSupportedFlag As Boolean = False 'if sync is supported
    ''' <summary>
    ''' Created empty here, so Channels returns an empty copy until this list is filled.
    ''' </summary>
    Private _Channels As New List(Of IChannel)

    'Base clock frequency variables    
    Private _baseClockFrequency As Double = 60000000
    Private _sampleInterval As Double = 1 / 1000
    Private _decimationFactor As Integer = 1
    Private _burstrateDivider As Integer = 60000
    Friend Const _maxDecimationFactor As Integer = 512
    ''' <summary>
    ''' Both constructors start it at 0 to 0, so BurstRateDivider accepts only what that range
    ''' contains until its bounds change.
    ''' </summary>
    Friend _burstRateDividerRange As Range(Of Integer)
    Private _averagingCounter As Integer = 1
    Private _maxAveragingCounter As Integer = 32767

    ''' <summary>
    ''' 1 here, while the two LibUSBConnection device classes report 0.
    ''' </summary>
    Private _sampleIntervalMode As Integer = 1

    Private _codasparDirectory As String = ""
    Private _defaultCodasparFilename As String = ""
    Private _welrovanAppName As String = ""
    Private _appDirectory As String = ""
    ''' <summary>
    ''' Has no bounds until the second constructor recognises a TCPConnection or UsbConnection.
    ''' </summary>
    Private _dllRange As New Range(Of Integer)
    Private Const DI245_DESCRIPTION_OFFSET As Integer = 1024

    Sub New()
        ' Always builds a UsbConnection keyed by this class's type. _ModelNumber stays ModelName,
        ' and the IWelrovan names stay blank because only the other constructor fills them.
        _Connection = New UsbConnection(GetType(DI718)) 'USBdevice 
        _Description = ""
        _Running = False
        _acquiring = False
        _serialNumber = New List(Of String)
        ' Placeholder entry at index 0 that the SerialNumber getter fills on its first read over
        ' USB; without it, _serialNumber(0) would throw ArgumentOutOfRangeException.
        _serialNumber.Add("")

        _dllName = ""

        '518 burst rates can be controlled in percentages from 01% to 99% so divider values range from 0 to zero range of 99 min and max will get defined on the connection
        _burstRateDividerRange = New Range(Of Integer)(0, 0)
    End Sub
    

    Sub New(ByVal myConnection As IConnection)
        _Connection = myConnection 'USBdevice 
        _Description = ""
        _Running = False
        _acquiring = False
        _serialNumber = New List(Of String)
        _serialNumber.Add("")

        _dllName = ""

        '518 burst rates can be controlled in percentages from 01% to 99% so divider values range from 0 to zero range of 99 min and max will get defined on the connection
        _burstRateDividerRange = New Range(Of Integer)(0, 0)
        ' TypeOf tests the runtime class. A TCPConnection gives "DI-718E", codas718e.bin and DLL
        ' numbers 640 to 669, and a UsbConnection gives ModelName, codas718.bin and 1 to 255. Any
        ' other connection, or Nothing, keeps ModelName, empty file names and an empty _dllRange.
        If TypeOf myConnection Is TCPConnection Then
            _dllRange.Maximum = 669
            _dllRange.Minimum = 640
            _welrovanAppName = "di100ant.exe"
            _appDirectory = "newsk710"
            _defaultCodasparFilename = "codas718e.bin"
            _codasparDirectory = "newsk710\drivers"
            _ModelNumber = "DI-718E"
        ElseIf TypeOf myConnection Is UsbConnection Then
            _dllRange.Maximum = 255
            _dllRange.Minimum = 1
            _welrovanAppName = "di100ant.exe"
            _appDirectory = "newsk710"
            _defaultCodasparFilename = "codas718.bin"
            _codasparDirectory = "newsk710\drivers"
            _ModelNumber = ModelName
        End If


    End Sub

    Public ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
        Get
            Return _Running
        End Get
    End Property

    Public ReadOnly Property StandaloneSupported() As Boolean Implements IDevice.StandaloneSupported
        Get
            If (_StandaloneFlag = True) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property EthernetSupported() As Boolean Implements IDevice.EthernetSupported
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


    Public Property Status() As Integer Implements IDevice.Status
        Get
            Return _Status
        End Get
        Set(ByVal value As Integer)
            _Status = value
        End Set
    End Property

    Public ReadOnly Property Key() As String Implements IDevice.Key
        Get
            If _key = "" Then
                _key = GetKey()
            End If
            Return _key
        End Get
    End Property

    Public ReadOnly Property ModelNumber() As String Implements IDevice.ModelNumber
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

    Public ReadOnly Property HardwareRev() As String Implements IDevice.HardwareRev
        Get
            Return _HardwareRev
        End Get
    End Property


    Public Property SerialNumber As List(Of String) Implements IDevice.SerialNumber
        Get
            ' The query runs only over USB and only while entry 0 is empty. If GetSerialNumber
            ' returns "" after a short reply or a missing echo, the next read asks the device
            ' again, and TCP connections always get the placeholder "" back.
            If TypeOf _Connection Is UsbConnection Then
                If _serialNumber(0) = "" Then
                    _serialNumber(0) = GetSerialNumber()
                End If
            End If
            Return _serialNumber
        End Get
        Set(value As List(Of String))
            _serialNumber = value
        End Set
    End Property

    Public Property Connection As IConnection Implements IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(value As IConnection)
            ' The cast is to UsbConnection, so assigning a TCPConnection, which the second
            ' constructor accepts, throws InvalidCastException here.
            _Connection = CType(value, UsbConnection)
        End Set
    End Property

    Function Connect() As StartResultCode
        Try


            ' An exception from Connect and a connection that still reports not connected
            ' afterwards both return GeneralFailure, so callers see one failure code for either
            ' case.
            _Connection.Connect()


            If _Connection.isConnected Then
                Return StartResultCode.Success

            Else
                    Return StartResultCode.GeneralFailure
                End If
        Catch ex As Exception
            Return StartResultCode.GeneralFailure
        End Try
    End Function

    Function Disconnect() As StartResultCode
        Try

            _Connection.Disconnect()


            ' Success is judged by isConnected after the call, not by the call merely returning.
            If _Connection.isConnected = False Then
                Return StartResultCode.Success

            Else
                Return StartResultCode.GeneralFailure
            End If
        Catch ex As Exception
            Return StartResultCode.GeneralFailure
        End Try
    End Function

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
            ' Stores the seconds only, leaving the divider untouched. SampleInterval therefore
            ' reads back the divider-derived value, 0.001 s with the defaults, rather than what
            ' was written.
            _sampleInterval = value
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
            ' Values up to 512, including zero and negatives, are kept as given; larger ones
            ' become 512.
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
            ' With the 0 to 0 range from the constructors, any value that range does not contain
            ' is dropped silently, and the default of 60000 remains.
            If _burstRateDividerRange.ContainsValue(value) = True Then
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


    Public Property Description() As String
        Get


            ' Each read goes through GetDescription instead of returning the _Description that the
            ' setter keeps.
            Return GetDescription()

        End Get
        Set(ByVal value As String)
            ' A Nothing value throws NullReferenceException at the Length checks below.
            Dim Temp As String = ""
            'string must be 16 characters or will have problems
            'pad with spaces if lenght is less than 16
            ' if value greater than 16 cut extra characters off
            If value.Length > 16 Then
                ' A 20-character value keeps only its first 16 characters.
                Temp = value.Substring(0, 16)
            ElseIf value.Length < 16 Then
                ' "Tank" has 4 characters and is followed by 16 − 4 = 12 spaces.
                Temp = value & Space(16 - value.Length)
            Else
                Temp = value
            End If
            ' The normalised text is written at offset 1024. The result code, 0 or -1, is not
            ' checked, so _Description is updated even if the store reports failure.
            Dim intTest As Integer = StoreToFlash(Temp, DI245_DESCRIPTION_OFFSET)
            _Description = Temp
        End Set
    End Property

    Public ReadOnly Property Channels As List(Of IChannel) Implements IDevice.Channels
        Get
            Return New List(Of IChannel)(_Channels)
        End Get
    End Property
    Public ReadOnly Property RecordOnPUSupported As Boolean Implements IDevice.RecordOnPUSupported
        Get
            Return False
        End Get
    End Property
    Private Function GetDescription() As String
    End Function

    'provide an order to send a command to the device
    Function SendCommandWithEcho(ByVal command As String, ByVal waitTime As Integer, ByVal timeout As Integer) As String Implements IDevice.SendCommandWithEcho
        MsgBox(" SendCommandWithEcho is not implemented yet")
    End Function
    Private Function GetSerialNumber() As String
        Dim Command As String = ""
        Dim resultString As String = ""
        Try
            If TypeOf _Connection Is UsbConnection Then


                ' Writes a NUL followed by "NZ" through the USB connection; the parser below
                ' expects the reply to echo "NZ" ahead of the serial text.
                Command = Chr(0) & "NZ"
                Dim commandBuffer() As Byte = System.Text.Encoding.ASCII.GetBytes(Command)
                CType(_Connection, UsbConnection).Write(commandBuffer, 0, Len(Command))
                System.Threading.Thread.Sleep(50)

                ' ReadExisting takes only what the serial port has buffered after the 50 ms pause,
                ' so any part of the reply arriving later is not seen.
                Command = CType(_Connection, UsbConnection)._SerialPort.ReadExisting

                ' Parsing needs at least 12 characters. For example, two leading bytes, then "NZ",
                ' then 8 serial characters passes and yields those 8 characters.
                If Len(Command) >= 12 Then
                    Try
                        Dim p As Integer = Command.IndexOf("NZ")
                        ' A missing echo gives "". An echo followed by fewer than 8 characters
                        ' makes Substring throw ArgumentOutOfRangeException, which is caught to
                        ' give "".
                        If p >= 0 Then Command = Command.Substring(p + 2, 8) Else Command = ""
                    Catch ex As Exception
                        Command = ""
                        
                    End Try

                Else
                    Command = ""
                End If


                resultString = Command

                ' 0 marks a finished query even when the parsed serial is empty. An exception
                ' escaping the outer Try sets 2 instead, and non-USB connections leave _status
                ' unchanged.
                _status = 0

            Else


            End If

            Return resultString
        Catch
            _status = 2
            Return resultString

        End Try
    End Function

    Private Function GetKey() As String

    End Function
    Private Function StoreToFlash(ByVal Data As String, ByVal offset As Integer) As Integer
        ' Any error raised before the Return jumps to L0, so the caller sees 0 on a normal return
        ' and -1 after an error.
        On Error GoTo L0

        Return 0
L0:     Return -1
    End Function
    Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval
        Const ActualInterval As Double = 0

        'This code is done in the function not the property
        Dim _sampleIntervalDouble As Double = 0
        Try
            ' Same formula as the other device classes: the defaults give 60000 × 1 / 60000000 =
            ' 0.001 s.
            _sampleIntervalDouble = (_burstrateDivider * _decimationFactor) / _baseClockFrequency
        Catch ex As Exception
            Dim dummy As String = ex.Message
        End Try

        Return _sampleIntervalDouble
    End Function
    Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval
        Dim ActualInterval As Double
        ' Returns the last value stored through SampleInterval; the Interval argument changes no
        ' state.
        ActualInterval = _sampleInterval
        Try

        Catch ex As Exception
            Dim dummy As String = ex.Message
        End Try
        Return ActualInterval
    End Function
    ''' <summary>
    ''' Filled by the second constructor for TCP and USB connections; the setters let callers
    ''' replace these names afterwards.
    ''' </summary>
    Public Property CodasparDirectory As String Implements IWelrovan.CodasparDirectory
        Get
            Return _codasparDirectory
        End Get
        Set(value As String)
            _codasparDirectory = value

        End Set
    End Property

    ReadOnly Property DefaultCodasparFilename As String Implements IWelrovan.DefaultCodasparFilename
        Get
            Return _defaultCodasparFilename
        End Get
    End Property


    Property WelrovanAppName As String Implements IWelrovan.WelrovanAppName
        Get
            Return _welrovanAppName
        End Get
        Set(value As String)
            _welrovanAppName = value
        End Set
    End Property

    Property AppDirectory As String Implements IWelrovan.AppDirectory
        Get
            Return _appDirectory
        End Get
        Set(value As String)

            _appDirectory = value

        End Set
    End Property

    ''' <summary>
    ''' Returns the Range object itself, so a caller changing its bounds changes the device's DLL
    ''' range.
    ''' </summary>
    ReadOnly Property DllRange As Range(Of Integer) Implements IWelrovan.DllRange
        Get
            Return _dllRange
        End Get

    End Property

    ''' <summary>
    ''' Starts as "" in both constructors and changes only through this setter.
    ''' </summary>
    Public Property DllName As String Implements IWelrovan.DllName
        Get
            Return _dllName
        End Get
        Set(value As String)
            _dllName = value
        End Set
    End Property

End Class
End Namespace
