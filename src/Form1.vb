' Declares the state and native entry points for the main window of a USB device management tool,
' with one handler that keeps the device ListView spanning the full client width. The fields hold
' two parallel sets of LibUsbDotNet device, endpoint reader and notifier references, ListView
' group selections, and strings used while updating device entries. The P/Invoke declarations
' cover top-level window enumeration, device arrival notification, file searching, short path
' conversion, scroll bar visibility, and a native key library.
Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Management
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports LibUsbDotNet
Imports LibUsbDotNet.DeviceNotify
Imports LibUsbDotNet.Descriptors
Imports LibUsbDotNet.Info
Imports LibUsbDotNet.Main
Imports System.Timers
Imports System.Text
Imports System.IO
Imports System.Threading.Thread
Imports System.Drawing.Drawing2D


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "


    '========================================================================================
    'FOR HID Devices
    '========================================================================================
    Private Const ARRAYSIZE As Integer = 4096
    'add below global
    Private mySerialNumber As String


    ''' <summary>
    ''' Plain Declare without Auto marshals strings as ANSI; the two Int16 arguments must stay
    ''' 16-bit so the native stack layout matches.
    ''' </summary>
    Private Declare Sub CreateKey Lib "teadll.DLL" (ByVal PID() As Byte, ByVal _
    Key As Int16, ByVal KeyLevel As Int16, ByVal SerialNumber As Int32, ByVal UserID As Int32)

    ''' <summary>
    ''' Returns the native result for the given key bytes as a 32-bit integer; callers depend on
    ''' that value alone.
    ''' </summary>
    Declare Function Decode Lib "teadll.dll" (ByVal key() As Byte) As Integer


    ''' <summary>
    ''' Holds one group of the list view, with the list holding several, so code can refer back to
    ''' groups after the items change.
    ''' </summary>
    Dim SelectedGroup As ListViewGroup
    Dim SelectedGroupList As List(Of ListViewGroup)
    Dim myLibUSBDeviceInfo As LibUSBDeviceInfo

    ''' <summary>
    ''' These strings carry the group name, group label and device family between the steps that
    ''' rebuild a device's list entry.
    ''' </summary>
    Dim myUpdateGroupName As String
    Dim myUpdateGroupLabel As String
    Dim myUpdateDeviceFamily As String
    Dim UpdateTemp As String
    'The objective of the bUpdatDeleteItem is to signal when a device has been removed from the listview
    'hence reseting the currentslected device to nothing.  This eliminiates the need to press the UpdateList
    ' for the Configuration form to be reset

    '============================================================================================

    Dim iTemp As Integer
    ''' <summary>
    ''' The reader and notifier belong with this device handle; a second, independent set follows so
    ''' two devices can be open at once.
    ''' </summary>
    Dim m_usbDevice As LibUsbDotNet.UsbDevice
    Dim m_usbReader As LibUsbDotNet.UsbEndpointReader
    Dim m_usbNotifier As LibUsbDotNet.DeviceNotify.IDeviceNotifier


    ''' <summary>
    ''' Duplicate of the set above for the second device; mixing members of the two sets would read
    ''' from the wrong device.
    ''' </summary>
    Dim m_usbDevice1 As LibUsbDotNet.UsbDevice
    Dim m_usbReader1 As LibUsbDotNet.UsbEndpointReader
    Dim m_usbNotifier1 As LibUsbDotNet.DeviceNotify.IDeviceNotifier

    ''' <summary>
    ''' WithEvents lets Handles clauses attach to the started process's events, such as its exit.
    ''' </summary>
    Private WithEvents MyProcess As Process

    'These new variables are necessary at this time to design a non-standard form
    Dim currentProcessID As Integer
    'the private delegate function needs to be defined as public so it can be used outside of the
    'Form1.vb File
    Public Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lparam As Integer) As Boolean


    ''' <summary>
    ''' Sequential layout with CharSet.Auto makes the fixed-length string fields marshal as wide
    ''' characters on Unicode systems, so the field order and sizes must match the native structure
    ''' exactly.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Private Structure WIN32_FIND_DATA
        Friend dwFileAttributes As Integer
        Friend ftCreationTime As FILETIME
        Friend ftLastAccessTime As FILETIME
        Friend ftLastWriteTime As FILETIME
        Friend nFileSizeHigh As Integer
        Friend nFileSizeLow As Integer
        Friend dwReserved0 As Integer
        Friend dwReserved1 As Integer
        ''' <summary>
        ''' ByValTStr inlines a fixed buffer of 260 characters, and 14 for the alternate name, so
        ''' the struct has a constant size.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Friend cFileName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> Friend cAlternateFileName As String
    End Structure

    ''' <summary>
    ''' Kept as a bare GUID string without braces, so any comparison must match that format.
    ''' </summary>
    Private Const USBClassID As String = "4D36E978-E325-11CE-BFC1-08002BE10318"

    ' Declare functions from WinAPI
    <DllImport("USER32.DLL")> _
    Private Shared Function GetShellWindow() As IntPtr
    End Function
    ''' <summary>
    ''' Copies at most nMaxCount characters including the terminator, so the buffer should be sized
    ''' from GetWindowTextLength plus one.
    ''' </summary>
    <DllImport("USER32.DLL")> _
    Private Shared Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function
    <DllImport("USER32.DLL")> _
    Private Shared Function GetWindowTextLength(ByVal hWnd As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' SetLastError lets a failure be read back through Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)> _
            Private Shared Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef lpdwProcessId As UInteger) As UInteger
    End Function
    <DllImport("USER32.DLL")> _
    Private Shared Function IsWindowVisible(ByVal hWnd As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Calls the delegate once per top-level window until it returns False; the delegate must stay
    ''' referenced for the whole call so it is not collected.
    ''' </summary>
    <DllImport("USER32.DLL")> _
    Private Shared Function EnumWindows(ByVal enumFunc As EnumWindowsProc, ByVal lParam As Integer) As Boolean
    End Function

    ''' <summary>
    ''' The returned handle must later be passed to UnregisterDeviceNotification; a zero handle
    ''' means registration failed.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)> _
    Public Shared Function RegisterDeviceNotification(ByVal IntPtr As IntPtr, ByVal NotificationFilter As IntPtr, ByVal Flags As Integer) As IntPtr
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function UnregisterDeviceNotification(ByVal hHandle As IntPtr) As UInteger
    End Function

    ''' <summary>
    ''' Returns the needed length when the buffer is too small and zero on failure, so the result
    ''' must be checked against cchBuffer.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function GetShortPathName(ByVal lpszLongPath As String, ByVal lpszShortPath As StringBuilder, ByVal cchBuffer As Integer) As Integer
    End Function

    ''' <summary>
    ''' Every handle returned by FindFirstFile must be closed here, otherwise the search handle
    ''' leaks.
    ''' </summary>
    Private Declare Auto Function FindClose Lib "kernel32" (ByVal hFindFile As IntPtr) As Boolean
    ''' <summary>
    ''' Returns INVALID_HANDLE_VALUE (-1) rather than zero when nothing matches.
    ''' </summary>
    Private Declare Auto Function FindFirstFile Lib "kernel32" (ByVal lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATA) As IntPtr
    ''' <summary>
    ''' Returns nonzero while more entries exist and zero at the end of the search or on error.
    ''' </summary>
    Private Declare Auto Function FindNextFile Lib "kernel32" (ByVal hFindFile As IntPtr, ByRef lpFindFileData As WIN32_FIND_DATA) As UInteger
    ''' <summary>
    ''' wBar chooses which bar is shown or hidden.
    ''' </summary>
    Private Declare Function ShowScrollBar Lib "user32" (ByVal hwnd As IntPtr, ByVal wBar As Integer, ByVal bShow As Boolean) As Integer

    ''' <summary>
    ''' Container that owns designer components so they are disposed with the form.
    ''' </summary>
    Private components As IContainer
    Friend WithEvents EnableDebuggingToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OpenDataFileLocationToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents OpenHardwareManualToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents ViewStripMenuItem As ToolStripMenuItem
    Friend WithEvents btnUpdateList As Button
    Friend WithEvents Timer1old As System.Windows.Forms.Timer
    Friend WithEvents ConfigureDeviceToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Address As ColumnHeader
    Friend WithEvents ConfigureToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SetClockToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ConfigureEthernetToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ConfigureChannelsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OpenHardwareManualToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents OpenDataFileLocationToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DigitalIODirectionToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents FileManagementToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CreateLogFileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ChangeDescriptionToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents Button1 As Button
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents SendDataToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RestoreDefaultConfigurationToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents btnStartRecording As Button
    Friend WithEvents btnViewLiveData As Button
    Friend WithEvents AssignIPAddressToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SelectNetworkAdapterToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CheckForUpgradeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DeviceInfoToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents DeviceInfoMenuItem As ToolStripMenuItem
    Friend WithEvents EnterUnlockCodeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExpertModeToolStripMenuItem As ToolStripMenuItem
    Private Sub Form1_ClientSizeChanged(sender As Object, e As EventArgs) Handles Me.ClientSizeChanged
        Try
            ' The try swallows any exception, such as ListView1 not yet being assigned when the
            ' event fires during construction, so resizing never fails.
            Me.ListView1.Width = Me.ClientSize.Width
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
