' Declares plain data holders for USB devices and the native Windows functions the form calls,
' with nothing here doing work beyond storing and returning values. CDCDeviceInfo and
' LibUSBDeviceInfo each keep one record per device as property-wrapped fields, and some setters
' are private so callers cannot change those values. LibUSBDeviceInfo also records a parent
' device, a registry slot index and a list of serial numbers. NativeMethods exposes kernel32 calls
' meant for a fixed order: LoadLibrary returns a module handle, GetProcAddress resolves an export
' from that handle, and FreeLibrary releases it last.
Option Strict Off
Imports System.Threading
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports Microsoft.Win32.SafeHandles
Imports System.Security.Permissions
Imports System.Drawing.Printing
Imports System.Management
Imports System.Drawing
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Win32 Imports/Declarations"

#Region "Structures"

    ''' <summary>
    ''' Structure that defines the file time.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure FILETIME

        ''' <summary>
        ''' The 64-bit time is split into two 32-bit halves with the low half first, and sequential
        ''' layout keeps that order when marshaled. To combine them, shift the high half left 32
        ''' bits and add the low half read as unsigned, so high 1 and low 0 gives 4294967296.
        ''' </summary>
        Public dwLowDateTime As Integer
        Public dwHighDateTime As Integer

    End Structure

#End Region

#Region "Importing Objects from the Win32 API"


#End Region
#End Region

    ' declare the function that updates the status strip
    Public Delegate Sub UpdateStatusDelegate()

    ' declare the delegate
    Public Delegate Sub SetTextCallback(ByVal myOjbect As TextBox, ByVal myText As String)

End Class

#Region "Classes and Structures for CDC Device"


''' <summary>
''' CDC device information
''' </summary>
Friend Class CDCDeviceInfo

    ''' <summary>
    ''' The setters for DeviceID and ControllerName are private, so only code inside this class can
    ''' assign them, while callers can write the other fields.
    ''' </summary>
    Private m_DeviceID As String
    Private m_GroupName As String
    Private m_GroupLabel As String
    Private m_ControllerName As String
    ''' <summary>
    ''' Status starts at 0 because an Integer field defaults to zero.
    ''' </summary>
    Private m_Status As Integer
    ''' <summary>
    ''' PID reads as an empty string until it is set, while the other string fields start as
    ''' Nothing.
    ''' </summary>
    Private m_PID As String = ""
    Private m_SerialNumber As String
    Private m_ModelName As String
    Private m_CommPort As String

    Public Property DeviceID() As String
        Get
            Return m_DeviceID
        End Get
        Private Set(ByVal value As String)
            m_DeviceID = value
        End Set
    End Property

    Public Property GroupName() As String
        Get
            Return m_GroupName
        End Get
        Set(ByVal value As String)
            m_GroupName = value
        End Set
    End Property

    Public Property GroupLabel() As String
        Get
            Return m_GroupLabel
        End Get
        Set(ByVal value As String)
            m_GroupLabel = value
        End Set
    End Property

    Public Property ControllerName() As String
        Get
            Return m_ControllerName
        End Get
        Private Set(ByVal value As String)
            m_ControllerName = value
        End Set
    End Property

    Public Property Status() As Integer
        Get
            Return m_Status
        End Get
        Set(ByVal value As Integer)
            m_Status = value
        End Set
    End Property

    Public Property PID() As String
        Get
            Return m_PID
        End Get
        Set(ByVal value As String)
            m_PID = value
        End Set
    End Property

    Public Property SerialNumber() As String
        Get
            Return m_SerialNumber
        End Get
        Set(ByVal value As String)
            m_SerialNumber = value
        End Set
    End Property

    Public Property ModelName() As String
        Get
            Return m_ModelName
        End Get
        Set(ByVal value As String)
            m_ModelName = value
        End Set
    End Property

    Public Property CommPort() As String
        Get
            Return m_CommPort
        End Get
        Set(ByVal value As String)
            m_CommPort = value
        End Set
    End Property

End Class

#End Region

#Region "Classes and strutures for LibUSB device"

''' <summary>
''' Unlike CDCDeviceInfo, this record keeps its parent device ID and a registry slot index, and it
''' stores serial numbers as a list rather than a single string.
''' </summary>
Friend Class LibUSBDeviceInfo

    Private m_DeviceID As String
    Private m_parentDeviceID As String
    Private m_GroupName As String
    Private m_GroupLabel As String
    Private m_ControllerName As String
    Private m_Status As Integer
    Private m_RegistryIndex As Integer
    Private m_PID As String = ""    'Product ID of the device
    ''' <summary>
    ''' The parameterless constructor leaves this list as Nothing, so a record built that way needs
    ''' SerialNumber assigned before anything is added to it.
    ''' </summary>
    Private m_SerialNumber As List(Of String)  'SerialNumber of the device
    Private m_ModelName As String 'Model name of the device

    Public Sub New()

    End Sub

    ''' <summary>
    ''' For example, New("A", "P", "S") gives DeviceID "A", ControllerName "P", a one-item serial
    ''' list containing "S", empty group strings, and Status and RegistryIndex both 0.
    ''' </summary>
    Public Sub New(ByVal deviceID As String, ByVal parentDeviceID As String, ByVal SerialNumber As String)
        m_DeviceID = deviceID
        m_parentDeviceID = parentDeviceID
        m_GroupName = ""
        m_GroupLabel = ""
        ' ControllerName copies the parent ID here because its setter is private, so neither value
        ' can change after construction from outside the class.
        m_ControllerName = parentDeviceID
        m_Status = 0
        m_SerialNumber = New List(Of String)
        m_SerialNumber.Add(SerialNumber)
        m_PID = ""
        m_RegistryIndex = 0
    End Sub

    Public Property DeviceID() As String
        Get
            Return m_DeviceID
        End Get
        Private Set(ByVal value As String)
            m_DeviceID = value
        End Set
    End Property

    Public Property parentDeviceID() As String
        Get
            Return m_parentDeviceID
        End Get
        Private Set(ByVal value As String)
            m_parentDeviceID = value
        End Set
    End Property

    Public Property GroupName() As String
        Get
            Return m_GroupName
        End Get
        Set(ByVal value As String)
            m_GroupName = value
        End Set
    End Property

    Public Property GroupLabel() As String
        Get
            Return m_GroupLabel
        End Get
        Set(ByVal value As String)
            m_GroupLabel = value
        End Set
    End Property

    Public Property ControllerName() As String
        Get
            Return m_ControllerName
        End Get
        Private Set(ByVal value As String)
            m_ControllerName = value
        End Set
    End Property

    Public Property Status() As Integer
        Get
            Return m_Status
        End Get
        Set(ByVal value As Integer)
            m_Status = value
        End Set
    End Property

    ''' <summary>
    ''' Index (0-9) that refers to the registry list for the 10 currently supported USB devices
    ''' Value doesn't change once the device property of manufacture and product is set
    ''' </summary>
    Public Property RegistryIndex() As Integer
        Get
            Return m_RegistryIndex
        End Get
        Set(ByVal value As Integer)
            ' The setter accepts any integer, so keeping the value within the 0 to 9 slots
            ' described above is up to the callers.
            m_RegistryIndex = value
        End Set
    End Property

    Public Property PID() As String
        Get
            Return m_PID
        End Get
        Set(ByVal value As String)
            m_PID = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored list itself, so a caller that adds to or clears it changes
    ''' this record directly.
    ''' </summary>
    Public Property SerialNumber() As List(Of String)
        Get
            Return m_SerialNumber
        End Get
        Set(ByVal value As List(Of String))
            m_SerialNumber = value
        End Set
    End Property

    Public Property ModelName() As String
        Get
            Return m_ModelName
        End Get
        Set(ByVal value As String)
            m_ModelName = value
        End Set
    End Property
End Class

#End Region

#Region "Import from Kernel32.dll and user32.dll"

''' <summary>
''' The private constructor blocks instances, so every member is called through the class. The empty
''' bodies are normal for DllImport, because the runtime sends each call to the named DLL export.
''' LoadLibrary returns IntPtr.Zero when the library cannot be loaded.
''' </summary>
Friend NotInheritable Class NativeMethods

    Private Sub New()
    End Sub

    ' import the dll
    <DllImport("kernel32.dll")> _
    Public Shared Function LoadLibrary(ByVal dllToLoad As String) As IntPtr

    End Function

    ''' <summary>
    ''' Pass the handle returned by LoadLibrary; the result is IntPtr.Zero when the module has no
    ''' export with that name.
    ''' </summary>
    <DllImport("kernel32.dll")> _
    Public Shared Function GetProcAddress(ByVal hModule As IntPtr, ByVal procedureName As String) As IntPtr

    End Function

    ''' <summary>
    ''' This lowers the module's reference count, and once the count reaches zero, addresses
    ''' obtained from GetProcAddress for that module must not be called.
    ''' </summary>
    <DllImport("kernel32.dll")> _
    Public Shared Function FreeLibrary(ByVal hModule As IntPtr) As Boolean

    End Function

    ''' <summary>
    ''' The Orientation value is marshaled as its integer, where Horizontal is 0 and Vertical is 1.
    ''' These match the Win32 horizontal and vertical scroll bar codes, so passing
    ''' Orientation.Vertical reads the vertical bar's position.
    ''' </summary>
    <DllImport("user32.dll")> _
    Public Shared Function GetScrollPos(ByVal hWnd As IntPtr, ByVal nBar As Orientation) As Integer

    End Function

End Class

#End Region
