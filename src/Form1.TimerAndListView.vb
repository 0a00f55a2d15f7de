' Refreshes the device list view from a new discovery pass and handles the form's list, menu and
' resize events. UpdateStatusCurrent stops Timer1 and collects devices from myDiscovery into
' myDevices, keyed by serial number. It closes the form for any device reported in CDC mode, then
' adds, updates and removes ListView1 rows and groups to match myDevices, and restarts the timer
' unless bDiscoverDevicesButton is set. It uses the shared myUpdateListViewItem as a scratch row,
' and it logs progress only on a pass where logFileDiscoverCount is 0. A tick handler queues
' UpdateStatus onto the UI thread with BeginInvoke; other routines open a device group's setup
' folder and list the machine's named pipes.
#Region " Imports "

Imports System.Diagnostics.Debug
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Timers
Imports System.Timers.Timer
Imports System.Threading
Imports LibUsbDotNet
Imports LibUsbDotNet.Main
Imports System.Windows.Automation

#End Region

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Public and Friend Referencing "

    ''GENERAL OBJECTS

    ' Holds the current collection of devices


#End Region

#Region " Private and Public Variables "

#End Region

#Region " Public Subroutines "

    ''' <summary>
    ''' Every step runs inside one Try, so an exception anywhere is logged and the method falls
    ''' through to the closing log lines and the logFileDiscoverCount update.
    ''' </summary>
    Private Function UpdateStatusCurrent() As Integer

        'GLOBAL LOG FILE OBJECTS

        Dim localLogText As String

        ' Starts empty on each call, so only devices found in this pass reach myDevices.
        Dim NewDeviceList As New List(Of Pribero.Devices.IDevice)

        ' The timer is stopped first so a tick cannot start another refresh while this one is
        ' still discovering devices and editing the list.
        Try
            'stop the timer
            Timer1.Stop()

            ' Logging depends on logFileDiscoverCount. At 0 this pass writes every step; the end
            ' of the method then sets it to 1, which keeps later passes quiet. Setting it to -1
            ' keeps the current pass quiet too, but the end resets it to 0, so the next pass logs
            ' again.
            If logFileDiscoverCount = 0 Then
                localLogText = " "
                SaveToLogFile(logFileName, localLogText)
                localLogText = "Start UpdateStatus"
                SaveToLogFile(logFileName, localLogText)
            End If

            NewDeviceList.Clear()

            '****************************************************************

            If debugLevel And 0 Then
                MsgBox("DiscoverAll")
            End If

            If logFileDiscoverCount = 0 Then
                localLogText = "DiscoverAll"
                SaveToLogFile(logFileName, localLogText)
            End If


            ' DiscoverAll is the only source of devices; its result is copied so the list can be
            ' counted and walked after the call returns.
            NewDeviceList.AddRange(myDiscovery.DiscoverAll().ToList())


            If logFileDiscoverCount = 0 Then
                localLogText = "DiscoverAll found " & NewDeviceList.Count & " device(s)."
                SaveToLogFile(logFileName, localLogText)
            End If
            If NewDeviceList.Count = 0 Then
                Dim deviceCount2 As Integer = 0
            End If

            ' myDevices is rebuilt from scratch each pass. Rows for devices that have gone are
            ' removed further down by comparing the list against this map.
            myDevices.Clear()

            ' A device is added once for each serial number it reports, so a device with two
            ' serials appears under two keys that point to the same object.
            For Each DeviceInfo In NewDeviceList
                For Each deviceSerial As String In DeviceInfo.SerialNumber
                    myDevices.Add(deviceSerial, DeviceInfo)
                Next
            Next

            '****************************************************************

            If debugLevel And 0 Then
                MsgBox("GetCDCDevices")
            End If

            If logFileDiscoverCount = 0 Then
                localLogText = "GetCDCDevices"
                SaveToLogFile(logFileName, localLogText)
            End If

            ' CDCDevices is filled by GetCDCDevices, and its count is logged right after the call.
            GetCDCDevices(CDCDevices)

            If logFileDiscoverCount = 0 Then
                localLogText = "GetCDCDevices found " & CDCDevices.Count & " device(s)."
                SaveToLogFile(logFileName, localLogText)
            End If

            '****************************************************************

            For Each CDCDeviceInfo As LibUSBDeviceInfo In CDCDevices
                ' Each device found in CDC mode gets its own message box and a Close request on
                ' the form. The pass still goes on, because the loop and the code after it keep
                ' running.
                localLogText = "The " & CDCDeviceInfo.ModelName & " with serial number " & CDCDeviceInfo.SerialNumber(0) & " is in CDC mode.  Please switch the device back to LibUSB mode."
                MsgBox(localLogText)
                Close()
            Next

            '***************************************************************
            If logFileDiscoverCount = 0 Then
                logText = "Total Devices Found: " & myDevices.Count.ToString()
                SaveToLogFile(logFileName, logText)
            End If
            If debugLevel And 0 Then
                MsgBox("Devices Found: " & myDevices.Count.ToString())
            End If

            ' With no devices, the list shows a single "No devices found." row with checkboxes
            ' off. That row is added only if it isn't there already, so repeated empty passes
            ' never stack copies of it.
            If myDevices.Count = 0 Then
                ListView1.CheckBoxes = False
                If ListView1.Items.Count = 0 Then
                    ListView1.Items.Add("No devices found.")
                ElseIf (ListView1.Items.Count = 1 And ListView1.Items(0).Text = "No devices found.") Then
                    'do nothing
                Else
                    ListView1.Items.Clear()
                    ListView1.Groups.Clear()
                    ListView1.Items.Add("No devices found.")
                End If
                ' The timer is restarted on this early exit too, so polling continues unless the
                ' discover button flag is set.
                If bDiscoverDevicesButton = False Then
                    Timer1.Start()
                End If
                Exit Function
            Else
                ListView1.CheckBoxes = True
            End If

            ' Clears the placeholder row and all groups before real rows are added, so the
            ' placeholder never mixes with device rows.
            Try
                If ListView1.Items.Count > 0 Then
                    If ListView1.Items(0).Text = "No devices found." Then
                        ListView1.Items.Clear()
                        ListView1.Groups.Clear()
                    End If
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace()
                SaveToLogFile(logFileName, logText)
            End Try

            If debugLevel And 0 Then
                MsgBox("Update each device")
            End If

            If logFileDiscoverCount = 0 Then
                logText = "Update each device"
                SaveToLogFile(logFileName, logText)
            End If


            ' Removes rows whose Name is empty one at a time, scanning again from the top after
            ' each removal because removing shifts the later indices. The loop repeats only while
            ' no named row came before the removed one. For example, with rows [named, unnamed,
            ' unnamed] only the first unnamed row goes.
            Dim freeIter As Boolean = True
            Do While freeIter = True
                If ListView1.Items.Count > 0 Then
                    For i = 0 To ListView1.Items.Count - 1
                        If ListView1.Items(i).Name = "" Then
                            ListView1.Items(i).Remove()
                            Exit For
                        Else
                            freeIter = False
                        End If
                    Next i
                Else
                    freeIter = False
                End If

            Loop

            ' Rows are matched to devices by the first serial number, which becomes the row's Name
            ' key and the text of column 1.
            For Each deviceInfo In myDevices.Values
                If logFileDiscoverCount = 0 Then
                    logText = deviceInfo.SerialNumber(0)
                    SaveToLogFile(logFileName, logText)
                End If
                Try
                    ' bUpdateSkip is decided further down: True means a row for this serial
                    ' already exists and only its status and colour are refreshed.
                    bUpdateSkip = False
                    mySerialNumber = deviceInfo.SerialNumber(0)
                    ' myUpdateListViewItem is a field shared across passes. It is filled here and
                    ' either added to the list or used only to carry values into the existing row.
                    myUpdateListViewItem.Name = deviceInfo.SerialNumber(0)

                    ' Models not in SUPPORTED_DEVICES jump to NextDevice. They get no row, but
                    ' they are still disconnected there.
                    If SUPPORTED_DEVICES.Contains(deviceInfo.Connection.Model) Then
                        'ok
                    Else
                        GoTo NextDevice
                    End If
                    If logFileDiscoverCount = 0 Then
                        logText = "Model# " & deviceInfo.ModelNumber
                        SaveToLogFile(logFileName, logText)
                    End If
                    myUpdateListViewItem.Text = deviceInfo.ModelNumber

                    myUpdateListViewItem.SubItems(1).Text = mySerialNumber.ToString()
                    ' Busy and Recording rows are greyed and unchecked, so they cannot stay
                    ' selected for actions that need an available device.
                    If deviceInfo.Status = Pribero.Devices.DeviceStatus.Available Then
                        myUpdateStatus = "Available"
                        myUpdateListViewItem.ForeColor = System.Drawing.SystemColors.ControlText

                    ElseIf deviceInfo.Status = Pribero.Devices.DeviceStatus.Busy Then
                        myUpdateStatus = "Busy"
                        myUpdateListViewItem.ForeColor = System.Drawing.SystemColors.GrayText
                        myUpdateListViewItem.Checked = False

                    ElseIf deviceInfo.Status = Pribero.Devices.DeviceStatus.Recording Then
                        myUpdateStatus = "Recording"
                        myUpdateListViewItem.ForeColor = System.Drawing.SystemColors.GrayText
                        myUpdateListViewItem.Checked = False
                        ' Live view is decided here only when exactly one row is checked and that
                        ' row is this recording device; otherwise btnViewLiveData is left as it
                        ' was.
                        If ListView1.CheckedItems.Count = 1 Then
                            If ListView1.CheckedItems(0).SubItems(1).Text = deviceInfo.SerialNumber(0) Then
                                Dim csUDP = TryCast(deviceInfo.Connection, Pribero.Connections.UDPConnection)
                                ' Val reads the leading number of FirmwareRev, so "130a" counts as
                                ' 130 and non-numeric text as 0. Live view is turned off only for
                                ' a recording device that is the single checked row, has a UDP
                                ' connection with a nonzero UDPKey and firmware above 127.
                                If csUDP IsNot Nothing AndAlso csUDP.UDPKey <> 0 And Val(deviceInfo.FirmwareRev) > 127 Then
                                    btnViewLiveData.Enabled = False
                                Else
                                    btnViewLiveData.Enabled = True
                                End If

                            End If

                        End If
                    End If
                    If logFileDiscoverCount = 0 Then
                        logText = "Status: " & myUpdateStatus
                        SaveToLogFile(logFileName, logText)
                    End If
                    myUpdateListViewItem.SubItems(2).Text = myUpdateStatus


                    '********************************************************************************
                    If TypeOf (deviceInfo.Connection) Is Pribero.Connections.LibUSBConnection Then
                        Dim lCS = CType(deviceInfo.Connection, Pribero.Connections.LibUSBConnection)

                        ' The PID string is read as hexadecimal by prefixing "&H", so a PID of
                        ' "1A" becomes 26. A PID that is not valid hex throws and is caught below,
                        ' skipping this device's row update.
                        myUpdateDeviceFamily = GetDeviceFamily(CInt("&H" & lCS.PID), lCS.ParentID)
                        myUpdateGroupName = GetGroupName(CInt("&H" & lCS.PID), lCS.ParentID)
                        myUpdateGroupLabel = GetGroupLabel(CInt("&H" & lCS.PID))

                        myUpdateListViewItem.SubItems(4).Text = mySerialNumber.ToString()

                    ElseIf TypeOf (deviceInfo.Connection) Is Pribero.Connections.UsbConnection Then
                        Dim lCS = CType(deviceInfo.Connection, Pribero.Connections.UsbConnection)

                        ' Serial-port devices have no parent ID, so an empty string is passed, and
                        ' they always use the non-channel-stretch group label.
                        myUpdateDeviceFamily = GetDeviceFamily(CInt("&H" & lCS.PID), "")
                        myUpdateGroupName = GetGroupName(CInt("&H" & lCS.PID), "")
                        myUpdateGroupLabel = NON_CHANNELSTRETCH_LIST_GROUP_HEADER

                        myUpdateListViewItem.SubItems(4).Text = mySerialNumber.ToString()
                        ' Substring(3) drops the first three characters of the port name, so
                        ' "COM7" becomes "7" in column 5.
                        myUpdateListViewItem.SubItems(5).Text = lCS._SerialPort.PortName.Substring(3)   'name is coming back as something like COM1, just get the port number

                    ElseIf TypeOf (deviceInfo.Connection) Is Pribero.Connections.UDPConnection Then
                        Dim lCS = CType(deviceInfo.Connection, Pribero.Connections.UDPConnection)
                        ' For network devices, both the family column and the group name come from
                        ' GetGroupName with the model and the first IP address, so the two values
                        ' are the same.
                        myUpdateDeviceFamily = GetGroupName(lCS.Model, lCS.IPAddress(0))
                        myUpdateGroupName = GetGroupName(lCS.Model, lCS.IPAddress(0))
                        myUpdateGroupLabel = GetGroupLabel(lCS.Model)
                        myUpdateListViewItem.SubItems(4).Text = lCS.IPAddress(0)

                    ElseIf TypeOf (deviceInfo.Connection) Is Pribero.Connections.TCPConnection Then
                        Dim tCS = CType(deviceInfo.Connection, Pribero.Connections.TCPConnection)
                        myUpdateDeviceFamily = GetGroupName(tCS.Model, tCS.IPAddress)
                        myUpdateGroupName = GetGroupName(tCS.Model, tCS.IPAddress)
                        myUpdateGroupLabel = GetGroupLabel(tCS.Model)
                        myUpdateListViewItem.SubItems(4).Text = tCS.IPAddress
                    End If
                    If logFileDiscoverCount = 0 Then
                        logText = "Device family: " & myUpdateDeviceFamily
                        SaveToLogFile(logFileName, logText)
                        logText = "Group name: " & myUpdateGroupName
                        SaveToLogFile(logFileName, logText)
                    End If
                    myUpdateListViewItem.SubItems(3).Text = myUpdateDeviceFamily

                    '********************************************************************************

                    '*****************************************************************
                    Try

                        ' ListView1.Groups(key) returns Nothing for an unknown key, so reading
                        ' .Name or .Header throws when the group is missing. The catch block below
                        ' uses that exception as the signal to create the group.
                        If myUpdateGroupLabel = CHANNELSTRETCH_LIST_GROUP_HEADER Then
                            If ListView1.Groups(myUpdateGroupName).Name = myUpdateGroupName Then
                                UpdateTemp = ""
                            End If
                        Else
                            If ListView1.Groups(myUpdateGroupLabel).Header = myUpdateGroupLabel Then
                                UpdateTemp = ""
                            End If
                        End If
                    Catch ex As Exception

                        ' Channel-stretch groups are keyed by their group name. Every other label
                        ' goes into one group keyed by NON_CHANNELSTRETCH_LIST_GROUP_HEADER, with
                        ' the label as its header.
                        If myUpdateGroupLabel = CHANNELSTRETCH_LIST_GROUP_HEADER Then

                            ListView1.Groups.Add(New ListViewGroup(myUpdateGroupName, myUpdateGroupLabel))
                        Else
                            Try
                                If ListView1.Groups(myUpdateGroupLabel).Name = myUpdateGroupLabel Then
                                    UpdateTemp = ""
                                End If
                            Catch ex2 As Exception

                                ListView1.Groups.Add(New ListViewGroup(NON_CHANNELSTRETCH_LIST_GROUP_HEADER, myUpdateGroupLabel))
                            End Try

                        End If


                    End Try


                    ' The row joins the group created or found above, by the same key used when
                    ' creating it.
                    If myUpdateGroupLabel = NON_CHANNELSTRETCH_LIST_GROUP_HEADER Then
                        myUpdateListViewItem.Group = ListView1.Groups(NON_CHANNELSTRETCH_LIST_GROUP_HEADER)


                    Else


                        myUpdateListViewItem.Group = ListView1.Groups(myUpdateGroupName)
                    End If

                    ' Items(key) returns Nothing when no row has this serial as its Name, so the
                    ' comparison throws and bUpdateSkip stays False.
                    Try
                        If ListView1.Items.Count = 0 Then
                            bUpdateSkip = False
                        ElseIf ListView1.Items(mySerialNumber).Name = mySerialNumber Then
                            bUpdateSkip = True
                        End If

                    Catch ex As Exception
                        bUpdateSkip = False
                    End Try

                    ' Also catches existing rows whose column 1 shows the same serial even if
                    ' their Name differs, so a device never gets a second row.
                    For Each lvi As ListViewItem In ListView1.Items

                        If lvi.SubItems(1).Text = myUpdateListViewItem.SubItems(1).Text Then
                            If lvi.SubItems(1).Text = myUpdateListViewItem.SubItems(1).Text Then
                                bUpdateSkip = True

                            End If


                        End If
                    Next

                    ' After a new row is added, the field gets a fresh item with five empty
                    ' subitems, so indices 1 to 5 exist for the next device and the added row is
                    ' not overwritten.
                    If bUpdateSkip = False Then
                        ListView1.Items.Add(myUpdateListViewItem)

                        myUpdateListViewItem = New System.Windows.Forms.ListViewItem

                        myUpdateListViewItem.SubItems.Add("")
                        myUpdateListViewItem.SubItems.Add("")
                        myUpdateListViewItem.SubItems.Add("")
                        myUpdateListViewItem.SubItems.Add("")
                        myUpdateListViewItem.SubItems.Add("")
                    Else

                        ' For an existing row, only the status text and colour are copied, and
                        ' each is written only when it differs. Model, family and address columns
                        ' are left as first set.
                        If ListView1.Items(myUpdateListViewItem.Name).SubItems(2).Text = myUpdateListViewItem.SubItems(2).Text Then
                            'do nothing
                        Else
                            ListView1.Items(myUpdateListViewItem.Name).SubItems(2).Text = myUpdateListViewItem.SubItems(2).Text
                        End If
                        If (ListView1.Items(myUpdateListViewItem.Name).ForeColor = myUpdateListViewItem.ForeColor) Then
                            'do nothing
                        Else
                            ListView1.Items(myUpdateListViewItem.Name).ForeColor = myUpdateListViewItem.ForeColor
                        End If
                    End If
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace()
                    SaveToLogFile(logFileName, logText)
                End Try
