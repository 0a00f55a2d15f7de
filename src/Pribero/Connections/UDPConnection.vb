Namespace Pribero.Connections
    ''' <summary>
    ''' Ethernet connection to a device's command port. Each Write is one datagram and each Read
    ''' returns one whole datagram. Inside this class the name IPAddress is the property, so the
    ''' framework type is always written as System.Net.IPAddress.
    ''' </summary>
    Public Class UDPConnection
        Implements IConnection, IConnectionIO

        Private _Manufacturer As String
        Private _Model, _Series As String
        Private _ModelType As Type
        Private _ReadTimeout As Integer = 100
        Private _WriteTimeout As Integer = 50
        Private _IsConnected As Boolean = False
        Private _IPAddress As New List(Of String)
        Private _MACAddress As String = ""
        Private _Port As Integer = 51235
        Private _UDPKey As Long = 0
        ''' <summary>
        ''' Bound to an OS-chosen local port and connected to IPAddress(0):Port once Connect
        ''' returns, so callers read the local port from _UDPSocket.Client.LocalEndPoint.
        ''' </summary>
        Public _UDPSocket As System.Net.Sockets.UdpClient
        Public _SerialNumber As String = ""
        ''' <summary>
        ''' "address:port" of the discovery listener that heard this device.
        ''' </summary>
        Public _LocalEndpoint As String = ""

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Nothing is opened here. Model and Series come from the device class's ModelName.
        ''' </summary>
        Public Sub New(ByVal modelType As Type)
            _Manufacturer = Constants.Manufacturer
            _ModelType = modelType
            Try
                If modelType Is GetType(Devices.DI4008) Then
                    _Model = Devices.DI4008.ModelName
                ElseIf modelType Is GetType(Devices.DI2109) Then
                    _Model = Devices.DI2109.ModelName
                ElseIf modelType Is GetType(Devices.DI4108) Then
                    _Model = Devices.DI4108.ModelName
                ElseIf modelType Is GetType(Devices.DI1210) Then
                    _Model = Devices.DI1210.ModelName
                ElseIf modelType Is GetType(Devices.DI4785) Then
                    _Model = Devices.DI4785.ModelName
                ElseIf modelType Is GetType(Devices.DI4718bx) Then
                    _Model = Devices.DI4718bx.ModelName
                ElseIf modelType Is GetType(Devices.DI5108) Then
                    _Model = Devices.DI5108.ModelName
                ElseIf modelType Is GetType(Devices.DI4208) Then
                    _Model = Devices.DI4208.ModelName
                ElseIf modelType Is GetType(Devices.DI4718) Then
                    _Model = Devices.DI4718.ModelName
                ElseIf modelType Is GetType(Devices.DI4730) Then
                    _Model = Devices.DI4730.ModelName
                Else
                    logText = "Model: " & modelType.Name & " is not supported"
                    SaveToLogFile(logFileName, logText)
                End If
                _Series = _Model
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing when already connected. Uses Port (51235 unless changed).
        ''' </summary>
        Public Sub Connect() Implements IConnection.Connect
            If _IsConnected Then Exit Sub
            Try
                _UDPSocket = New System.Net.Sockets.UdpClient(0)
                _UDPSocket.Connect(System.Net.IPAddress.Parse(_IPAddress(0)), _Port)
                _IsConnected = True
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
        End Sub

        Public Sub Disconnect() Implements IConnection.Disconnect
            _IsConnected = False
            If _UDPSocket IsNot Nothing Then
                _UDPSocket.Close()
                _UDPSocket = Nothing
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

        ''' <summary>
        ''' Milliseconds a Read waits for a datagram.
        ''' </summary>
        Public Property ReadTimeout() As Integer Implements IConnection.ReadTimeout
            Get
                Return _ReadTimeout
            End Get
            Set(ByVal Value As Integer)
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
        ''' Size of the next waiting datagram, or 0 when not connected.
        ''' </summary>
        Public ReadOnly Property Available() As Integer Implements IConnectionIO.Available
            Get
                Dim value As Integer = 0
                Try
                    If _IsConnected Then value = _UDPSocket.Available
                Catch ex As Exception
                End Try
                Return value
            End Get
        End Property

        ''' <summary>
        ''' Addresses the device answered from; discovery adds them and readers use item 0.
        ''' </summary>
        Public ReadOnly Property IPAddress() As List(Of String)
            Get
                Return _IPAddress
            End Get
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
                _Port = value
            End Set
        End Property

        Public Property UDPKey() As Long
            Get
                Return _UDPKey
            End Get
            Set(ByVal value As Long)
                _UDPKey = value
            End Set
        End Property

        ''' <summary>
        ''' Waits up to ReadTimeout ms for one datagram and copies all of it from offset on, cut
        ''' only at the end of buffer (size is not a limit). Returns the bytes copied, 0 on timeout.
        ''' </summary>
        Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Read
            Dim nRead As Integer = 0
            Try
                If _IsConnected AndAlso _UDPSocket.Client.Poll(_ReadTimeout * 1000, System.Net.Sockets.SelectMode.SelectRead) Then
                    Dim remoteEndPoint As New System.Net.IPEndPoint(System.Net.IPAddress.Any, 0)
                    Dim datagram() As Byte = _UDPSocket.Receive(remoteEndPoint)
                    nRead = Math.Min(datagram.Length, buffer.Length - offset)
                    Array.Copy(datagram, 0, buffer, offset, nRead)
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return nRead
        End Function

        ''' <summary>
        ''' Sends buffer(offset) to buffer(offset + size - 1) as one datagram.
        ''' </summary>
        Public Function Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Write
            Dim nWritten As Integer = 0
            Try
                Dim datagram(size - 1) As Byte
                Array.Copy(buffer, offset, datagram, 0, size)
                nWritten = _UDPSocket.Send(datagram, size)
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            Return nWritten
        End Function

    End Class
End Namespace
