' Replacement for LibUsbDotNet written for this project: a stand-in that calls Debian's libusb-1.0.
' Registry entries, the list of them, the finder used to pick entries, and the small value types.

Namespace LibUsbDotNet.Main

    ''' <summary>One device seen on the bus. It is opened only through Open or Device.</summary>
    Public MustInherit Class UsbRegistry
        Public MustOverride ReadOnly Property Pid() As Integer
        Public MustOverride ReadOnly Property SymbolicName() As String
        Public MustOverride Function Open(ByRef usbDevice As UsbDevice) As Boolean
        Friend MustOverride ReadOnly Property Vid() As Integer
        Friend MustOverride ReadOnly Property SerialNumber() As String

        Private _device As UsbDevice

        ''' <summary>The device opened once through Open and kept; Nothing when it cannot be opened.</summary>
        Public ReadOnly Property Device() As UsbDevice
            Get
                If _device Is Nothing Then Open(_device)
                Return _device
            End Get
        End Property
    End Class

    Public Class UsbRegDeviceList
        Implements IEnumerable(Of UsbRegistry)
        Private ReadOnly _items As New List(Of UsbRegistry)

        Public Sub New()
        End Sub

        Friend Sub Add(ByVal item As UsbRegistry)
            _items.Add(item)
        End Sub

        ''' <summary>Entries whose vendor id, product id and serial string match every part the finder sets.</summary>
        Public Function FindAll(ByVal finder As UsbDeviceFinder) As UsbRegDeviceList
            Dim result As New UsbRegDeviceList
            For Each item As UsbRegistry In _items
                If finder.Matches(item) Then result.Add(item)
            Next
            Return result
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As UsbRegistry
            Get
                Return _items(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of UsbRegistry) Implements IEnumerable(Of UsbRegistry).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    ''' <summary>Vid / Pid of Integer.MaxValue and a Nothing or empty SerialNumber match anything.</summary>
    Public Class UsbDeviceFinder
        Friend Const AnyId As Integer = Integer.MaxValue
        Public Property Vid As Integer = AnyId
        Public Property Pid As Integer = AnyId
        Public Property SerialNumber As String

        Public Sub New(ByVal vid As Integer)
            Me.Vid = vid
        End Sub

        Public Sub New(ByVal vid As Integer, ByVal pid As Integer, ByVal serialNumber As String)
            Me.Vid = vid
            Me.Pid = pid
            Me.SerialNumber = serialNumber
        End Sub

        Friend Function Matches(ByVal item As UsbRegistry) As Boolean
            Return (Vid = AnyId OrElse Vid = item.Vid) AndAlso
                   (Pid = AnyId OrElse Pid = item.Pid) AndAlso
                   (String.IsNullOrEmpty(SerialNumber) OrElse String.Equals(SerialNumber, item.SerialNumber, StringComparison.Ordinal))
        End Function
    End Class

    Public Class EndpointDataEventArgs
        Inherits EventArgs
        Private ReadOnly _buffer() As Byte
        Private ReadOnly _count As Integer

        Friend Sub New(ByVal buffer() As Byte, ByVal count As Integer)
            _buffer = buffer
            _count = count
        End Sub

        Public ReadOnly Property Buffer() As Byte()
            Get
                Return _buffer
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return _count
            End Get
        End Property
    End Class

    ''' <summary>Bulk IN endpoint addresses.</summary>
    Public Enum ReadEndpointID As Byte
        Ep01 = &H81
    End Enum

    ''' <summary>Bulk OUT endpoint addresses.</summary>
    Public Enum WriteEndpointID As Byte
        Ep01 = &H1
    End Enum

    ''' <summary>Result of a transfer: None, or the libusb-1.0 error number it failed with.</summary>
    Public Enum ErrorCode
        None = 0
        IoError = -1
        InvalidParam = -2
        AccessDenied = -3
        NoDevice = -4
        NotFound = -5
        Busy = -6
        IoTimedOut = -7
        Overflow = -8
        Pipe = -9
        Interrupted = -10
        InsufficientMemory = -11
        NotSupported = -12
        Other = -99
    End Enum

End Namespace
