Namespace Pribero.Connections
    ''' <summary>
    ''' TCP connection to an XPort serial server (DI-710 over Ethernet, port 10001). Inside this
    ''' class the name IPAddress is the property, so the framework type is written in full.
    ''' </summary>
    Public Class TCPConnection
        Implements IConnection, IConnectionIO

        Private _Manufacturer As String
        Private _Model, _Series As String
        Private _ModelType As Type
        ''' <summary>
        ''' Both timeouts are in milliseconds and reach the stream only inside Connect, so a change
        ''' made after Connect applies from the next Connect on.
        ''' </summary>
        Private _ReadTimeout As Integer = 100
        Private _WriteTimeout As Integer = 50
        Private _IsConnected As Boolean = False
        ''' <summary>
        ''' Must hold text that System.Net.IPAddress.Parse accepts before Connect is called;
        ''' otherwise Connect logs the error and IsConnected stays False.
        ''' </summary>
        Private _IPAddress As String = ""
        ''' <summary>
        ''' Only stored and returned here; Connect addresses the device by IP address and port
        ''' alone.
        ''' </summary>
        Private _MACAddress As String = ""
        Private _Port As Integer = 10001
        Private _TcpClient As System.Net.Sockets.TcpClient

        ''' <summary>
        ''' Private so every instance is built with a model type.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' modelType may be Nothing (an unknown model); Model then stays Nothing.
        ''' </summary>
        Public Sub New(ByVal modelType As Type)
            _Manufacturer = Constants.Manufacturer
            _ModelType = modelType
            ' Any type other than DI710 leaves Model and Series Nothing.
            If modelType Is GetType(Devices.DI710) Then
                _Model = Devices.DI710.ModelName
            End If
            _Series = _Model
        End Sub

        Public Sub Connect() Implements IConnection.Connect
            Try
                ' Cleared first so a failed attempt reports not connected even when an earlier
                ' attempt succeeded.
                _IsConnected = False
                ' Each call builds a fresh client, so call Disconnect first to close the previous
                ' one.
                _TcpClient = New System.Net.Sockets.TcpClient()
                _TcpClient.Connect(System.Net.IPAddress.Parse(_IPAddress), _Port)
                ' With these timeouts a blocked Read or Write throws once the limit passes; Read
                ' and Write log that and return 0.
                _TcpClient.GetStream().ReadTimeout = _ReadTimeout
                _TcpClient.GetStream().WriteTimeout = _WriteTimeout
                ' Taken from the client rather than set to True, so the flag reflects what the
                ' socket reports.
                _IsConnected = _TcpClient.Connected
            Catch ex As Exception
                ' Errors are logged, not thrown, so callers learn of a failed Connect only through
                ' IsConnected.
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
        End Sub

        Public Sub Disconnect() Implements IConnection.Disconnect
            _IsConnected = False
            ' A second call finds the client already Nothing and does nothing.
            If _TcpClient IsNot Nothing Then
                _TcpClient.Close()
                _TcpClient = Nothing
            End If
        End Sub

        Public ReadOnly Property IsConnected() As Boolean Implements IConnection.IsConnected
            Get
                Return _IsConnected
            End Get
        End Property

        Public ReadOnly Property Manufacturer() As String Implements IConnection.Manufacturer
            Get
                Return _Manufacturer
            End Get
        End Property

        Public ReadOnly Property Model() As String Implements IConnection.Model
            Get
                Return _Model
            End Get
        End Property

        Public ReadOnly Property ModelType() As Type Implements IConnection.ModelType
            Get
                Return _ModelType
            End Get
        End Property

        Public Property ReadTimeout() As Integer Implements IConnection.ReadTimeout
            Get
                Return _ReadTimeout
            End Get
            Set(ByVal Value As Integer)
                ' Zero or negative values are ignored; setting 0 leaves the previous value, for
                ' example the default 100.
                If Value > 0 Then _ReadTimeout = Value
            End Set
        End Property

        Public ReadOnly Property Series() As String Implements IConnection.Series
            Get
                Return _Series
            End Get
        End Property

        Public Property WriteTimeout() As Integer Implements IConnection.WriteTimeout
            Get
                Return _WriteTimeout
            End Get
            Set(ByVal Value As Integer)
                If Value > 0 Then _WriteTimeout = Value
            End Set
        End Property

        ''' <summary>
        ''' Bytes waiting on the stream, or 0 when not connected.
        ''' </summary>
        Public ReadOnly Property Available() As Integer Implements IConnectionIO.Available
            Get
                Dim value As Integer = 0
                Try
                    ' Read only while IsConnected is True; any exception from the client is
                    ' swallowed and 0 is returned.
                    If _IsConnected Then value = _TcpClient.Available
                Catch ex As Exception
                End Try
                Return value
            End Get
        End Property

        Public Property IPAddress() As String
            Get
                Return _IPAddress
            End Get
            Set(ByVal value As String)
                _IPAddress = value
            End Set
        End Property

        Public Property MACAddress() As String
            Get
                Return _MACAddress
            End Get
            Set(ByVal value As String)
                _MACAddress = value
            End Set
        End Property

        Public Property Port() As Integer
            Get
                Return _Port
            End Get
            Set(ByVal value As Integer)
                ' Used only by the next Connect; an open connection keeps its port.
                _Port = value
            End Set
        End Property

        Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Read
            Dim nRead As Integer = 0
            Try
                ' Waits until at least one byte arrives or ReadTimeout passes and may return fewer
                ' than size bytes; 0 is returned when the peer has closed the stream or on any
                ' logged error, including a call before Connect.
                nRead = _TcpClient.GetStream().Read(buffer, offset, size)
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return nRead
        End Function

        Public Function Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Write
            Dim nWritten As Integer = 0
            Try
                _TcpClient.GetStream().Write(buffer, offset, size)
                ' NetworkStream.Write either sends all size bytes or throws, so success reports
                ' size and any failure reports 0.
                nWritten = size
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return nWritten
        End Function

    End Class
End Namespace
