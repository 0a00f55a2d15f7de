' Wraps one SerialPort, set up in the constructor for a named COM port, behind IConnection and
' IConnectionIO. Callers construct with a port name, call Connect, move bytes with Available, Read
' and Write, then call Disconnect. IsConnected changes only in Connect and Disconnect, so it shows
' the port state as of those calls. Exceptions from the constructor, Connect, Read and Write go to
' SaveToLogFile and are not rethrown, so failures show up as a zero count or a false IsConnected.
Option Strict On

Imports System
Imports System.Diagnostics
Imports System.IO.Ports
Imports System.Management
Imports System.Windows.Forms
Imports LibUsbDotNet
Imports LibUsbDotNet.Info
Imports LibUsbDotNet.Main



Namespace Pribero.Connections
Public Class ArduinoConnection
    Implements IConnection, IConnectionIO

    Protected Friend WithEvents _SerialPort As SerialPort

    Private _Manufacturer As String
    Private _Model As String
    Private _ModelType As Type
    Private _Series As String
    Private _ReadTimeout As Integer = 10
    Private _WriteTimeout As Integer = 10
    Private _IsConnected As Boolean = False
    Private _SerialNumber As String = ""
    Private _Commport As String = ""
    Private _Pid As String = "188"
    Private _DeviceID As String = ""
    Private _ParentID As String
    Private _GroupName As String
    Private _GroupLabel As String
    Private _ControllerName As String
    Private _writeBuffer(100) As Byte


    Private Sub New()
        'no default constructor
    End Sub
    Public Sub New(Commport As String)

        Try
            _SerialPort = New SerialPort

            ' The PortName setter throws for a Nothing or empty name. The catch below then logs
            ' it, and Manufacturer and Model stay Nothing because they are assigned after this
            ' line.
            _SerialPort.PortName = Commport
            _SerialPort.RtsEnable = True
            _SerialPort.DtrEnable = False
            ' A threshold of one raises DataReceived as soon as any byte is in the receive buffer.
            _SerialPort.ReceivedBytesThreshold = 1
            ' Timeouts are in milliseconds. A Read that sees no data within 10 ms throws
            ' TimeoutException, which Read catches, logs and reports as zero bytes.
            _SerialPort.ReadTimeout = 10
            _SerialPort.WriteTimeout = 10
            _Manufacturer = "Pribero Instruments Inc."
            _Model = "DI-188"

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                  ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try


    End Sub

    Public Sub Connect() Implements IConnection.Connect
        Try
            ' Cleared before Open so that a failing Open, whose exception is caught below, leaves
            ' IsConnected False.
            _IsConnected = False
            _SerialPort.Open()
            _IsConnected = _SerialPort.IsOpen
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
             ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Public Sub Disconnect() Implements IConnection.Disconnect
        _SerialPort.Close()
        _IsConnected = _SerialPort.IsOpen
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

        End Get
    End Property

    Public Property ReadTimeout As Integer Implements IConnection.ReadTimeout
        Get

        End Get
        Set(value As Integer)

        End Set
    End Property

    Public ReadOnly Property Series As String Implements IConnection.Series
        Get

        End Get
    End Property

    Public Property WriteTimeout As Integer Implements IConnection.WriteTimeout
        Get

        End Get
        Set(value As Integer)

        End Set
    End Property

    Public ReadOnly Property Available As Integer Implements IConnectionIO.Available
        Get
            Dim value As Integer = 0
            Try
                If _SerialPort.IsOpen Then
                    ' Counts the bytes already in the receive buffer. A closed port gives 0, and
                    ' so does a query that throws; that exception is dropped without logging.
                    value = _SerialPort.BytesToRead()
                End If
            Catch ex As Exception
            End Try
            Return value
        End Get
    End Property

    Public ReadOnly Property PID As String
        Get
            Return _Pid
        End Get
    End Property

    Public Property DeviceID As String
        Get
            Return _DeviceID
        End Get
        Set(value As String)
            _DeviceID = value
        End Set
    End Property

    Public Function Read(buffer() As Byte, offset As Integer, size As Integer) As Integer Implements IConnectionIO.Read
        Dim nRead As Integer
        Try
            ' Blocks until at least one byte arrives or the timeout passes, then returns up to
            ' size bytes. On any exception nRead keeps its default of 0.
            nRead = _SerialPort.Read(buffer, offset, size)
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
        Return nRead
    End Function

    Public Function Write(buffer() As Byte, offset As Integer, size As Integer) As Integer Implements IConnectionIO.Write
        Dim nWritten As Integer = 0
        Dim uw As Integer

        Try
            ' ASCII decoding gives one character per byte, so offset and size select the same span
            ' in the string as in the array. For example, bytes ABCDE with offset 1 and size 3
            ' send BCD and return 3. An offset plus size past the buffer end makes Substring
            ' throw, which is logged, and the method returns 0.
            Dim strCommand As String = ASCIIEncoding.ASCII.GetString(buffer).Substring(offset, size)
            _SerialPort.Write(strCommand)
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
