' Runs the main form's startup and shutdown and drives up to two USB devices through LibUsbDotNet,
' one per slot (m_usbDevice and m_usbDevice1). Form1_Load turns command-line switches into
' discovery and logging flags, and sets expert mode from a stored setting or, failing that, from a
' folder scan. It then either starts a 500 ms polling timer or shows a manual refresh button. Each
' slot is opened by matching vendor ID, product ID and serial, and is read through an endpoint
' reader. Both readers share one DataReceived handler that parses ASCII replies into shared fields
' such as slist, channelsEnabled and sModel, and writes use a short-lived endpoint writer.
' FormClosing saves the device list and the expert-mode choice before closing both slots, and the
' log and window helpers marshal onto the UI thread or enumerate top-level windows.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Management
Imports System.ServiceProcess
Imports System.Text
Imports LibUsbDotNet
Imports LibUsbDotNet.Main
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Timers
Imports Microsoft.Win32.SafeHandles
Imports Microsoft.Win32
Imports System.Windows.Automation
#End Region

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Variable Declarations"
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread rather than the UI thread.
    ''' Form1_Load attaches the handler, sets the 500 ms interval and starts the timer only in
    ''' automatic-discovery mode.
    ''' </summary>
    Private Timer1 As New System.Timers.Timer
    ''' <summary>
    ''' Only constructed and bound to DiscoverySubroutine here; it does not run until Start is
    ''' called on it.
    ''' </summary>
    Private DiscoveryThread As New Thread(AddressOf DiscoverySubroutine)
    Private synclockObject As New Object
    Dim dataBufferLength As Integer = ARRAYSIZE
    ''' <summary>
    ''' The bound is inclusive, giving 13 entries at indexes 0 to 12. UsbReader_DataReceived writes
    ''' at whatever index the device reply names, so replies must stay in that range.
    ''' </summary>
    Dim slist(12) As Short
#End Region

#Region "Welrovan 318 Global Variable Declarations"
    ''' <summary>
    ''' Holds ARRAYSIZE+1 elements because the VB bound is inclusive; dataBufferHead is reset to 0
    ''' when a "stop" reply arrives.
    ''' </summary>
    Private dataBuffer(ARRAYSIZE) As Short
    Dim dataBufferHead As Short = 0
    Dim lastDataBufferHead As Short = 0
    ''' <summary>
    ''' Set to 1 by "slist 0", set to 11 by "slist *" and raised by one for each other slist reply.
    ''' </summary>
    Dim channelsEnabled As Short = 1
    Dim packetCount As Integer = 0
    Dim sModel As String = ""
    ''' <summary>
    ''' Cleared to 0 whenever any packet is received, whatever its contents.
    ''' </summary>
    Dim waitFlag As Integer = 0
    Dim mysrateValue As Integer = 2000
    Dim maxTimeForCommand As Integer = 0
#End Region

    Dim LibUSBDeviceList As New UsbRegDeviceList()

    Dim myGroup As ListViewGroup = New ListViewGroup
    Dim bStartSynced As Boolean = False
    Private myTea As New Tea
    Private LibusbDevices As New Collection
    Private CDCDevices As New Collection
    Dim ListOfPipes As New List(Of String)
    Dim myEventArgs As New List(Of DeviceNotify.DeviceNotifyEventArgs)
    Dim bNewDeviceFlag As Boolean = False
    Dim SelectedDevicesList As New List(Of ListViewItem)

#Region "Form Methods & Subroutines"
    Dim debugCounter As Integer = 0

    Dim myEventArg As New EventArgs

    Dim myData As New WIN32_FIND_DATA

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim parentDirectory As DirectoryInfo
        Dim myProcesses As Process()

        Try
            Dim commandLineArgs As String()

            Try
                ' Counts processes with this fixed name, this instance included, so End quits when
                ' a second copy is already running. A failure to query processes is ignored and
                ' startup continues.
                myProcesses = Process.GetProcessesByName("Welrovan Dashboard")
                If myProcesses.Count() > 1 Then
                    End
                End If
            Catch ex As Exception
            End Try

            ' The first element is the program path, so it never matches a switch.
            commandLineArgs = Environment.GetCommandLineArgs()

            AddHandler Timer1.Elapsed, AddressOf Timer1_Tick

            ' Switches are compared in lower case and applied in order, so the last one wins.
            ' "ftdi noftdi" leaves FTDI discovery off, and "libusbonly ftdi" turns FTDI back on
            ' after libusbonly cleared it.
            For Each arg As String In commandLineArgs
                If arg.ToLower() = "debug" Then
                    Try
                        ' The name is relative, so the log goes in the working directory. Any
                        ' older log is deleted so each debug run starts a fresh file.
                        Dim logName As String = "Dashboard.log"
                        logFileName = logName
                        If File.Exists(logName) Then File.Delete(logName)
                        createLogFileFlag = True
                        logFileDiscoverCount = -1
                    Catch ex As Exception
                        MsgBox("Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace, MsgBoxStyle.OkOnly)
                    End Try
                End If

                If arg.ToLower() = "di317ant" Then WelrovanAppName = "DI317ANT.EXE"

                If arg.ToLower() = "sendcommand" Then
                    sendCommandEnabled = True
                    SendDataToolStripMenuItem.Enabled = True
                    SendDataToolStripMenuItem.Visible = True
                End If

                If arg.ToLower() = "utc" Then bShowUTC = True
                If arg.ToLower() = "nocdc" Then bSkipCDCDetect = True
                If arg.ToLower() = "cdc" Then bDiscoverCDC = True
                If arg.ToLower() = "arduino" Then bDiscoverArduino = True
                If arg.ToLower() = "noarduino" Then bDiscoverArduino = False
                If arg.ToLower() = "xport" Then bDiscoverXPort = True
                If arg.ToLower() = "noxport" Then bDiscoverXPort = False
                If arg.ToLower() = "ftdi" Then bDiscoverFTDI = True
                If arg.ToLower() = "noftdi" Then bDiscoverFTDI = False
                If arg.ToLower() = "rabbit" Then bDiscoverRabbit = True
                If arg.ToLower() = "norabbit" Then bDiscoverRabbit = False
                If arg.ToLower() = "udp" Then bDiscoverTivaEthernet = True
                If arg.ToLower() = "noudp" Then bDiscoverTivaEthernet = False
                If arg.ToLower() = "libusb" Then bDiscoverLibUSB = True
                If arg.ToLower() = "nolibusb" Then bDiscoverLibUSB = False

                If arg.ToLower() = "libusbonly" Then
                    bDiscoverArduino = False
                    bDiscoverCDC = False
                    bDiscoverFTDI = False
                    bDiscoverLibUSB = True
                    bDiscoverRabbit = False
                    bDiscoverTivaEthernet = False
                    bDiscoverXPort = False
                End If

                If arg.ToLower() = "defaultheader" Then
                    sendCommandEnabled = True
                    RestoreDefaultConfigurationToolStripMenuItem.Enabled = True
                    RestoreDefaultConfigurationToolStripMenuItem.Visible = True
                End If
            Next

            If createLogFileFlag Then
                Try
                    ' Logs the state of the Windows Management Instrumentation service, in debug
                    ' mode only. A failure is logged instead of stopping the load.
                    Dim wmiService As New ServiceController()
                    wmiService.ServiceName = "Winmgmt"
                    Dim wmiStatus As String = wmiService.Status.ToString()
                    logText = "WMI status = " & wmiStatus
                    SaveToLogFile(logFileName, logText)
                Catch ex As Exception
                    logText = "Error checking WMI service. " & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try
            End If

            ListView1.CheckBoxes = True
            chkRunSynced.Text = CHK_ENABLE_CHANNELSTRETCH_TEXT

            If ListView1.Columns.Count > 0 Then
                ' The three columns split the client width 35/35/30; a width of 401 gives 140, 140
                ' and 120. Once any column exists, at least three are assumed.
                ListView1.Columns(0).Width = CInt((ListView1.ClientSize.Width - 1) * 0.35)
                ListView1.Columns(1).Width = CInt((ListView1.ClientSize.Width - 1) * 0.35)
                ListView1.Columns(2).Width = CInt((ListView1.ClientSize.Width - 1) * 0.3)
            End If

            ' Adds five empty subitems after the item's text, so those indexes can be assigned
            ' directly rather than added.
            myUpdateListViewItem.SubItems.Add("")
            myUpdateListViewItem.SubItems.Add("")
            myUpdateListViewItem.SubItems.Add("")
            myUpdateListViewItem.SubItems.Add("")
            myUpdateListViewItem.SubItems.Add("")

            Try
                ' Bar 0 is the horizontal scroll bar in the Win32 ShowScrollBar call. Having its
                ' own Try means a failure here or in device-notification registration is only
                ' logged.
                ShowScrollBar(ListView1.Handle, 0, False)

                RegisterDeviceNotifications(Me.Handle)
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite?.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try

            my8BModuleList = GetModuleList()
            myDeviceIDList = GetDeviceIDList()

            parentDirectory = Directory.GetParent(Application.StartupPath)

            ' -1 means there is no stored choice. An unreadable setting, or any stored value other
            ' than 0 or 1, leads to the folder scan.
            iTemp = -1
            Try
                iTemp = My.Settings.WDQExpertMode
            Catch ex As Exception
                iTemp = -1
            End Try

            If iTemp = 0 Then
                bExpertMode = False
            ElseIf iTemp = 1 Then
                bExpertMode = True
            Else
                bExpertMode = False
                ' Scans the sibling folders of the program folder. Expert mode turns on if a
                ' supported model folder holds a hex-named device folder with a file whose path
                ' contains the fixed name. The bExpertMode checks stop all three loops once that
                ' file is found.
                For Each modelFolder As DirectoryInfo In parentDirectory.GetDirectories()
                    If bExpertMode Then
                        Exit For
                    End If
                    If SUPPORTED_DEVICES_FOLDERS.Contains(modelFolder.Name) Then
                        For Each deviceFolder As DirectoryInfo In modelFolder.GetDirectories()
                            If bExpertMode Then
                                Exit For
                            End If
                            ' This round-trip keeps only names Hex would produce. "1A2" gives 418,
                            ' then "1A2", and passes; "01A2" fails because Hex drops the leading
                            ' zero; "notes" gives 0, then "0", and fails.
                            iTemp = CInt(Val("&H" & deviceFolder.Name))
                            If Hex(iTemp) = deviceFolder.Name Then
                                Dim folderFiles As String() = Directory.GetFiles(deviceFolder.FullName)
                                For Each folderFile As String In folderFiles
                                    If folderFile.Contains("codaspar.bin") Then
                                        bExpertMode = True
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            End If

            btnStartRecording.Enabled = True
            btnViewLiveData.Enabled = True

            Timer1.Interval = 500
            Timer1.Enabled = False

            ' With the manual button, the timer stays off and discovery waits for btnUpdateList.
            ' Otherwise the timer fires every 500 ms.
            If bDiscoverDevicesButton Then
                Timer1.Enabled = False
                btnViewLiveData.Visible = False
                btnUpdateList.Visible = True
                btnUpdateList.Enabled = True
            Else
                btnUpdateList.Visible = False
                btnUpdateList.Enabled = False
                Timer1.Enabled = True
                Timer1.Start()
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub Form1_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        Try
            ListView1.ShowGroups = True
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub UpdateTextbox(ByVal TextboxToUpdate As TextBox, ByVal Text As String)
        If TextboxToUpdate.InvokeRequired Then
            ' Invoke blocks the calling thread until the UI thread has set the text, then the
            ' method re-enters itself on that thread.
            Dim callback As New SetTextCallback(AddressOf UpdateTextbox)
            Me.Invoke(callback, New Object() {TextboxToUpdate, Text})
        Else
            TextboxToUpdate.Text = Text
        End If
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            ' Stores 1 or 0, which Form1_Load reads back, so the folder scan runs only while no
            ' valid value is stored. Each Close routine returns early when its slot is already
            ' empty.
            SaveDeviceIDList(myDeviceIDList)
            If bExpertMode Then
                My.Settings.WDQExpertMode = 1
            Else
                My.Settings.WDQExpertMode = 0
            End If
            CloseUsbDevice()
            CloseUsbDevice1()
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

#End Region

#Region "Commands & Arrival/Removal Subroutines"

#Region "Usb Device Functions"

    Public Function GetLIbUSBDeviceList() As Integer

        Try

            ' Filters by vendor ID only, so any product from that vendor counts. It returns the
            ' count, or -1 on an error, which is distinct from zero devices.
            LibUSBDeviceList = UsbDevice.AllLibUsbDevices.FindAll(New UsbDeviceFinder(&H683))

            If LibUSBDeviceList.Count > 0 Then
                Dim regUsbDevice As UsbRegistry = LibUSBDeviceList(0)
            End If

            Return LibUSBDeviceList.Count

        Catch ex As Exception

            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1

        End Try

    End Function

    Public Sub OpenUsbDevice()
        ' Does nothing when slot 0 is already open, so repeated calls keep the existing handle and
        ' reader.
        If m_usbDevice IsNot Nothing Then Return

        Dim regDevice As UsbRegistry
        ' The serial comes from the first entry of AllDevices, which covers every driver type. A
        ' fixed suffix is appended and the device is opened by vendor ID, product ID and that
        ' serial.
        regDevice = UsbDevice.AllDevices(0)

        m_usbFinder.Vid = &H683
        m_usbFinder.Pid = &H2008
        mySerialNumber = regDevice.Device.Info.SerialString
        m_usbFinder.SerialNumber = mySerialNumber & " DI-2008"

        m_usbDevice = UsbDevice.OpenUsbDevice(m_usbFinder)

        If m_usbDevice Is Nothing Then
            CommandLog("No device found with VID={0:X4} PID={1:X4}", m_usbFinder.Vid, m_usbFinder.Pid)
        Else
            ' DataReceivedEnabled starts False, so no DataReceived events arrive until it is set
            ' True. Reads use a 512-byte buffer.
            m_usbReader = m_usbDevice.OpenEndpointReader(ReadEndpointID.Ep01)
            AddHandler m_usbReader.DataReceived, AddressOf UsbReader_DataReceived
            m_usbReader.DataReceivedEnabled = False
            m_usbReader.ReadBufferSize = 512

            Dim symbolicName As String = If(m_usbDevice.UsbRegistryInfo Is Nothing, String.Empty, String.Format(" ({0})", m_usbDevice.UsbRegistryInfo.SymbolicName))
            CommandLog("Opened device VID={0:X4} PID={1:X4}{2}.", m_usbDevice.Info.Descriptor.VendorID, m_usbDevice.Info.Descriptor.ProductID, symbolicName)
        End If
    End Sub

    Public Sub OpenUsbDevice1()
        If m_usbDevice1 IsNot Nothing Then Return

        Dim regDevice As UsbRegistry
        regDevice = UsbDevice.AllDevices(1)

        m_usbFinder1.Vid = &H683
        m_usbFinder1.Pid = &H2008
        ' InStr is 1-based, so adding 8 gives the 0-based index just past "PID_2008#".
        ' "...PID_2008#ABCD1234#..." yields "ABCD1234"; if the marker is absent, InStr returns 0
        ' and characters 8 to 15 are taken.
        mySerialNumber = regDevice.SymbolicName.Substring(InStr(regDevice.SymbolicName, "PID_2008#") + 8, 8)
        m_usbFinder1.SerialNumber = mySerialNumber & " DI-2008"

        m_usbDevice1 = UsbDevice.OpenUsbDevice(m_usbFinder1)

        If m_usbDevice1 Is Nothing Then
            CommandLog("No device found with VID={0:X4} PID={1:X4}", m_usbFinder1.Vid, m_usbFinder1.Pid)
        Else
            m_usbReader1 = m_usbDevice1.OpenEndpointReader(ReadEndpointID.Ep01)
            ' Uses the same handler as slot 0, so replies from either device update the same
            ' shared fields.
            AddHandler m_usbReader1.DataReceived, AddressOf UsbReader_DataReceived
            m_usbReader1.DataReceivedEnabled = False
            m_usbReader1.ReadBufferSize = 512

            Dim symbolicName As String = If(m_usbDevice1.UsbRegistryInfo Is Nothing, String.Empty, String.Format(" ({0})", m_usbDevice1.UsbRegistryInfo.SymbolicName))
            CommandLog("Opened device VID={0:X4} PID={1:X4}{2}.", m_usbDevice1.Info.Descriptor.VendorID, m_usbDevice1.Info.Descriptor.ProductID, symbolicName)
        End If
    End Sub

    Public Sub UsbReader_DataReceived(ByVal sender As Object, ByVal eventArgs As EndpointDataEventArgs)
        packetCount = eventArgs.Count
        DataLog(" {0}", packetCount)

        ' Example: "slist 3 5" followed by CR and NUL is trimmed, then split on single spaces into
        ' "slist", "3" and "5". That sets slist(3)=5 and raises channelsEnabled by one. Doubled
        ' spaces would yield empty parts.
        Dim rxText As String = Encoding.ASCII.GetString(eventArgs.Buffer, 0, eventArgs.Count)
        rxText = rxText.TrimEnd(New Char() {ControlChars.Cr, ControlChars.NullChar})
        CommandLog("RX: {0}", rxText.Substring(0))

        Dim delimiter As String = " "
        Dim parts As String() = Regex.Split(rxText, delimiter)

        waitFlag = 0

        ' Any other first word is ignored, apart from the waitFlag reset above.
        Select Case parts(0)
            Case "info"
                Select Case parts(1)
                    Case "6"
                        If parts(2) IsNot Nothing Then
                        End If
                    Case "1"
                        ' "info 1 123" sets sModel to "DI-123"; "info 6" replies have no effect.
                        If parts(2) IsNot Nothing Then sModel = "DI-" & parts(2).ToString()
                End Select

            Case "stop"
                dataBufferHead = 0

            Case "slist"
                ' "*" fills indexes 0 to 10 with their own index and sets the count to 11, and "0"
                ' restarts the list at one channel. Any other index adds one, so "slist 0 4" then
                ' "slist 1 7" leaves channelsEnabled at 2.
                If parts(1) = "*" Then
                    Dim x As Integer = 0
                    channelsEnabled = 11
                    While x < channelsEnabled
                        slist(x) = CShort(x)
                        x += 1
                    End While
                ElseIf parts(1) = "0" Then
                    slist(0) = Short.Parse(parts(2))
                    channelsEnabled = 1
                Else
                    slist(Short.Parse(parts(1))) = Short.Parse(parts(2))
                    channelsEnabled += 1S
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The reader is aborted and disposed before the device closes, and it is cleaned up even when
    ''' the device is already Nothing. Resetting both fields to Nothing lets OpenUsbDevice's guard
    ''' reopen the slot.
    ''' </summary>
    Public Sub CloseUsbDevice()
        If m_usbReader IsNot Nothing Then
            m_usbReader.Abort()
            m_usbReader.Dispose()
            m_usbReader = Nothing
        End If

        If m_usbDevice Is Nothing Then Return

        m_usbDevice.Close()
        m_usbDevice = Nothing
        CommandLog("Closed device.")
    End Sub

    Public Sub CloseUsbDevice1()
        If m_usbReader1 IsNot Nothing Then
            m_usbReader1.Abort()
            m_usbReader1.Dispose()
            m_usbReader1 = Nothing
        End If

        If m_usbDevice1 Is Nothing Then Return

        m_usbDevice1.Close()
        m_usbDevice1 = Nothing
        CommandLog("Closed device.")
    End Sub

    ''' <summary>
    ''' Opens a new writer on endpoint 1 for each call and sends sData's ASCII bytes with nothing
    ''' appended. The LibUsbDotNet Write call uses a 20 ms timeout, and slot 0 must already be open.
    ''' </summary>
    Public Sub TransmitToDevice(ByVal sData As String)
        CommandLog("TX: {0}", sData)
        Dim bytesWritten As Integer
        Using writer As UsbEndpointWriter = m_usbDevice.OpenEndpointWriter(WriteEndpointID.Ep01)
            Dim txBytes As Byte() = Encoding.ASCII.GetBytes(sData)
            writer.Write(txBytes, 20, bytesWritten)
        End Using
    End Sub

    Public Sub TransmitToDevice1(ByVal sData As String)
        CommandLog("TX: {0}", sData)
        Dim bytesWritten As Integer
        Using writer As UsbEndpointWriter = m_usbDevice1.OpenEndpointWriter(WriteEndpointID.Ep01)
            Dim txBytes As Byte() = Encoding.ASCII.GetBytes(sData)
            writer.Write(txBytes, 20, bytesWritten)
        End Using
    End Sub

    ''' <summary>
    ''' BeginInvoke queues the call without blocking the reader or timer thread. Each call formats
    ''' the text with a trailing line feed and adds it as one list view item.
    ''' </summary>
    Public Sub CommandLog(ByVal sText As String, ByVal ParamArray values As Object())
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Sub() CommandLog(sText, values)))
        Else
            Dim logLine As String = String.Format(sText & vbLf, values)
            ListView1.Items.Add(logLine)
        End If
    End Sub

    ''' <summary>
    ''' Only marshals onto the UI thread; once there it does nothing.
    ''' </summary>
    Public Sub DataLog(ByVal sText As String, ByVal ParamArray values As Object())
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Sub() DataLog(sText, values)))
        Else
        End If
    End Sub

#End Region

#Region "LibUSB Delegates & Methods"

    Dim myUpdateStatus As String = ""

    Dim bUpdateSkip As Boolean = False

    Dim DevicesToRemove As New List(Of String)

    Dim bUpdateDeleteItem As Boolean = False

    Dim bUpdateTest As Boolean = True
    Dim myUpdateListViewItem As New ListViewItem
    Dim WelrovanAppName As String = "DI316ANT.EXE"

#End Region


#End Region

#Region "LIbrary Stuff"

    ''' <summary>
    ''' Captures mySerialNumber's value at construction; the Open routines overwrite SerialNumber
    ''' before each open.
    ''' </summary>
    Dim m_usbFinder As New UsbDeviceFinder(&H683, &H2008, mySerialNumber)

    Dim m_usbFinder1 As New UsbDeviceFinder(&H683, &H2008, mySerialNumber)

    ''' <summary>
    ''' This handle is taken when the windows are enumerated, and is used to leave the desktop shell
    ''' window out of the enumeration.
    ''' </summary>
    Dim hShellWindow As IntPtr

    Dim dictWindows As New Dictionary(Of IntPtr, String)

    ''' <summary>
    ''' Clears and refills one shared dictionary and returns that same instance, so an earlier
    ''' result changes on the next call. The process ID reaches the callback through the
    ''' currentProcessID field.
    ''' </summary>
    Public Function GetOpenWindowsFromPID(ByVal processID As Integer) As IDictionary(Of IntPtr, String)
        dictWindows.Clear()
        hShellWindow = GetShellWindow()
        currentProcessID = processID
        EnumWindows(New EnumWindowsProc(AddressOf enumWindowsInternal), 0)
        Return dictWindows
    End Function

    ''' <summary>
    ''' Always returns True so EnumWindows visits every top-level window. It keeps only visible,
    ''' titled windows owned by currentProcessID, and skips the shell window.
    ''' </summary>
    Private Function enumWindowsInternal(ByVal hWnd As IntPtr, ByVal lParam As Integer) As Boolean
        If hWnd <> hShellWindow Then
            If Not IsWindowVisible(hWnd) Then Return True

            Dim windowProcessId As UInteger
            Dim titleLength As Integer = GetWindowTextLength(hWnd)
            If titleLength = 0 Then Return True

            GetWindowThreadProcessId(hWnd, windowProcessId)
            If Not (windowProcessId = currentProcessID) Then Return True

            Dim titleBuilder As New StringBuilder(titleLength)
            ' The buffer length passed includes room for the terminating null, so the whole
            ' titleLength characters come back.
            GetWindowText(hWnd, titleBuilder, titleLength + 1)
            dictWindows.Add(hWnd, titleBuilder.ToString())
        End If
        Return True
    End Function

    ''' <summary>
    ''' Invokes the InvokePattern only for Button elements; Nothing and other control types are left
    ''' untouched.
    ''' </summary>
    Private Sub ClickButton(ByVal element As AutomationElement)
        If element Is Nothing Then
        Else
            If element.Current.ControlType.Equals(ControlType.Button) Then
                Dim pattern As InvokePattern = DirectCast(element.GetCurrentPattern(InvokePattern.Pattern), InvokePattern)
                pattern.Invoke()
            End If
        End If
    End Sub

#End Region

End Class
