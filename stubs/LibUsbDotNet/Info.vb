' Replacement for LibUsbDotNet written for this project: a stand-in that calls Debian's libusb-1.0.
' What an opened device reports about itself, plus the descriptor and notifier types callers name.

Namespace LibUsbDotNet.Info

    Public Class UsbDeviceInfo
        Private ReadOnly _serial As String
        Private ReadOnly _descriptor As Descriptors.UsbDeviceDescriptor

        Friend Sub New(ByVal serial As String, ByVal descriptor As Descriptors.UsbDeviceDescriptor)
            _serial = serial
            _descriptor = descriptor
        End Sub

        ''' <summary>The serial-number string descriptor ("" when the device has none).</summary>
        Public ReadOnly Property SerialString() As String
            Get
                Return _serial
            End Get
        End Property

        Public ReadOnly Property Descriptor() As Descriptors.UsbDeviceDescriptor
            Get
                Return _descriptor
            End Get
        End Property
    End Class

End Namespace

Namespace LibUsbDotNet.Descriptors

    Public Enum DescriptorType As Byte
        Device = 1
    End Enum

    Public Class UsbDeviceDescriptor
        Private ReadOnly _vid As UShort
        Private ReadOnly _pid As UShort

        Friend Sub New(ByVal vid As UShort, ByVal pid As UShort)
            _vid = vid
            _pid = pid
        End Sub

        Public ReadOnly Property VendorID() As UShort
            Get
                Return _vid
            End Get
        End Property

        Public ReadOnly Property ProductID() As UShort
            Get
                Return _pid
            End Get
        End Property
    End Class

End Namespace

Namespace LibUsbDotNet.DeviceNotify

    ''' <summary>Named by callers only; hot-plug notification is not provided.</summary>
    Public Interface IDeviceNotifier
    End Interface

    Public Class DeviceNotifyEventArgs
        Inherits EventArgs
    End Class

End Namespace
