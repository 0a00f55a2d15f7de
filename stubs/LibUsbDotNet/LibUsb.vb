' Replacement for LibUsbDotNet written for this project: a stand-in that calls Debian's libusb-1.0.
' A registry entry for one libusb device, and the opened device behind it.

Namespace LibUsbDotNet.LibUsb

    ''' <summary>
    ''' One entry of libusb_get_device_list. The entry keeps bus number and address, not the native
    ''' pointer, and finds the device again when opened, so no native reference outlives the scan.
    ''' </summary>
    Public Class LibUsbRegistry
        Inherits Main.UsbRegistry
        Private ReadOnly _index As Integer
        Private ReadOnly _bus As Byte
        Private ReadOnly _address As Byte
        Private ReadOnly _vid As Integer
        Private ReadOnly _pid As Integer
        Private _serial As String

        Friend Sub New(ByVal index As Integer, ByVal bus As Byte, ByVal address As Byte, ByVal vid As Integer, ByVal pid As Integer)
            _index = index
            _bus = bus
            _address = address
            _vid = vid
            _pid = pid
        End Sub

        ''' <summary>Position in the libusb device list at scan time.</summary>
        Public ReadOnly Property DeviceIndex() As Integer
            Get
                Return _index
            End Get
        End Property

        Public Overrides ReadOnly Property Pid() As Integer
            Get
                Return _pid
            End Get
        End Property

        Friend Overrides ReadOnly Property Vid() As Integer
            Get
                Return _vid
            End Get
        End Property

        ''' <summary>Serial string descriptor, read once by opening the device ("" when that fails).</summary>
        Friend Overrides ReadOnly Property SerialNumber() As String
            Get
                If _serial Is Nothing Then
                    Dim dev As UsbDevice = Nothing
                    If Open(dev) Then
                        _serial = dev.Info.SerialString
                        dev.Close()
                    Else
                        _serial = ""
                    End If
                End If
                Return _serial
            End Get
        End Property

        ''' <summary>Windows-style name, e.g. USB#VID_0683&amp;PID_2008#serial.</summary>
        Public Overrides ReadOnly Property SymbolicName() As String
            Get
                Return String.Format("USB#VID_{0:X4}&PID_{1:X4}#{2}", _vid, _pid, SerialNumber)
            End Get
        End Property

        Public Overrides Function Open(ByRef usbDevice As UsbDevice) As Boolean
            usbDevice = Nothing
            Dim ctx As IntPtr = LudnMonoLibUsb.MonoUsbApi.Context
            If ctx = IntPtr.Zero Then Return False
            Dim list As IntPtr = IntPtr.Zero
            Try
                Dim n As Long = LudnMonoLibUsb.MonoUsbApi.libusb_get_device_list(ctx, list).ToInt64()
                For i As Integer = 0 To CInt(n) - 1
                    Dim dev As IntPtr = Marshal.ReadIntPtr(list, i * IntPtr.Size)
                    If LudnMonoLibUsb.MonoUsbApi.libusb_get_bus_number(dev) = _bus AndAlso
                       LudnMonoLibUsb.MonoUsbApi.libusb_get_device_address(dev) = _address Then
                        Dim handle As IntPtr = IntPtr.Zero
                        If LudnMonoLibUsb.MonoUsbApi.libusb_open(dev, handle) = 0 Then
                            Dim desc As New LudnMonoLibUsb.MonoUsbApi.DeviceDescriptor
                            LudnMonoLibUsb.MonoUsbApi.libusb_get_device_descriptor(dev, desc)
                            usbDevice = New LibUsbDevice(Me, handle, desc)
                        End If
                        Exit For
                    End If
                Next
            Catch ex As Exception
                usbDevice = Nothing
            Finally
                If list <> IntPtr.Zero Then LudnMonoLibUsb.MonoUsbApi.libusb_free_device_list(list, 1)
            End Try
            Return usbDevice IsNot Nothing
        End Function

        ''' <summary>Every device on the bus; empty when libusb is missing, fails to start, or sees no bus.</summary>
        Friend Shared Function Scan() As Main.UsbRegDeviceList
            Dim result As New Main.UsbRegDeviceList
            Dim ctx As IntPtr = LudnMonoLibUsb.MonoUsbApi.Context
            If ctx = IntPtr.Zero Then Return result
            Dim list As IntPtr = IntPtr.Zero
            Try
                Dim n As Long = LudnMonoLibUsb.MonoUsbApi.libusb_get_device_list(ctx, list).ToInt64()
                For i As Integer = 0 To CInt(n) - 1
                    Dim dev As IntPtr = Marshal.ReadIntPtr(list, i * IntPtr.Size)
                    Dim desc As New LudnMonoLibUsb.MonoUsbApi.DeviceDescriptor
                    If LudnMonoLibUsb.MonoUsbApi.libusb_get_device_descriptor(dev, desc) = 0 Then
                        result.Add(New LibUsbRegistry(i, LudnMonoLibUsb.MonoUsbApi.libusb_get_bus_number(dev),
                                                      LudnMonoLibUsb.MonoUsbApi.libusb_get_device_address(dev),
                                                      desc.idVendor, desc.idProduct))
                    End If
                Next
            Catch ex As Exception
                ' Nothing throws out of a scan; what was listed so far is kept.
            Finally
                If list <> IntPtr.Zero Then LudnMonoLibUsb.MonoUsbApi.libusb_free_device_list(list, 1)
            End Try
            Return result
        End Function
    End Class

    ''' <summary>An opened libusb device: a whole device, so configuration and interfaces are chosen here.</summary>
    Friend Class LibUsbDevice
        Inherits UsbDevice
        Implements IUsbDevice

        Friend Sub New(ByVal registry As Main.UsbRegistry, ByVal handle As IntPtr, ByVal desc As LudnMonoLibUsb.MonoUsbApi.DeviceDescriptor)
            MyBase.New(registry, handle, desc)
        End Sub

        Public Function SetConfiguration(ByVal config As Byte) As Boolean Implements IUsbDevice.SetConfiguration
            If Handle = IntPtr.Zero Then Return False
            Return LudnMonoLibUsb.MonoUsbApi.libusb_set_configuration(Handle, config) = 0
        End Function

        Public Function ClaimInterface(ByVal interfaceID As Integer) As Boolean Implements IUsbDevice.ClaimInterface
            If Handle = IntPtr.Zero Then Return False
            If LudnMonoLibUsb.MonoUsbApi.libusb_claim_interface(Handle, interfaceID) <> 0 Then Return False
            ClaimedInterfaces.Add(interfaceID)
            Return True
        End Function

        Private ReadOnly Property RegistryInfo() As Main.UsbRegistry Implements IUsbDevice.UsbRegistryInfo
            Get
                Return UsbRegistryInfo
            End Get
        End Property
    End Class

End Namespace
