Namespace Pribero.Devices
    ''' <summary>
    ''' Driver for the DI-4730, the same family as the DI-4718: everything but the model name is the
    ''' DI-4718's. Model "DI-4730" over USB and "DI-4730E" over Ethernet.
    ''' </summary>
    Public Class DI4730
        Inherits DI4718

        Friend Shadows Const ModelName As String = "DI-4730"

        Public Sub New(ByVal myUSBDevice As LibUsbDotNet.Main.UsbRegistry, ByVal serialNumber As String)
            MyBase.New(myUSBDevice, serialNumber)
            _ModelNumber = ModelName
        End Sub

        Public Sub New(ByVal myConnection As Connections.UDPConnection) 'udp connection object
            MyBase.New(myConnection)
            _ModelNumber = "DI-4730E"
        End Sub
    End Class
End Namespace
