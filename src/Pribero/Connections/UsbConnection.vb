Namespace Pribero.Connections
    ''' <summary>
    ''' FTDI virtual COM port (DI-245, DI-710, DI-718). The port is named through Port and opened
    ''' only by Connect; it keeps SerialPort's own defaults otherwise.
    ''' </summary>
    Public Class UsbConnection
        Implements IConnection, IConnectionIO

        ''' <summary>
        ''' Protected Friend so subclasses and other code in the assembly can set up the port
        ''' directly; Connect, Disconnect, Available, Read and Write all work through this one
        ''' instance.
        ''' </summary>
        Protected Friend _SerialPort As New System.IO.Ports.SerialPort

        Private _Manufacturer As String
        Private _Model As String
        Private _ModelType As Type
        Private _Series As String
        Private _ReadTimeout As Integer = 10
        Private _WriteTimeout As Integer = 10
        ''' <summary>
        ''' Reflects the last Connect or Disconnect, whereas Available and Read check
        ''' _SerialPort.IsOpen directly.
        ''' </summary>
        Private _IsConnected As Boolean = False
        ''' <summary>
        ''' Kept equal to _SerialPort.PortName by the Port setter.
        ''' </summary>
        Private _Commport As String = ""
        Private _Pid As String = ""

        ''' <summary>
        ''' Private so every instance is built with a model type.
        ''' </summary>
        Private Sub New()
            'no default constructor
        End Sub

        ''' <summary>
        ''' PID is the FTDI product id as hex text: "2450", "710" or "718".
        ''' </summary>
        Public Sub New(ByVal modelType As Type)
            _Manufacturer = Constants.Manufacturer
            _ModelType = modelType
            ' Any type other than these three leaves Model and Series Nothing and PID empty.
            If modelType Is GetType(Devices.DI245) Then
                _Model = Devices.DI245.ModelName
                _Pid = "2450"
            ElseIf modelType Is GetType(Devices.DI710) Then
                _Model = Devices.DI710.ModelName
                _Pid = "710"
            ElseIf modelType Is GetType(Devices.DI718) Then
                _Model = Devices.DI718.ModelName
                _Pid = "718"
            End If
            _Series = _Model
        End Sub

        Public Sub Connect() Implements IConnection.Connect
            Try
                ' Cleared first so a failed Open reports not connected.
                _IsConnected = False
                ' SerialPort.Open throws on a port that is already open, so the check lets Connect
                ' be called again without error.
                If Not _SerialPort.IsOpen Then _SerialPort.Open()
                _IsConnected = _SerialPort.IsOpen
            Catch ex As Exception
                ' Failures such as an unknown or busy port name are logged, not thrown; callers
                ' must check IsConnected.
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                      ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
        End Sub

        Public Sub Disconnect() Implements IConnection.Disconnect
            ' Cleared before closing so IsConnected is False even when Close throws.
            _IsConnected = False
            Try
                If _SerialPort.IsOpen Then _SerialPort.Close()
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                      ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
        End Sub

        Public ReadOnly Property IsConnected As Boolean Implements IConnection.IsConnected
            Get
                Return _IsConnected
            End Get
        End Property

        Public ReadOnly Property Manufacturer As String Implements IConnection.Manufacturer
            Get
                Return _Manufacturer
            End Get
        End Property

        Public ReadOnly Property Model As String Implements IConnection.Model
            Get
                Return _Model
            End Get
        End Property

        Public ReadOnly Property ModelType As System.Type Implements IConnection.ModelType
            Get
                Return _ModelType
            End Get
        End Property

        Public Property ReadTimeout As Integer Implements IConnection.ReadTimeout
            Get
                Return _ReadTimeout
            End Get
            Set(value As Integer)
                ' Zero or negative values are ignored, keeping the previous value.
                If value > 0 Then _ReadTimeout = value
            End Set
        End Property

        Public ReadOnly Property Series As String Implements IConnection.Series
            Get
                Return _Series
            End Get
        End Property

        Public Property WriteTimeout As Integer Implements IConnection.WriteTimeout
            Get
                Return _WriteTimeout
            End Get
            Set(value As Integer)
                If value > 0 Then _WriteTimeout = value
            End Set
        End Property

        Public ReadOnly Property Available As Integer Implements IConnectionIO.Available
            Get
                Dim value As Integer = 0
                Try
                    ' Exceptions are swallowed, so a port that has disappeared reads as 0 waiting
                    ' bytes.
                    If _SerialPort.IsOpen Then value = _SerialPort.BytesToRead
                Catch ex As Exception
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' COM port name, e.g. "COM5"; setting it also names the serial port.
        ''' </summary>
        Public Property Port As String
            Get
                Return _Commport
            End Get
            Set(value As String)
                _Commport = value
                ' SerialPort throws when PortName is set while the port is open, so change Port
                ' only after Disconnect.
                _SerialPort.PortName = value
            End Set
        End Property

        Public ReadOnly Property PID As String
            Get
                Return _Pid
            End Get
        End Property

        ''' <summary>
        ''' Does not wait: returns 0 when nothing is waiting, else up to size bytes.
        ''' </summary>
        Public Function Read(buffer() As Byte, offset As Integer, size As Integer) As Integer Implements IConnectionIO.Read
            Dim nRead As Integer = 0
            Try
                If _SerialPort.IsOpen AndAlso _SerialPort.BytesToRead > 0 Then
                    ' Asking for at most BytesToRead keeps the call from waiting; with size 64 and
                    ' 10 bytes waiting, 10 are read.
                    nRead = _SerialPort.Read(buffer, offset, Math.Min(size, _SerialPort.BytesToRead))
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                    ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return nRead
        End Function

        Public Function Write(buffer() As Byte, offset As Integer, size As Integer) As Integer Implements IConnectionIO.Write
            Dim nWritten As Integer = 0
            Try
                _SerialPort.Write(buffer, offset, size)
                ' SerialPort.Write sends all size bytes or throws, so success reports size and any
                ' logged failure reports 0.
                nWritten = size
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                    ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return nWritten
        End Function

    End Class
End Namespace
