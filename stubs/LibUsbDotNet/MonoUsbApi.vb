' Replacement for LibUsbDotNet written for this project: a stand-in that calls Debian's libusb-1.0
' (libusb-1.0.so.0) through P/Invoke. This file holds the native calls and the one shared context.

Namespace LibUsbDotNet.LudnMonoLibUsb

    ''' <summary>
    ''' libusb-1.0 entry points used by the other classes. Context is IntPtr.Zero when the library is
    ''' missing or libusb_init fails; every caller then treats the bus as empty.
    ''' </summary>
    Public NotInheritable Class MonoUsbApi
        Private Const LibUsb As String = "libusb-1.0.so.0"
        Friend Const ErrorTimeout As Integer = -7
        Private Shared _context As IntPtr = IntPtr.Zero
        Private Shared _tried As Boolean = False
        Private Shared ReadOnly _lock As New Object

        Private Sub New()
        End Sub

        ''' <summary>Sequential copy of struct libusb_device_descriptor (18 bytes).</summary>
        <StructLayout(LayoutKind.Sequential)>
        Friend Structure DeviceDescriptor
            Public bLength As Byte
            Public bDescriptorType As Byte
            Public bcdUSB As UShort
            Public bDeviceClass As Byte
            Public bDeviceSubClass As Byte
            Public bDeviceProtocol As Byte
            Public bMaxPacketSize0 As Byte
            Public idVendor As UShort
            Public idProduct As UShort
            Public bcdDevice As UShort
            Public iManufacturer As Byte
            Public iProduct As Byte
            Public iSerialNumber As Byte
            Public bNumConfigurations As Byte
        End Structure

        Friend Shared ReadOnly Property Context() As IntPtr
            Get
                SyncLock _lock
                    If Not _tried Then
                        _tried = True
                        Try
                            Dim ctx As IntPtr = IntPtr.Zero
                            If libusb_init(ctx) = 0 Then _context = ctx
                        Catch ex As Exception
                            ' DllNotFoundException / EntryPointNotFoundException: no libusb here.
                            _context = IntPtr.Zero
                        End Try
                    End If
                    Return _context
                End SyncLock
            End Get
        End Property

        <DllImport(LibUsb, CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function libusb_init(ByRef ctx As IntPtr) As Integer
        End Function

        <DllImport(LibUsb, CallingConvention:=CallingConvention.Cdecl)>
        Friend Shared Function libusb_get_device_list(ByVal ctx As IntPtr, ByRef list As IntPtr) As IntPtr
        End Function

        <DllImport(LibUsb, CallingConvention:=CallingConvention.Cdecl)>
        Friend Shared Sub libusb_free_device_list(ByVal list As IntPtr, ByVal unrefDevices As Integer)
        End Sub

        <DllImport(LibUsb, CallingConvention:=CallingConvention.Cdecl)>
        Friend Shared Function libusb_get_device_descriptor(ByVal dev As IntPtr, ByRef desc As DeviceDescriptor) As Integer
        End Function

        <DllImport(LibUsb, CallingConvention:=CallingConvention.Cdecl)>
        Friend Shared Function libusb_get_bus_number(ByVal dev As IntPtr) As Byte
        End Function

        <DllImport(LibUsb, CallingConvention:=CallingConvention.Cdecl)>
        Friend Shared Function libusb_get_device_address(ByVal dev As IntPtr) As Byte
        End Function

        <DllImport(LibUsb, CallingConvention:=CallingConvention.Cdecl)>
        Friend Shared Function libusb_open(ByVal dev As IntPtr, ByRef handle As IntPtr) As Integer
        End Function

        <DllImport(LibUsb, CallingConvention:=CallingConvention.Cdecl)>
        Friend Shared Sub libusb_close(ByVal handle As IntPtr)
        End Sub

        <DllImport(LibUsb, CallingConvention:=CallingConvention.Cdecl)>
        Friend Shared Function libusb_get_string_descriptor_ascii(ByVal handle As IntPtr, ByVal index As Byte, <[In], Out> ByVal data() As Byte, ByVal length As Integer) As Integer
        End Function

        <DllImport(LibUsb, CallingConvention:=CallingConvention.Cdecl)>
        Friend Shared Function libusb_control_transfer(ByVal handle As IntPtr, ByVal bmRequestType As Byte, ByVal bRequest As Byte, ByVal wValue As UShort, ByVal wIndex As UShort, <[In], Out> ByVal data() As Byte, ByVal wLength As UShort, ByVal timeout As UInteger) As Integer
        End Function

        <DllImport(LibUsb, CallingConvention:=CallingConvention.Cdecl)>
        Friend Shared Function libusb_set_configuration(ByVal handle As IntPtr, ByVal configuration As Integer) As Integer
        End Function

        <DllImport(LibUsb, CallingConvention:=CallingConvention.Cdecl)>
        Friend Shared Function libusb_claim_interface(ByVal handle As IntPtr, ByVal interfaceNumber As Integer) As Integer
        End Function

        <DllImport(LibUsb, CallingConvention:=CallingConvention.Cdecl)>
        Friend Shared Function libusb_release_interface(ByVal handle As IntPtr, ByVal interfaceNumber As Integer) As Integer
        End Function

        <DllImport(LibUsb, CallingConvention:=CallingConvention.Cdecl)>
        Friend Shared Function libusb_bulk_transfer(ByVal handle As IntPtr, ByVal endpoint As Byte, <[In], Out> ByVal data() As Byte, ByVal length As Integer, ByRef transferred As Integer, ByVal timeout As UInteger) As Integer
        End Function

        ''' <summary>Negative timeouts become 0, which libusb reads as "wait forever"; callers pass positive values.</summary>
        Friend Shared Function Ms(ByVal timeout As Integer) As UInteger
            Return CUInt(Math.Max(0, timeout))
        End Function
    End Class

End Namespace
