Namespace Pribero.Connections.UsbLibrary
    ''' <summary>
    ''' Kind of link a discovered device was found on.
    ''' </summary>
    Public NotInheritable Class DeviceNotifier
        ''' <summary>
        ''' XPORT is the status an X-Series device gets when found through its XPort: 0, the
        ''' same as a newly found device (Available).
        ''' </summary>
        Public Enum DeviceType
            XPORT = 0
        End Enum
    End Class
End Namespace
