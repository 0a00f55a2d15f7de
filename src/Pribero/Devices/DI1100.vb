' Models a DI-1100 USB data-acquisition device behind the IDevice interface, with a LibUSB
' connection carrying every exchange. The sample interval is not stored directly: it is turned
' into a burst-rate divider of the base clock, and reading it back rebuilds the interval from that
' divider and the decimation factor. Key, firmware and hardware revisions are fetched on first
' read by sending a text command and taking the echoed reply, then cached in fields. The revision
' queries open the connection only when it is closed and close it again afterwards. Failures are
' written to the log file and turn into an empty string.
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero.Channels
Imports System.Threading
Imports LibUsbDotNet
Imports LibUsbDotNet.Main


Namespace Pribero.Devices
Public Class DI1100
    Implements IDevice
    Friend Const ModelName As String = "DI-1100"
    Private _Description As String
    Private _Running As Boolean
    ''' <summary>
    ''' Shared by every query in the class. The Connection property can replace it, so all later
    ''' commands go to the new connection.
    ''' </summary>
    Public WithEvents _Connection As Pribero.Connections.LibUSBConnection
    Friend _commandBuffer() As Byte
    Private _acquiring As Boolean = False
    Private _DataBuffer As Short()
    Private _asciData As String = ""
    Friend _serialNumber As List(Of String)
    Private _dllName As String
    Friend _status As Integer = 0
    Private _ModelNumber As String = ModelName
    Friend _key As String = ""
    ''' <summary>
    ''' Together with the divider and the decimation factor, this sets the interval: 60000 × 1 /
    ''' 60,000,000 gives the default 0.001 s.
    ''' </summary>
    Private _baseClockFrequency As Double = 60000000.0
    Private _sampleInterval As Double = 0.001
    Private _decimationFactor As Integer = 1
    Private _burstrateDivider As Integer = 60000
    Friend Const _maxDecimationFactor As Integer = 512
    ''' <summary>
    ''' Filled in by both constructors. BurstRateDivider drops any value this range does not
    ''' contain.
    ''' </summary>
    Friend _burstRateDividerRange As Range(Of Integer)
    Private _averagingCounter As Integer = 1
    Private _maxAveragingCounter As Integer = 32767
    Private _HardwareRev As String = ""
    Private _StandaloneFlag As Boolean = False
    Private _firwareRev As String = ""
    Private _ethernetSupportedFlag As Boolean = False
    Private _syncSupportedFlag As Boolean = False
    Private _sampleIntervalMode As Integer = 0
    Private _Channels As List(Of IChannel)
    Const DI245_DESCRIPTION_OFFSET As Integer = &H400

    ' constructor
    Sub New(ByVal myUSBDevice As UsbRegistry,
            ByVal SerialNumber As List(Of String))
        _Connection = New Pribero.Connections.LibUSBConnection(myUSBDevice,
                                                             SerialNumber(0))
        _Description = ""
        _Running = False
        _acquiring = False
        _serialNumber = New List(Of String)
        For Each sn In SerialNumber
            _serialNumber.Add(sn)
        Next
        _burstRateDividerRange = New Range(Of Integer)(375, 65535)
    End Sub

    ''' <summary>
    ''' Single-serial form: the same serial names the connection and is the only entry in the
    ''' device's list.
    ''' </summary>
    Public Sub New(ByVal myUSBDevice As UsbRegistry,
            ByVal SerialNumber As String)
        _Connection = New Pribero.Connections.LibUSBConnection(myUSBDevice,
                                                             SerialNumber)
        _Description = ""
        _Running = False
        _acquiring = False
        _serialNumber = New List(Of String)
        _serialNumber.Add(SerialNumber)
        _burstRateDividerRange = New Range(Of Integer)(375, 65535)
    End Sub

    Public Property Connection As Connections.IConnection Implements IDevice.Connection
        Get
            Return _Connection
        End Get
        Set(value As Connections.IConnection)
            _Connection = value
        End Set
    End Property

    Private ReadOnly Property sampleIntervalMode As Integer Implements IDevice.sampleIntervalMode
        Get
            Return _sampleIntervalMode
        End Get
    End Property

    Public Property SampleInterval As Double Implements IDevice.SampleInterval
        Set(ByVal Value As Double)
            _sampleInterval = Value
            ' The interval sets the divider that the getter reads. BurstRateDivider ignores a
            ' divider outside its range.
            BurstRateDivider = CInt(Value * _baseClockFrequency / _decimationFactor)
        End Set
        Get
            Return GetSampleInterval()
        End Get
    End Property

    ReadOnly Property SampleIntervalRange As Range(Of Double) Implements IDevice.SampleIntervalRange
        Get
        End Get
    End Property

    Public Property DecimationFactor As Integer Implements IDevice.DecimationFactor
        Set(value As Integer)
            If value > DI1100._maxDecimationFactor Then
                _decimationFactor = _maxDecimationFactor
            Else
                _decimationFactor = value
            End If
        End Set
        Get
            Return _decimationFactor
        End Get
    End Property

    Public Property BurstRateDivider As Integer
        Set(value As Integer)
            If _burstRateDividerRange.ContainsValue(value) = True Then
                _burstrateDivider = value
            End If
        End Set
        Get
            Return _burstrateDivider
        End Get
    End Property

    Public Property AveragingCounter As Integer Implements IDevice.AveragingCounter
        Set(value As Integer)
            If value > _maxAveragingCounter Then
                _averagingCounter = _maxAveragingCounter
            Else
                _averagingCounter = value
            End If
        End Set
        Get
            Return _averagingCounter
        End Get
    End Property

    ReadOnly Property BaseClockFrequency As Double Implements IDevice.BaseClockFrequency
        Get
            Return _baseClockFrequency
        End Get
    End Property

    ReadOnly Property IsRunning As Boolean Implements Devices.IDevice.IsRunning
        Get
        End Get
    End Property

    ReadOnly Property StandaloneSupported As Boolean Implements Devices.IDevice.StandaloneSupported
        Get
            Return _StandaloneFlag
        End Get
    End Property

    ReadOnly Property EthernetSupported As Boolean Implements Devices.IDevice.EthernetSupported
        Get
            Return _ethernetSupportedFlag
        End Get
    End Property

    Property SyncSupported As Boolean
        Set(value As Boolean)
        End Set
        Get
            Return _syncSupportedFlag
        End Get
    End Property

    Public Property SerialNumber As List(Of String) Implements IDevice.SerialNumber
        Set(ByVal value As List(Of String))
            _serialNumber = value
        End Set
        Get
            Return _serialNumber
        End Get
    End Property

    Public Property Status As Integer Implements IDevice.Status
        Set(ByVal value As Integer)
            _status = value
        End Set
        Get
            Return _status
        End Get
    End Property

    Public ReadOnly Property Key As String Implements IDevice.Key
        Get
            ' The empty string marks "not yet read". An empty result from GetKey is not cached, so
            ' the device is asked again on the next read.
            If _key = "" Then
                _key = GetKey()
            End If
            Return _key
        End Get
    End Property

    Public ReadOnly Property ModelNumber As String Implements IDevice.ModelNumber
        Get
            Return _ModelNumber
        End Get
    End Property

    Public Property FirmwareRev As String Implements Devices.IDevice.FirmwareRev
        Set(value As String)

        End Set
        Get
            ' Cached once non-empty. A "timeout" reply is cleared so the next read tries the
            ' device again.
            If _firwareRev = "" Then
                _firwareRev = GetFirmwareRev(_Connection)
                If _firwareRev = "timeout" Then
                    _firwareRev = ""
                End If
            End If
            Return _firwareRev
        End Get
    End Property

    ReadOnly Property HardwareRev As String Implements IDevice.HardwareRev
        Get
            If _HardwareRev = "" Then
                _HardwareRev = GetHardwareRev()
            End If
            Return _HardwareRev
        End Get
    End Property

    ReadOnly Property Channels As List(Of IChannel) Implements IDevice.Channels
        Get
            ' Hands out a new list, so callers cannot add or remove the device's own channels.
            Return New List(Of IChannel)(_Channels)
        End Get
    End Property

    ReadOnly Property RecordOnPUSupported As Boolean Implements Devices.IDevice.RecordOnPUSupported
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Gives the interval the hardware will actually use, built from divider and decimation factor
    ''' rather than from the last requested value. For example, 30000 × 2 / 60,000,000 = 0.001 s.
    ''' </summary>
    Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval
        Dim interval As Double = 0.0
        Dim actualInterval As Double = 0.0
        Try
            actualInterval = (_burstrateDivider * _decimationFactor) / _baseClockFrequency
        Catch ex As Exception
            Dim msg = ex.Message
        End Try
        Return actualInterval
    End Function

    Public Function SetSampleInterval(ByVal Interval As Double) As Double Implements IDevice.SetSampleInterval
    End Function

    ''' <summary>
    ''' Sends "info 2" and reads the echoed reply. connectionFlag records whether the link was
    ''' already open, so the method leaves the connection as it found it.
    ''' </summary>
    Private Function GetFirmwareRev(ByVal myConnection As Connections.LibUSBConnection) As String
        Dim rtnstring As String
        Dim myBuffer(0 To 512) As Byte
        rtnstring = "info 2"
        Dim cmdBuffer() As Byte = System.Text.Encoding.ASCII().GetBytes(rtnstring)
        Dim connectionFlag As Boolean = False
        Try
            If Not _Connection.IsConnected Then
                _Connection.Connect()
            Else
                connectionFlag = True
            End If
            ' The 2 and 200 are passed on as the reply length and timeout of SendCommandWithEcho.
            rtnstring = SendCommandWithEcho(rtnstring, 2, 200)
            rtnstring = rtnstring.Trim()
            ' Null and carriage-return characters left from the device reply are removed before
            ' the text is parsed or compared.
            rtnstring = rtnstring.Replace(Chr(0), "")
            rtnstring = rtnstring.Replace(Chr(13), "")
            ' The reply is read as hex hundredths. For example, "6E" is 110, which gives "1.10".
            ' Val stops at the first non-hex character. An empty or timed-out reply is kept as
            ' it is.
            If rtnstring <> "" AndAlso rtnstring <> "timeout" Then
                rtnstring = (Val("&H" & rtnstring) / 100).ToString("F2")
            End If
            ' Disconnects only when this method opened the link, so a caller that was already
            ' connected stays connected.
            If Not connectionFlag Then
                _Connection.Disconnect()
            End If
        Catch ex As Exception
            ' Any failure, including during connect, is logged and the result becomes "", which
            ' the FirmwareRev getter treats as "not yet read".
            logText = "Error in " & ex.TargetSite.Name &
                Chr(13) & Chr(10) & ex.Message & Chr(13) & Chr(10) &
                ex.StackTrace
            SaveToLogFile(logFileName, logText)
            rtnstring = ""
        End Try
        Return rtnstring
    End Function

    ''' <summary>
    ''' Same flow as GetFirmwareRev but with "info 3". The cleaned reply is returned as text, with
    ''' no numeric conversion.
    ''' </summary>
    Private Function GetHardwareRev() As String
        Dim rtnstring As String
        Dim myBuffer(0 To 512) As Byte
        rtnstring = "info 3"
        Dim cmdBuffer() As Byte = System.Text.Encoding.ASCII().GetBytes(rtnstring)
        Dim connectionFlag As Boolean = False
        Try
            If Not _Connection.IsConnected Then
                _Connection.Connect()
            Else
                connectionFlag = True
            End If
            rtnstring = SendCommandWithEcho(rtnstring, 2, 200)
            rtnstring = rtnstring.Trim()
            rtnstring = rtnstring.Replace(Chr(0), "")
            rtnstring = rtnstring.Replace(Chr(13), "")

            If Not connectionFlag Then
                _Connection.Disconnect()
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name &
                Chr(13) & Chr(10) & ex.Message & Chr(13) & Chr(10) &
                ex.StackTrace
            SaveToLogFile(logFileName, logText)
            rtnstring = ""
        End Try
        Return rtnstring
    End Function

    ''' <summary>
    ''' Unlike the revision queries, this opens and closes the connection on every call, whether or
    ''' not it was already open.
    ''' </summary>
    Private Function GetKey() As String
        Dim buffer As String = Chr(0) & "A4"
        Dim cmdBuffer() As Byte = System.Text.Encoding.ASCII().GetBytes(buffer)
        _Connection.Connect()
        _Connection.Write(cmdBuffer, 0, Len(buffer))
        Threading.Thread.Sleep(100)
        _Connection.Read(cmdBuffer, 0, 16)
        If Len(buffer) >= 16 Then
            Try
                Dim nStart As Integer
                ' Takes the 16 characters that follow the "A4" marker. A Substring past the end
                ' throws and is turned into "".
                nStart = (buffer.IndexOf("A4"))
                buffer = buffer.Substring(nStart + 2, 16)
            Catch ex As Exception
                buffer = ""
            End Try

        Else
            buffer = ""
        End If
        _Connection.Disconnect()
        Return buffer
    End Function

    ''' <summary>
    ''' Wraps SendCommandEcho so that callers never see an exception. A failure is logged and
    ''' returns "", and the callers above treat "" as no reply.
    ''' </summary>
    Function SendCommandWithEcho(ByVal command As String,
                                 ByVal returnLength As Integer,
                                 ByVal timeout As Integer) As String Implements Devices.IDevice.SendCommandWithEcho
        Dim rtnstring As String = ""
        Try
            rtnstring = SendCommandEcho(_Connection, command, returnLength, timeout)
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name &
                Chr(13) & Chr(10) & ex.Message & Chr(13) & Chr(10) &
                ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
        Return rtnstring
    End Function

End Class
End Namespace
