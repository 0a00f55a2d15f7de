' Opens a SerialPort on a named COM port and exposes it through the connection interfaces,
' together with identification strings that callers set and read back. Connect must run before
' Write, which sends the selected bytes as an ASCII string. The constructor, Connect and Write
' pass exceptions to SaveToLogFile rather than throwing. Disconnect and the timeout setters check
' for a missing port, so those members also work on an instance whose port could not be created.
Option Strict On

Imports System
Imports System.IO.Ports
Imports System.Text
Imports System.Diagnostics
Imports LibUsbDotNet
Imports LibUsbDotNet.Main
Imports LibUsbDotNet.Info

Namespace Pribero.Connections
''' <summary>
''' Serial-port connection that implements IConnection and IConnectionIO. The port is built from the
''' COM port name alone, so it keeps SerialPort's own defaults for baud rate, handshaking and
''' timeouts until ReadTimeout or WriteTimeout is set.
''' </summary>
Public Class CDCConnection
    Implements IConnection, IConnectionIO

    Friend Const VID_Pribero_S As String = "VID_0683"
    Protected Friend WithEvents _SerialPort As SerialPort

    Private _Manufacturer As String
    Private _Model As String
    Private _ModelType As Type
    Private _Series As String
    ''' <summary>
    ''' The getters report 10 from the start, while the port keeps its own default timeout until a
    ''' setter copies a value to it.
    ''' </summary>
    Private _ReadTimeout As Integer = 10
    Private _WriteTimeout As Integer = 10
    Private _IsConnected As Boolean = False
    Private _SerialNumber As String = ""
    Private _Commport As String = ""
    Private _Pid As String
    Private _DeviceID As String
    Private _ParentID As String
    Private _GroupName As String
    Private _GroupLabel As String
    Private _ControllerName As String
    Private _writeBuffer(100) As Byte

    Private Sub New()
        'no default constructor
    End Sub
    ''' <summary>
    ''' SerialPort(String) validates the name and throws for Nothing or an empty string. The catch
    ''' logs the error and leaves _SerialPort as Nothing, which Disconnect and the timeout setters
    ''' check for.
    ''' </summary>
    Public Sub New(Commport As String)

        Try
            _SerialPort = New SerialPort(Commport)
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                  ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub


    Public Sub Connect() Implements IConnection.Connect
        Try
            ' Cleared before Open so that a failing Open, caught below, leaves IsConnected False.
            ' On success the flag copies IsOpen and is not updated again until Disconnect.
            _IsConnected = False
            _SerialPort.Open()
            _IsConnected = _SerialPort.IsOpen
        Catch ex As Exception
            logText = "Libusb symbolic name = "
            SaveToLogFile(logFileName, logText)
            logText = "UsbFinder.SerialNumber = "
            SaveToLogFile(logFileName, logText)
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                  ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Public Sub Disconnect() Implements IConnection.Disconnect
        ' The flag is cleared first and Close runs only when a port exists, so Disconnect also
        ' works after a failed constructor.
        _IsConnected = False
        If _SerialPort IsNot Nothing Then _SerialPort.Close()
    End Sub

    Public Sub UsbReader_DataReceived(ByVal sender As Object, ByVal eventArgs As EndpointDataEventArgs)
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
            ' Zero and negative values, including SerialPort.InfiniteTimeout (-1), are ignored, so
            ' an infinite timeout cannot be set through this property. A positive value is kept in
            ' the field even when no port exists.
            If value > 0 Then
                _ReadTimeout = value
                If _SerialPort IsNot Nothing Then _SerialPort.ReadTimeout = value
            End If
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
            ' Same rule as ReadTimeout: only positive values are stored and forwarded to the port,
            ' in milliseconds.
            If value > 0 Then
                _WriteTimeout = value
                If _SerialPort IsNot Nothing Then _SerialPort.WriteTimeout = value
            End If
        End Set
    End Property

    Public ReadOnly Property Available As Integer Implements IConnectionIO.Available
        Get
            Dim value As Integer = 0
            Try
                ' Counts the bytes waiting in the receive buffer. A closed port or any exception,
                ' including a missing port, gives 0 without logging.
                If _SerialPort.IsOpen Then value = _SerialPort.BytesToRead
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

    ''' <summary>
    ''' ParentID, GroupName, GroupLabel and ControllerName, like DeviceID, only store what callers
    ''' assign and start as Nothing. No member of this class reads them.
    ''' </summary>
    Public Property ParentID As String
        Get
            Return _ParentID
        End Get
        Set(value As String)
            _ParentID = value
        End Set
    End Property

    Public Property GroupName As String
        Get
            Return _GroupName
        End Get
        Set(value As String)
            _GroupName = value
        End Set
    End Property

    Public Property GroupLabel As String
        Get
            Return _GroupLabel
        End Get
        Set(value As String)
            _GroupLabel = value
        End Set
    End Property

    Public Property ControllerName As String
        Get
            Return _ControllerName
        End Get
        Set(value As String)
            _ControllerName = value
        End Set
    End Property

    Public Function Read(buffer() As Byte, offset As Integer, size As Integer) As Integer Implements IConnectionIO.Read
        Dim nRead As Integer
        Return nRead
    End Function

    Public Function Write(buffer() As Byte, offset As Integer, size As Integer) As Integer Implements IConnectionIO.Write
        Dim nWritten As Integer = 0
        Dim uw As Integer

        Try
            ' Each byte decodes to one ASCII character, so Substring picks the same span that
            ' offset and size mark in the array. For example, bytes ABCDE with offset 1 and size 3
            ' send BCD.
            Dim strCommand As String = ASCIIEncoding.ASCII.GetString(buffer).Substring(offset, size)
            _SerialPort.Write(strCommand)
            ' Substring returns exactly size characters, so this equals size on success. A range
            ' past the buffer end throws, is logged and leaves the result at 0.
            nWritten = strCommand.Length
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
        Return nWritten
    End Function


    Private Function GetGroupName(sPID As String, USBControllerID As String) As String

        Dim groupNameOut As String
        Dim groupName As String = ""

        Try
            groupNameOut = groupName
            Return groupNameOut
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                 ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            groupNameOut = groupName
            Return groupNameOut
        End Try
    End Function


End Class
End Namespace