NextDevice:
                ' NextDevice is reached after the Try as well as from the GoTo, so every device's
                ' connection is closed when it is connected, whether or not its row was updated.
                If deviceInfo Is Nothing Then Continue For
                If deviceInfo.Connection Is Nothing Then Continue For

                If deviceInfo.Connection.IsConnected Then
                    deviceInfo.Connection.Disconnect()
                End If

            Next deviceInfo

            '***
            DevicesToRemove.Clear()
            ' A row is marked for removal when its Name matches no device's first serial. Names
            ' are collected first so that ListView1.Items is not changed while this loop walks it.
            For Each myItem As ListViewItem In ListView1.Items
                bUpdateDeleteItem = True
                For Each myDevice As KeyValuePair(Of String, Pribero.Devices.IDevice) In myDevices

                    With myDevice
                        Dim deviceInfo = .Value
                        Try
                            If myItem.Name = deviceInfo.SerialNumber(0) Then
                                bUpdateDeleteItem = False
                                Exit For
                            End If
                        Catch ex As Exception
                            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace()
                            SaveToLogFile(logFileName, logText)
                        End Try
                    End With
                Next myDevice
                If bUpdateDeleteItem Then
                    DevicesToRemove.Add(myItem.Name)
                End If

            Next myItem

            '***
            For Each s In DevicesToRemove
                ' Each removal has its own Try, so one failed removal is logged and the rest still
                ' run.
                Try
                    ListView1.Items.Remove(ListView1.Items.Item(s))
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace()
                    SaveToLogFile(logFileName, logText)
                End Try
            Next s
            DevicesToRemove.Clear()

            '***
            If ListView1.Items.Count = 0 Then
                ListView1.CheckBoxes = False
                ListView1.Items.Add("No devices found.")
            End If
            ListView1.SelectedItems.Clear()

            ' The start button follows the first checked row, or the first row when none is
            ' checked, and is enabled only when that row's status is "Available". When the list
            ' holds only the placeholder row, column 2 is missing, the lookup throws, and the
            ' outer catch logs it.
            If ListView1.Items.Count > 0 Then
                If ListView1.CheckedItems.Count = 0 Then
                    If ListView1.Items(0).SubItems(2).Text = "Available" Then
                        btnStartWelroVan.Enabled = True
                    Else
                        btnStartWelroVan.Enabled = False
                    End If
                Else
                    If ListView1.CheckedItems(0).SubItems(2).Text = "Available" Then
                        btnStartWelroVan.Enabled = True
                    Else
                        btnStartWelroVan.Enabled = False
                    End If
                End If
            End If
            ' The timer is restarted only when the refresh was not started from the discover
            ' button, so a manual discovery does not resume polling.
            If bDiscoverDevicesButton = False Then
                Timer1.Start()
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace()
            SaveToLogFile(logFileName, logText)
        End Try

        If logFileDiscoverCount = 0 Then
            localLogText = "End UpdateStatus"
            SaveToLogFile(logFileName, localLogText)
            localLogText = " "
            SaveToLogFile(logFileName, localLogText)
        End If

        ' Applies the logging rule described at the top: -1 becomes 0 so the next pass logs, and
        ' anything else becomes 1.
        If logFileDiscoverCount = -1 Then
            logFileDiscoverCount = 0
        Else
            logFileDiscoverCount = 1
        End If

    End Function

    'Run the update in a timed loop
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1old.Tick

        'Invokes the thread on the UI thread that "owns" the control passed as an argument
        'You now have access to all objects and controls in the GUI from the other thread

        Dim statusDelegate As New UpdateStatusDelegate(AddressOf UpdateStatus)
        ' BeginInvoke queues UpdateStatus on the form's UI thread and returns without waiting, so
        ' inTimer is back to 0 before the queued update runs.
        inTimer = 1

        BeginInvoke(statusDelegate)
        inTimer = 0

        statusDelegate = Nothing

    End Sub

    Private Sub ListView1_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.ItemActivate
        ' Activating a row resets every row's background to the normal window colour.
        For Each x In ListView1.Items
            x.BackColor = SystemColors.Window
        Next
    End Sub

    Private Sub ListView1_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles ListView1.MouseUp
        Try
            ' Without a focused row, or without a status column, there is nothing to act on.
            If IsNothing(ListView1.FocusedItem) Then
                Exit Sub
            End If

            If ListView1.FocusedItem.SubItems(2) Is Nothing Then
                Exit Sub
            End If

            If ListView1.FocusedItem.SubItems(2).Text = "Recording" Then
            End If
            ' Focus is taken off the clicked row after each mouse-up, so no row keeps the focus
            ' rectangle.
            ListView1.FocusedItem.Focused = False
            Exit Sub

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace()
            SaveToLogFile(logFileName, logText)
        End Try
        Exit Sub
    End Sub

    Private Sub ContextMenuStrip1_Closing(ByVal sender As Object, ByVal e As ToolStripDropDownClosingEventArgs)
        ' Closing the context menu restores every row's background to the window colour.
        For Each x As ListViewItem In ListView1.Items
            x.BackColor = SystemColors.Window
        Next
    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AboutToolStripMenuItem.Click
        AboutBox1.ShowDialog()
    End Sub
    Private Sub ConfigureDeviceToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AboutHardwareManagerToolStripMenuItem.Click

        Dim targetFolderName As String = ""
        Dim returnValue As Integer
        Dim parentName As String
        Dim myDir As System.IO.DirectoryInfo
        Dim parentDirPath As String
        Dim groupListIndex As String
        Dim groupIndex As Integer
        Dim groupListName As String

        Dim setupFolder As String = ""
        Dim copySetupFolder As String = ""

        Try
            ' The setup folder is looked up under the parent of the application's folder.
            myDir = Directory.GetParent(My.Application.Info.DirectoryPath)
            parentDirPath = myDir.FullName

            myDir = Directory.GetParent(My.Application.Info.DirectoryPath)
            parentDirPath = myDir.FullName


            groupListName = SelectedDevicesList(0).Group.Name
            ' In Visual Basic "\\" is two literal backslashes, not an escape. If the group name
            ' has none, IndexOf returns -1 and the Substring below throws, which is caught and
            ' logged.
            groupIndex = SelectedDevicesList(0).Group.Name.IndexOf("\\")
            ' The index found in the group name is used to cut the family text in column 3. For
            ' example, an index of 5 keeps that column's first five characters as the parent
            ' folder name.
            parentName = SelectedDevicesList(0).SubItems(3).Text.Substring(0, groupIndex)

            'create the group folder name on the fly.
            returnValue = CreateSyncGroupFolderName(SelectedDevicesList, targetFolderName)

            ' A negative result from CreateSyncGroupFolderName means no folder name could be built
            ' for the selected devices, so nothing is opened.
            If returnValue < 0 Then
                Exit Sub
            End If

            ' The path is built as parent directory, then family prefix, then group folder, each
            ' joined with a backslash.
            setupFolder = parentDirPath & "\" & parentName & "\" & targetFolderName

            ' The folder is opened through the shell only when the setup file is in it; otherwise
            ' the user is told to check the device selection.
            If File.Exists(setupFolder & "\codaspar.bin") Then
                Process.Start(setupFolder)
            Else
                MsgBox("Setup file for this configuration doesn't exist.  Verify you have selected the correct devices.")
            End If


        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace()
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Public Function GetListOfPipes(ByRef myList As List(Of String)) As Integer

        Try

            ' The list is cleared first so the caller sees only pipes found by this call, and an
            ' empty list when none are found.
            myList.Clear()

            Dim wfd As New WIN32_FIND_DATA()
            Dim sFilename As String = ""
            Dim hFindFile, retVal As Integer
            ' Named pipes show up as files under the \\.\pipe\ namespace, so the usual file search
            ' functions list them.
            Dim lpFileName As String = "\\.\pipe\*"

            ' To enumerate files:
            ' FindFirstFile must be called first
            ' and then FindNextFile will retrieve the next file
            ' 

            hFindFile = FindFirstFile(lpFileName, wfd)
            ' -1 is the invalid handle value FindFirstFile returns when nothing matches, in which
            ' case the list stays empty.
            If hFindFile <> -1 Then
                ' If the FindFirstFile returned a handle in hFindFile variable
                ' we will use it as a search handle to find other files in 
                ' the folder specified earlier in the FindFirstFile 

                retVal = hFindFile
                ' The first name is already in wfd from FindFirstFile. Each later name comes from
                ' FindNextFile, which returns 0 when there are no more, and the handle is then
                ' closed with FindClose.
                Do Until retVal = 0
                    sFilename = wfd.cFileName
                    myList.Add(sFilename)

                    retVal = FindNextFile(hFindFile, wfd)
                Loop

                ' Once retVal reports we are at the end of the
                ' file list we need to close the found file
                ' handle. Close it and everything is done.

                FindClose(hFindFile)
            Else
                ' Nothing was found. 
            End If

            ' Returns 0 when the search runs and -1 when an exception is caught and logged.
            GetListOfPipes = 0


        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace()
            SaveToLogFile(logFileName, logText)
            GetListOfPipes = -1
        End Try


    End Function

    'Resizes the header column width when the form is resized.
    Private Sub ListView1_ClientSizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.ClientSizeChanged
        If ListView1.Columns.Count > 0 Then

            ' Widths are 35, 35 and 30 percent of the client width less one pixel. For example, a
            ' width of 401 gives 140, 140 and 120, which fill 400 pixels without a horizontal
            ' scrollbar.
            ListView1.Columns(0).Width = CInt((ListView1.ClientSize.Width - 1) * 0.35)
            ListView1.Columns(1).Width = CInt((ListView1.ClientSize.Width - 1) * 0.35)
            ListView1.Columns(2).Width = CInt((ListView1.ClientSize.Width - 1) * 0.3)
        End If
    End Sub

    Private Sub EnableDebuggingToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EnableDebuggingToolStripMenuItem.Click
        ' Each click flips the menu item's check mark.
        EnableDebuggingToolStripMenuItem.Checked = Not EnableDebuggingToolStripMenuItem.Checked
        If EnableDebuggingToolStripMenuItem.Checked Then

        Else

        End If


    End Sub


#End Region

End Class
