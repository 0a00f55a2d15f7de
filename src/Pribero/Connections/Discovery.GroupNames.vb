' Turns device product-ID strings into display grouping: GetGroupLabel picks one of two list
' headers, and GetGroupName builds a "DI-" group name with a controller suffix. It also declares
' the Win32 file-find records in native field order, a device-state enum whose aliases share
' values, and a reflection helper that gathers the IDevice types in a namespace. Errors in
' GetGroupName go through the shared logText and logFileName members to SaveToLogFile.
Imports System.Management
Imports LibUSBDotNet
Imports LibUsbDotNet.Main
Imports System.Threading.Thread
Imports System.IO.Ports
Imports System.Xml.XPath
Imports System.Net.Sockets
Imports System.Reflection

Namespace Pribero.Connections
Partial Public NotInheritable Class Discovery

#Region "Structures"

    ''' <summary>
    ''' Sequential layout keeps the low 32 bits before the high 32 bits, as the native 64-bit
    ''' timestamp expects.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)> _
    Private Structure FILETIME

        Friend dwLowDateTime As Int32

        Friend dwHighDateTime As Int32

    End Structure

    ''' <summary>
    ''' CharSet.Auto marshals the string fields in the platform's character width, and the field
    ''' order must stay as declared to match the native record.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential,
        CharSet:=Runtime.InteropServices.CharSet.Auto)> _
    Private Structure WIN32_FIND_DATA

        Friend dwFileAttributes As Int32

        Friend ftCreationTime As FILETIME

        Friend ftLastAccessTime As FILETIME

        Friend ftLastWriteTime As FILETIME

        Friend nFileSizeHigh As Int32

        Friend nFileSizeLow As Int32

        Friend dwReserved0 As Int32

        Friend dwReserved1 As Int32

        ''' <summary>
        ''' ByValTStr with SizeConst 260 marshals a fixed inline buffer of 260 characters, not a
        ''' pointer, so the structure size depends on it.
        ''' </summary>
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=260)> _
        Friend cFileName As String

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=14)> _
        Friend cAlternateFileName As String

    End Structure
    ''' <summary>
    ''' Status values given to discovered DI-188 (Arduino) devices: IsNew shows as Available, and
    ''' NotConnected (port held elsewhere) as Busy.
    ''' </summary>
    Public Enum DeviceStates
        ''' <summary>
        ''' Ready and Busy get 0 and 1, and IsNew and NotConnected reuse them, so a state set to
        ''' IsNew compares equal to Ready.
        ''' </summary>
        Ready
        Busy
        IsNew = Ready
        NotConnected = Busy
    End Enum
#End Region

    ''' <summary>
    ''' Every PID not in the channel-stretch list falls to the non-channel-stretch header, so "2160"
    ''' or "9999" gives the same result as "1100".
    ''' </summary>
    Public Shared Function GetGroupLabel(ByVal sPID As String) As String

        Select Case sPID
            Case "1100", "1110", "2104", "2108"
                Return NON_CHANNELSTRETCH_LIST_GROUP_HEADER
            Case "1120", "2008", "2109", "4008", "4785", "4108", "1210", "5108", "4208", "4710", "4718", "4730"
                Return CHANNELSTRETCH_LIST_GROUP_HEADER
            Case Else
                Return NON_CHANNELSTRETCH_LIST_GROUP_HEADER
        End Select

    End Function

    ''' <summary>
    ''' Several PIDs share one name: "4108", "1120" and "4730" all give "DI-4x08", and "2160" gives
    ''' "DI-2108", so those devices fall into a common group.
    ''' </summary>
    Public Shared Function GetGroupName(ByVal sPID As String, ByVal USBControllerID As String) As String

        Dim sGroupHeader As String = ""

        Try
            'as of version 0.255, group names are simply DI-PID's; the group label is derived from the Group name.  However, in the future, 
            'two groups of the same device may be attached to the system, indicated by a 00 or 01 in string 'USBControllerID' 
            Select Case sPID
                Case "1100"
                    sGroupHeader = "DI-1100"
                Case "1110"
                    sGroupHeader = "DI-1110"
                Case "1120"
                    sGroupHeader = "DI-4x08"
                Case "2008"
                    sGroupHeader = "DI-2008"
                Case "2104"
                    sGroupHeader = "DI-2104"
                Case "2108"
                    sGroupHeader = "DI-2108"
                Case "2160"
                    sGroupHeader = "DI-2108"
                Case "2109"
                    sGroupHeader = "DI-2108P"
                Case "4008"
                    sGroupHeader = "DI-4x08"
                Case "4108"
                    sGroupHeader = "DI-4x08"
                Case "1210"
                    sGroupHeader = "DI-4x08"
                Case "4785"
                    sGroupHeader = "DI-4x08"
                Case "5108"
                    sGroupHeader = "DI-4x08"
                Case "4208"
                    sGroupHeader = "DI-4x08"
                Case "4710"
                    sGroupHeader = "DI-4x08"
                Case "4718"
                    sGroupHeader = "DI-4x08"
                Case "4730"
                    sGroupHeader = "DI-4x08"
                Case Else
                    ' Unlisted PIDs keep their own number, for example "9999" becomes "DI-9999".
                    sGroupHeader = "DI-" & sPID
            End Select
            ' The suffix is joined with no separator, so "4108" with "01" yields "DI-4x0801".
            sGroupHeader = sGroupHeader & USBControllerID
            Return sGroupHeader
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            ' Returns whatever was built before the failure, which may be the empty start value.
            Return sGroupHeader
        End Try

    End Function

    Private Function GetTypesInNamespace(ByVal myNameSpace As String) As Type()


        Dim referencedAssemblies() As AssemblyName = System.Reflection.Assembly.GetExecutingAssembly().GetReferencedAssemblies()

        For Each referencedAssembly As AssemblyName In referencedAssemblies
            If referencedAssembly.Name = myNameSpace Then
            End If
        Next

        ' Compares namespaces ordinally, so the match is exact and case-sensitive, and only types
        ' in the executing assembly are searched.
        Dim query() As Type = (From t In System.Reflection.Assembly.GetExecutingAssembly().GetTypes() Where String.Equals(t.[Namespace], myNameSpace, StringComparison.Ordinal) Select t).ToArray()

        ' Removal works on this copy so the array being looped over is not changed during the
        ' loop.
        Dim deviceTypes As System.Collections.Generic.List(Of Type) = query.ToList()

        For Each t As Type In query
            If GetType(WindowsApplication1.Pribero.Devices.IDevice).IsAssignableFrom(t) Then
            Else
                deviceTypes.Remove(t)
            End If

        Next

        Return deviceTypes.ToArray()

    End Function

End Class
End Namespace
