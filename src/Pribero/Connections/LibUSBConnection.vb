' Wraps one USB data-acquisition device, reached through LibUsbDotNet, behind the IConnection and
' IConnectionIO interfaces. The constructor takes a registry entry and a serial number. It maps
' the product id to a model name, a series and a device Type, and narrows a device finder by
' product id and serial. Connect opens the registry entry, sets up whole devices, opens a reader
' on endpoint 1 and raises the connected flag. Read depends on that reader, Write opens a writer
' on the opened device for each call, and Disconnect clears the flag and closes the device. The
' constructor, Connect and GetGroupName write their failures to a log instead of throwing.
Imports LibUsbDotNet
Imports LibUsbDotNet.Main

Namespace Pribero.Connections
    Public Class LibUSBConnection
        Implements IConnection, IConnectionIO
        Private _Manufacturer As String
        Private _Model, _Series As String
        ''' <summary>
        ''' The vendor id in its "VID_xxxx" string form; the numeric finders in this class use the
        ''' same id as &amp;H683.
        ''' </summary>
        Friend Const VID_Pribero_S = "VID_0683"
        Private _ModelType As Type
        ''' <summary>
        ''' Default 100; the ReadTimeout setter keeps this unless it is given a positive value.
        ''' </summary>
        Private _ReadTimeout As Integer = 100
        ''' <summary>
        ''' Default 50; the WriteTimeout setter only replaces it with a positive value.
        ''' </summary>
        Private _WriteTimeout As Integer = 50
        ''' <summary>
        ''' Becomes True only after Connect has opened the endpoint reader, and Disconnect resets
        ''' it.
        ''' </summary>
        Private _IsConnected As Boolean = False
        ''' <summary>
        ''' The registry entry that Connect opens; the constructor's Pid switch also reads it.
        ''' </summary>
        Public _libUSBRegistryEntry As UsbRegistry
        ''' <summary>
        ''' Stays Nothing until Connect passes it ByRef to Open; Write and Disconnect both act on
        ''' it.
        ''' </summary>
        Private _myLibUSBDevice As UsbDevice
        Private _SerialNumber As String = ""
        ''' <summary>
        ''' Hex string of the product id without a prefix, for example &amp;H2108 gives "2108",
        ''' which is the form GetGroupName compares against.
        ''' </summary>
        Private _Pid As String
        Private _DeviceID As String
        Private _ParentID As String
        Private _GroupName As String
        Private _GroupLabel As String
        Private _ControllerName As String
        ''' <summary>
        ''' &amp;H683 is the same vendor id as VID_Pribero_S. The constructor narrows the finder by
        ''' Pid and, for most models, by serial number.
        ''' </summary>
        Private _UsbFinder As New UsbDeviceFinder(&H683)
        ''' <summary>
        ''' The bulk reader on endpoint 1 that Connect creates; Read calls it directly, so Read
        ''' needs a successful Connect first.
        ''' </summary>
        Private _UsbReader As UsbEndpointReader

        ''' <summary>
        ''' Private, so every instance has to come from a registry entry and a serial number.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Model, Series, ModelType and _Pid all come from the product id. For example, Pid
        ''' &amp;H2108 with serial "ABC" gives Model "DI-2108", _Pid "2108" and a finder serial of
        ''' "ABC_DI-2108-S". The finder serial for Pid &amp;H2109 uses the "_DI-2109" suffix, even
        ''' though Model is "DI-2108P".
        ''' </summary>
        Public Sub New(ByVal mylibusbRegistryEntry As UsbRegistry, ByVal serialNumber As String)
            _Manufacturer = "Pribero Instruments, Inc"
            _libUSBRegistryEntry = mylibusbRegistryEntry
            ' The finder gets the Pid before the switch, so even an unsupported or failing entry
            ' leaves it narrowed by product id.
            _UsbFinder.Pid = mylibusbRegistryEntry.Pid
            Try
                Select Case mylibusbRegistryEntry.Pid
                    Case &H1100
                        _Model = "DI-1100"
                        _Series = "DI-1100"
                        _ModelType = GetType(WindowsApplication1.Pribero.Devices.DI1100)
                        _Pid = Hex(mylibusbRegistryEntry.Pid)
                        _UsbFinder.SerialNumber = serialNumber & "_DI-1100"
                    Case &H1110
                        _Model = "DI-1110"
                        _Series = "DI-1110"
                        _ModelType = GetType(WindowsApplication1.Pribero.Devices.DI1110)
                        _Pid = Hex(mylibusbRegistryEntry.Pid)
                        _UsbFinder.SerialNumber = serialNumber & "_DI-1110"
                    Case &H1120
                        _Model = "DI-1120"
                        _Series = "DI-1120"
                        _ModelType = GetType(WindowsApplication1.Pribero.Devices.DI1120)
                        _Pid = Hex(mylibusbRegistryEntry.Pid)
                        _UsbFinder.SerialNumber = serialNumber & "_DI-1120"
                    Case &H2008
                        _Model = "DI-2008"
                        _Series = "DI-2008"
                        _ModelType = GetType(WindowsApplication1.Pribero.Devices.DI2008)
                        _Pid = Hex(mylibusbRegistryEntry.Pid)
                        _UsbFinder.SerialNumber = serialNumber & "_DI-2008"
                    Case &H2104
                        _Model = "DI-2104"
                        _Series = "DI-2104"
                        _ModelType = GetType(WindowsApplication1.Pribero.Devices.DI2104)
                        _Pid = Hex(mylibusbRegistryEntry.Pid)
                        _UsbFinder.SerialNumber = serialNumber & "_DI-2104"
                    Case &H2108
                        _Model = "DI-2108"
                        _Series = "DI-2108"
                        _ModelType = GetType(WindowsApplication1.Pribero.Devices.DI2108)
                        _Pid = Hex(mylibusbRegistryEntry.Pid)
                        _UsbFinder.SerialNumber = serialNumber & "_DI-2108-S"
                    Case &H2109
                        _Model = "DI-2108P"
                        _Series = "DI-2108P"
                        _ModelType = GetType(WindowsApplication1.Pribero.Devices.DI2109)
                        _Pid = Hex(mylibusbRegistryEntry.Pid)
                        _UsbFinder.SerialNumber = serialNumber & "_DI-2109"
                    Case &H4008
                        _Model = "DI-4008"
                        _Series = "DI-4008"
                        _ModelType = GetType(WindowsApplication1.Pribero.Devices.DI4008)
                        _Pid = Hex(mylibusbRegistryEntry.Pid)
                        _UsbFinder.SerialNumber = serialNumber & "_DI-4008"
                    Case &H4108
                        _Model = "DI-4108"
                        _Series = "DI-4108"
                        _ModelType = GetType(WindowsApplication1.Pribero.Devices.DI4108)
                        ' This case, like &H1210 and &H4785, sets no finder serial, so the finder
                        ' for these models matches on product id alone.
                        _Pid = Hex(mylibusbRegistryEntry.Pid)
                    Case &H1210
                        _Model = "DI-1210"
                        _Series = "DI-1210"
                        _ModelType = GetType(WindowsApplication1.Pribero.Devices.DI1210)
                        _Pid = Hex(mylibusbRegistryEntry.Pid)
                    Case &H4785
                        _Model = "DI-4785"
                        _Series = "DI-4785"
                        _ModelType = GetType(WindowsApplication1.Pribero.Devices.DI4785)
                        _Pid = Hex(mylibusbRegistryEntry.Pid)
                    Case &H5108
                        _Model = "DI-5108"
                        _Series = "DI-5108"
                        _ModelType = GetType(WindowsApplication1.Pribero.Devices.DI5108)
                        _Pid = Hex(mylibusbRegistryEntry.Pid)
                        _UsbFinder.SerialNumber = serialNumber & "_DI-5108"
                    Case &H4208
                        _Model = "DI-4208"
                        _Series = "DI-4208"
                        _ModelType = GetType(WindowsApplication1.Pribero.Devices.DI4208)
                        _Pid = Hex(mylibusbRegistryEntry.Pid)
                        _UsbFinder.SerialNumber = serialNumber & "_DI-4208"
                    Case &H4718
                        _Model = "DI-4718"
                        _Series = "DI-4718"
                        _ModelType = GetType(WindowsApplication1.Pribero.Devices.DI4718)
                        _Pid = Hex(mylibusbRegistryEntry.Pid)
                        _UsbFinder.SerialNumber = serialNumber & "_DI-4718"
                    Case &H4730
                        _Model = "DI-4730"
                        _Series = "DI-4730"
                        _ModelType = GetType(WindowsApplication1.Pribero.Devices.DI4730)
                        _Pid = Hex(mylibusbRegistryEntry.Pid)
                        _UsbFinder.SerialNumber = serialNumber & "_DI-4730"
                    Case Else
                        ' Unsupported ids leave Model, Series, ModelType and _Pid as Nothing; the
                        ' object is still built and the case is only logged.
                        logText = "Model: " & mylibusbRegistryEntry.Pid & " is not supported"
                        SaveToLogFile(logFileName, logText)
                End Select
            Catch ex As Exception
                ' A failure here is logged and swallowed, so the caller still gets an instance
                ' whose fields may be only partly set.
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
        End Sub

        Public Sub Connect() Implements IConnection.Connect
            Try
                ' Open returns the device through its ByRef argument; this is the only place
                ' _myLibUSBDevice is assigned.
                _libUSBRegistryEntry.Open(_myLibUSBDevice)

                Dim UsbFinder As New UsbDeviceFinder(&H683)
                ' Logs the serial string the device reports, which can be set against the finder
                ' serial the constructor built.
                logText = "Libusb serial string = " & _myLibUSBDevice.Info.SerialString
                SaveToLogFile(logFileName, logText)

                ' Only whole-device handles need a configuration and an interface claimed here;
                ' for other handle kinds the cast yields Nothing and the else branch just logs
                ' that.
                Dim wholeUsbDevice As IUsbDevice = TryCast(_myLibUSBDevice, IUsbDevice)
                If Not ReferenceEquals(wholeUsbDevice, Nothing) Then
                    ' This is a "whole" USB device. Before it can be used, 
                    ' the desired configuration and interface must be selected.
                    ' Select config #1
                    wholeUsbDevice.SetConfiguration(1)
                    ' Claim interface #0.
                    wholeUsbDevice.ClaimInterface(0)
                    logText = "wholeUsbDevice = " & wholeUsbDevice.UsbRegistryInfo.SymbolicName
                    SaveToLogFile(logFileName, logText)
                Else
                    logText = "wholeUsbDevice = nothing"
                    SaveToLogFile(logFileName, logText)
                End If
                ' With no device handle, the code logs the symbolic name and the expected serial
                ' and does not touch the flag.
                If _myLibUSBDevice Is Nothing Then
                    logText = "Libusb symbolic name = " & _libUSBRegistryEntry.SymbolicName
                    SaveToLogFile(logFileName, logText)
                    logText = "UsbFinder.SerialNumber = " & _UsbFinder.SerialNumber
                    SaveToLogFile(logFileName, logText)
                Else
                    ' Opening the reader is the last step that can fail before the flag is raised,
                    ' so IsConnected only turns True once reads are possible.
                    _UsbReader = _myLibUSBDevice.OpenEndpointReader(ReadEndpointID.Ep01)
                    _IsConnected = True
                End If
            Catch ex As Exception
                ' Any failure during connection leaves _IsConnected as it was and records which
                ' entry and serial were being tried.
                logText = "Libusb symbolic name = " & _libUSBRegistryEntry.SymbolicName
                SaveToLogFile(logFileName, logText)
                logText = "UsbFinder.SerialNumber = " & _UsbFinder.SerialNumber
                SaveToLogFile(logFileName, logText)
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
        End Sub

        Public Sub Disconnect() Implements IConnection.Disconnect
            ' The flag is cleared before Close, so IsConnected reads False even if Close throws.
            ' A device that was never opened has nothing to close.
            _IsConnected = False
            'Cleanup code:
            If _myLibUSBDevice IsNot Nothing Then _myLibUSBDevice.Close()
        End Sub

        Public Sub UsbReader_DataReceived(ByVal sender As Object, ByVal eventArgs As EndpointDataEventArgs)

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

        Public Property ReadTimeout() As Integer Implements IConnection.ReadTimeout
            Get
                Return _ReadTimeout
            End Get
            Set(ByVal Value As Integer)
                ' Zero or negative values are ignored; for example, setting 0 leaves the value at
                ' 100.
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
                ' As with ReadTimeout, only positive values are accepted; setting -5 keeps the
                ' value at 50.
                If Value > 0 Then _WriteTimeout = Value
            End Set
        End Property

        Public ReadOnly Property Available() As Integer Implements IConnectionIO.Available
            Get
            End Get
        End Property

        ''' <summary>
        ''' Not part of IConnection; it exposes the hex product-id string the constructor derived.
        ''' </summary>
        Public ReadOnly Property PID() As String
            Get
                Return _Pid
            End Get
        End Property

        ''' <summary>
        ''' These five properties are plain storage for callers; this class neither validates nor
        ''' reads them.
        ''' </summary>
        Public Property DeviceID() As String
            Set(ByVal value As String)
                _DeviceID = value
            End Set
            Get
                Return _DeviceID
            End Get
        End Property


        Public Property ParentID() As String
            Set(ByVal value As String)
                _ParentID = value
            End Set
            Get
                Return _ParentID
            End Get
        End Property

        Public Property GroupName() As String
            Set(ByVal value As String)
                _GroupName = value
            End Set
            Get
                Return _GroupName
            End Get
        End Property

        Public Property GroupLabel() As String
            Set(ByVal value As String)
                _GroupLabel = value
            End Set
            Get
                Return _GroupLabel
            End Get
        End Property

        Public Property ControllerName() As String
            Set(ByVal value As String)
                _ControllerName = value
            End Set
            Get
                Return _ControllerName
            End Get
        End Property

        ''' <summary>
        ''' Reads from the endpoint-1 reader opened in Connect. The 50 is the library's timeout
        ''' argument, and the transferred byte count comes back through lenReceived. With no data
        ''' before the timeout, lenReceived carries the library's count, normally 0.
        ''' </summary>
        Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Read
            Dim lenReceived As Integer
            _UsbReader.Read(buffer, 50, lenReceived)
            Return lenReceived
        End Function

        Public Function Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer) As Integer Implements IConnectionIO.Write
            ' The bytes pass through an ASCII string and back. Any byte above 127 is turned into
            ' '?' by the ASCII encoding, so only 7-bit command text arrives unchanged.
            Dim command As String = System.Text.Encoding.ASCII.GetString(buffer)
            Dim len, totallen As Integer

            totallen = 0
            ' A fresh writer is opened on endpoint 1 for each call and disposed when the Using
            ' block ends, so no writer state carries between calls.
            Using writer As UsbEndpointWriter = _myLibUSBDevice.OpenEndpointWriter(WriteEndpointID.Ep01)
                Dim toSend() As Byte = System.Text.Encoding.ASCII.GetBytes(command)
                ' 20 is the library's timeout argument, and totallen receives the number of bytes
                ' actually sent, which is what the method returns.
                writer.Write(toSend, 20, totallen)
            End Using
            Return totallen
        End Function
        ''' <summary>
        ''' Maps a hex PID string to a display group, then appends the controller id. For example,
        ''' ("4108", "_3") gives "DI-4x08_3", and an unlisted "9999" with "X" gives "DI-9999X". The
        ''' string must match the uppercase, prefix-free form that Hex produces.
        ''' </summary>
        Private Function GetGroupName(ByVal sPID As String, ByVal USBControllerID As String) As String
            Dim resultName As String = ""
            Try
                Select Case sPID
                    Case "1100"
                        resultName = "DI-1100"
                    Case "1110"
                        resultName = "DI-1110"
                    Case "1120"
                        ' "1120" and "1210" fall under the shared "DI-4x08" group, like the 4xxx
                        ' and 5108 ids below, rather than getting their own names.
                        resultName = "DI-4x08"
                    Case "2004"
                        resultName = "DI-2004"
                    Case "2008"
                        resultName = "DI-2008"
                    Case "2160"
                        resultName = "DI-2160"
                    Case "2108"
                        resultName = "DI-2108"
                    Case "2109"
                        resultName = "DI-2108P"
                    Case "4008"
                        resultName = "DI-4x08"
                    Case "4108"
                        resultName = "DI-4x08"
                    Case "1210"
                        resultName = "DI-4x08"
                    Case "4785"
                        resultName = "DI-4x08"
                    Case "5108"
                        resultName = "DI-4x08"
                    Case "4208"
                        resultName = "DI-4x08"
                    Case "4710"
                        resultName = "DI-4x08"
                    Case "4718"
                        resultName = "DI-4x08"
                    Case "4730"
                        resultName = "DI-4x08"
                    Case Else
                        ' Unknown ids still get a usable name by prefixing "DI-" to the raw PID
                        ' string.
                        resultName = "DI-" & sPID
                End Select
                resultName = resultName & USBControllerID

                Return (resultName)
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                ' On an exception the partly built name is returned, which is "" if the failure
                ' came before the switch assigned anything.
                Return (resultName)
            End Try
        End Function

    End Class
End Namespace
