' Replacement for LibUsbDotNet written for this project: a stand-in that calls Debian's libusb-1.0.
' The opened device, its bulk endpoints (IN 0x81, OUT 0x01) and enumeration of the bus.

Namespace LibUsbDotNet

    Public MustInherit Class UsbDevice
        Private _handle As IntPtr
        Private ReadOnly _registry As Main.UsbRegistry
        Private ReadOnly _info As Global.LibUsbDotNet.Info.UsbDeviceInfo
        Private ReadOnly _readers As New List(Of UsbEndpointReader)
        Friend ReadOnly ClaimedInterfaces As New List(Of Integer)

        Friend Sub New(ByVal registry As Main.UsbRegistry, ByVal handle As IntPtr, ByVal desc As LudnMonoLibUsb.MonoUsbApi.DeviceDescriptor)
            _registry = registry
            _handle = handle
            Dim serial As String = ""
            If desc.iSerialNumber <> 0 Then
                Dim buf(255) As Byte
                Dim n As Integer = LudnMonoLibUsb.MonoUsbApi.libusb_get_string_descriptor_ascii(handle, desc.iSerialNumber, buf, buf.Length)
                If n > 0 Then serial = System.Text.Encoding.ASCII.GetString(buf, 0, n)
            End If
            _info = New Global.LibUsbDotNet.Info.UsbDeviceInfo(serial, New Descriptors.UsbDeviceDescriptor(desc.idVendor, desc.idProduct))
        End Sub

        ''' <summary>Every device on the bus, scanned anew on each call; empty when there is no bus or no libusb.</summary>
        Public Shared ReadOnly Property AllLibUsbDevices() As Main.UsbRegDeviceList
            Get
                Return LibUsb.LibUsbRegistry.Scan()
            End Get
        End Property

        Public Shared ReadOnly Property AllDevices() As Main.UsbRegDeviceList
            Get
                Return LibUsb.LibUsbRegistry.Scan()
            End Get
        End Property

        ''' <summary>The first device that the finder matches and that opens, or Nothing.</summary>
        Public Shared Function OpenUsbDevice(ByVal finder As Main.UsbDeviceFinder) As UsbDevice
            For Each reg As Main.UsbRegistry In AllDevices.FindAll(finder)
                Dim dev As UsbDevice = Nothing
                If reg.Open(dev) Then Return dev
            Next
            Return Nothing
        End Function

        Friend ReadOnly Property Handle() As IntPtr
            Get
                Return _handle
            End Get
        End Property

        Public ReadOnly Property Info() As Global.LibUsbDotNet.Info.UsbDeviceInfo
            Get
                Return _info
            End Get
        End Property

        Public ReadOnly Property UsbRegistryInfo() As Main.UsbRegistry
            Get
                Return _registry
            End Get
        End Property

        ''' <summary>
        ''' Each call makes and records a new reader, even when one is already open on that
        ''' endpoint. LibUsbDotNet's OpenEndpointReader instead returns the reader the device
        ''' already holds for that endpoint.
        ''' </summary>
        Public Function OpenEndpointReader(ByVal endpoint As Main.ReadEndpointID) As UsbEndpointReader
            Dim reader As New UsbEndpointReader(Me, CByte(endpoint))
            SyncLock _readers
                _readers.Add(reader)
            End SyncLock
            Return reader
        End Function

        ''' <summary>
        ''' Writers are not recorded on the device, so Close never reaches them, and each call gives
        ''' a new writer. LibUsbDotNet hands back an endpoint already open on that address.
        ''' </summary>
        Public Function OpenEndpointWriter(ByVal endpoint As Main.WriteEndpointID) As UsbEndpointWriter
            Return New UsbEndpointWriter(Me, CByte(endpoint))
        End Function

        ''' <summary>Stops this device's reader threads, releases claimed interfaces and closes the handle.</summary>
        Public Function Close() As Boolean
            If _handle = IntPtr.Zero Then Return False
            SyncLock _readers
                For Each reader As UsbEndpointReader In _readers
                    reader.Abort()
                Next
                _readers.Clear()
            End SyncLock
            For Each interfaceID As Integer In ClaimedInterfaces
                LudnMonoLibUsb.MonoUsbApi.libusb_release_interface(_handle, interfaceID)
            Next
            ClaimedInterfaces.Clear()
            LudnMonoLibUsb.MonoUsbApi.libusb_close(_handle)
            _handle = IntPtr.Zero
            Return True
        End Function

        ''' <summary>
        ''' Standard GET_DESCRIPTOR control request. The length asked for is clamped to the buffer
        ''' (and to 65535), so bufferLength larger than the array is safe.
        ''' </summary>
        Public Function GetDescriptor(ByVal descriptorType As Byte, ByVal index As Byte, ByVal langId As Short, ByVal buffer() As Byte, ByVal bufferLength As Integer, ByRef transferLength As Integer) As Boolean
            transferLength = 0
            If _handle = IntPtr.Zero OrElse buffer Is Nothing Then Return False
            Dim length As Integer = Math.Max(0, Math.Min(Math.Min(bufferLength, buffer.Length), UShort.MaxValue))
            Dim rc As Integer = LudnMonoLibUsb.MonoUsbApi.libusb_control_transfer(_handle, &H80, 6,
                CUShort((CInt(descriptorType) << 8) Or index), CUShort(langId And &HFFFF), buffer, CUShort(length), 1000)
            If rc < 0 Then Return False
            transferLength = rc
            Return True
        End Function
    End Class

    ''' <summary>A whole device: the caller picks its configuration and claims its interfaces.</summary>
    Public Interface IUsbDevice
        Function SetConfiguration(ByVal config As Byte) As Boolean
        Function ClaimInterface(ByVal interfaceID As Integer) As Boolean
        ReadOnly Property UsbRegistryInfo() As Main.UsbRegistry
    End Interface

    ''' <summary>Bulk IN endpoint: Read on demand, or a reader thread raising DataReceived while DataReceivedEnabled.</summary>
    Public Class UsbEndpointReader
        Implements IDisposable
        Private ReadOnly _device As UsbDevice
        Private ReadOnly _endpoint As Byte
        Private _thread As Thread
        Private _enabled As Boolean
        Public Property ReadBufferSize As Integer = 4096
        Public Event DataReceived As EventHandler(Of Main.EndpointDataEventArgs)

        Friend Sub New(ByVal device As UsbDevice, ByVal endpoint As Byte)
            _device = device
            _endpoint = endpoint
        End Sub

        ''' <summary>Bulk read into buffer; transferLength is what arrived, even when the result is IoTimedOut.</summary>
        Public Function Read(ByVal buffer() As Byte, ByVal timeout As Integer, ByRef transferLength As Integer) As Main.ErrorCode
            transferLength = 0
            If _device.Handle = IntPtr.Zero Then Return Main.ErrorCode.NoDevice
            Return CType(LudnMonoLibUsb.MonoUsbApi.libusb_bulk_transfer(_device.Handle, _endpoint, buffer, buffer.Length, transferLength, LudnMonoLibUsb.MonoUsbApi.Ms(timeout)), Main.ErrorCode)
        End Function

        Public Property DataReceivedEnabled() As Boolean
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                If value = _enabled Then Return
                If value Then
                    _enabled = True
                    _thread = New Thread(AddressOf ReadLoop)
                    _thread.IsBackground = True
                    _thread.Start()
                Else
                    Abort()
                End If
            End Set
        End Property

        ''' <summary>Stops the reader thread (waits up to a second for the current 100 ms read to end).</summary>
        Public Sub Abort()
            _enabled = False
            Dim t As Thread = _thread
            _thread = Nothing
            If t IsNot Nothing AndAlso t IsNot Thread.CurrentThread Then t.Join(1000)
        End Sub

        Private Sub ReadLoop()
            While _enabled
                Dim buf(Math.Max(1, ReadBufferSize) - 1) As Byte
                Dim count As Integer
                Dim rc As Main.ErrorCode = Read(buf, 100, count)
                If count > 0 Then RaiseEvent DataReceived(Me, New Main.EndpointDataEventArgs(buf, count))
                If rc <> Main.ErrorCode.None AndAlso rc <> Main.ErrorCode.IoTimedOut Then Exit While
            End While
            _enabled = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Abort()
        End Sub
    End Class

    ''' <summary>Bulk OUT endpoint.</summary>
    Public Class UsbEndpointWriter
        Implements IDisposable
        Private ReadOnly _device As UsbDevice
        Private ReadOnly _endpoint As Byte

        Friend Sub New(ByVal device As UsbDevice, ByVal endpoint As Byte)
            _device = device
            _endpoint = endpoint
        End Sub

        Public Function Write(ByVal buffer() As Byte, ByVal timeout As Integer, ByRef transferLength As Integer) As Main.ErrorCode
            transferLength = 0
            If _device.Handle = IntPtr.Zero Then Return Main.ErrorCode.NoDevice
            Return CType(LudnMonoLibUsb.MonoUsbApi.libusb_bulk_transfer(_device.Handle, _endpoint, buffer, buffer.Length, transferLength, LudnMonoLibUsb.MonoUsbApi.Ms(timeout)), Main.ErrorCode)
        End Function

        ''' <summary>
        ''' Empty in this stub, so disposing a writer aborts nothing. In LibUsbDotNet, disposing an
        ''' endpoint aborts it and removes it from the device's active endpoints.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
