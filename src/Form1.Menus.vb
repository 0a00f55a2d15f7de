' Menu, list and button handlers of the main form let the user open per-device folders, manuals
' and help, run modal configuration dialogs and send description and reset commands to the device
' checked in ListView1. The device is found by matching the first checked row's column 1 text to a
' device serial number; column 2 holds its status and column 3 its model path. The Configure and
' Help drop-down handlers set the shared myDevice field, and the menu items below use that value
' without looking it up again. This only works because those drop-downs open before their items
' can be clicked. Handlers that talk to a device or show a dialog stop Timer1 and start it again
' only when bDiscoverDevicesButton is False. Errors are written through SaveToLogFile using the
' shared logText and logFileName fields.
Imports System.Threading
Imports LibUsbDotNet
Imports LibUsbDotNet.DeviceNotify
Imports LibUsbDotNet.Info
Imports LibUsbDotNet.Main
Imports System.Management
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports System.Windows.Forms.Application
Imports System.Security.Cryptography
Imports System.Net.Sockets
Imports System.Runtime.InteropServices


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a folder path from three parts: the parent of the application folder, the model
    ''' folder taken from the first checked row, and a name that CreateSyncGroupFolderName makes
    ''' from every checked row. The path is opened in the shell only if it already holds
    ''' codaspar.bin.
    ''' </summary>
    Private Sub OpenDataFileLocationToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles OpenDataFileLocationToolStripMenuItem.Click
        Dim parent As String
        Dim params As String = ""
        Dim dirInfo As DirectoryInfo
        Dim root As DirectoryInfo
        Dim combinedPath As String
        Dim fullConfigFolderName As String
        Dim folderName As String = ""
        Dim result As Integer
        Dim idx As Integer
        Dim singleDevSerialNumber As String
        Dim singleDeviceName As String = ""


        ' Determine if directory exists.

        Try
            ' Get parent of current directory
            root = Directory.GetParent(My.Application.Info.DirectoryPath)
            parent = root.FullName

            ' Only the first checked row decides the model folder. The other checked rows only
            ' change the group folder name computed further down.
            If ListView1.CheckedItems.Count > 0 Then
                singleDevSerialNumber = ListView1.CheckedItems.Item(0).SubItems.Item(3).Text()
                ' VB string literals have no escape sequences, so "\\" here is two backslash
                ' characters, not one. With column 3 holding "DI-1000\\000001", idx is 7 and the
                ' model folder becomes "<parent of app folder>\DI-1000". A USB row's text has no
                ' double backslash and names the model folder whole.
                idx = singleDevSerialNumber.IndexOf("\\")
                If idx >= 0 Then
                    combinedPath = root.FullName & "\" & ListView1.CheckedItems(0).SubItems(3).Text.Substring(0, idx)
                Else
                    combinedPath = root.FullName & "\" & singleDevSerialNumber
                    result = CreateSyncGroupFolderName(SelectedDevicesList, folderName)
                End If
            Else
                MsgBox("No device has been selected.  Please select a device and try again.")
                Exit Sub
            End If


            ' The list is rebuilt from the current checks before the folder name is made, so the
            ' name follows exactly the rows checked now. A negative result returns without any
            ' message.
            SelectedDevicesList.Clear()
            For Each it As ListViewItem In ListView1.CheckedItems
                SelectedDevicesList.Add(it)
            Next

            result = CreateSyncGroupFolderName(SelectedDevicesList, folderName)
            If result < 0 Then
                Exit Sub
            End If

            fullConfigFolderName = combinedPath & "\" & folderName
            ' A folder that exists but lacks codaspar.bin is reported the same way as a missing
            ' folder.
            If (File.Exists(fullConfigFolderName & "\codaspar.bin")) Then
                Try
                    System.Diagnostics.Process.Start(fullConfigFolderName)
                Catch ex As System.ComponentModel.Win32Exception
                    ' Mono's shell start opens files but not folders: the desktop's opener does.
                    System.Diagnostics.Process.Start("xdg-open", """" & fullConfigFolderName.Replace("\", "/") & """")
                End Try
            Else
                MsgBox("A folder for this configuration doesn't exist.  Verify you have selected the correct devices.")
            End If

        Catch ex As Exception
            ' A row with fewer than four sub-items makes SubItems.Item(3) throw and lands here.
            ' The error is logged, and the stack trace alone is shown to the user.
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            MsgBox(ex.StackTrace.ToString)
        End Try

    End Sub


    ''' <summary>
    ''' Opens the PDF guide in the application folder with the system's default handler. A missing
    ''' file only gives a message, and other failures are only logged.
    ''' </summary>
    Private Sub ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles ToolStripMenuItem1.Click
        Dim filename As String
        Dim root As DirectoryInfo


        Try
            filename = My.Application.Info.DirectoryPath & "\Multimedia Fast Start Guide to WelroVan Software.pdf"

            ' Determine if file exists.
            If (File.Exists(filename)) Then
                ' attempt to open file
                System.Diagnostics.Process.Start(filename)
            Else
                MsgBox("Cannot find Quick Start Guide", MsgBoxStyle.OkOnly)
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try

    End Sub

    ''' <summary>
    ''' Same steps and file as the handler above, bound to a second menu item.
    ''' </summary>
    Private Sub ToolStripMenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles ToolStripMenuItem2.Click
        Dim filename As String
        Dim root As DirectoryInfo


        Try
            filename = My.Application.Info.DirectoryPath & "\Multimedia Fast Start Guide to WelroVan Software.pdf"

            ' Determine if file exists.
            If (File.Exists(filename)) Then
                ' attempt to open file
                System.Diagnostics.Process.Start(filename)
            Else
                MsgBox("Cannot find Quick Start Guide", MsgBoxStyle.OkOnly)
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try

    End Sub

    ' open hardware manual for current device. 
    Private Sub OpenHardwareManualToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
       Handles OpenHardwareManualToolStripMenuItem.Click
        ' Needs a double backslash in column 3 of the first checked row. A row without one gets
        ' the "can't find" message. The manual folder is the parent of the application folder plus
        ' the text before that marker.
        Dim files() As String
        Dim filename As String
        Dim matchIndex As Integer
        Dim modelPath As String
        Dim root As DirectoryInfo
        Dim combinedPath As String


        Try
            ' something like DI-1000\\000001
            If ListView1.CheckedItems.Count > 0 Then
                modelPath = ListView1.CheckedItems.Item(0).SubItems.Item(3).Text()
                ' matchIndex is set only on this branch; the other branch always returns first, so
                ' the test below never reads an unset value.
                matchIndex = modelPath.IndexOf("\\")
            Else
                MsgBox("No device has been selected.  Pleas select a device and try again.")
                Exit Sub
            End If

            ' something like DI-1000 (model number)
            If matchIndex < 0 Then
                MsgBox("Can't find hardware manual for current device.")
                Exit Sub
            End If


            root = Directory.GetParent(My.Application.Info.DirectoryPath)
            combinedPath = root.FullName & "\" & ListView1.CheckedItems(0).SubItems(3).Text.Substring(0, matchIndex)

            If Not Directory.Exists(combinedPath) Then
                MsgBox("Cannot find Hardware manual in " & combinedPath)
                Exit Sub
            End If

            ' Get a list of all files in folder that end with "manual.pdf"
            files = Directory.GetFiles(combinedPath, "*manual.pdf", SearchOption.TopDirectoryOnly)

            ' Opens every top-level file whose name ends in "manual.pdf", so two matching files
            ' open two viewers.
            For Each filename In files
                ' Determine if manual file exists.
                If (File.Exists(filename)) Then
                    ' attempt to open file
                    System.Diagnostics.Process.Start(filename)
                Else
                    MsgBox("Cannot find Hardware manual in " & combinedPath)
                End If
            Next
            ' An existing model folder with no matching file is reported here, after the loop has
            ' run zero times.
            If files.Count() = 0 Then
                MsgBox("Cannot find Hardware manual in " & combinedPath)
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try

    End Sub

    ''' <summary>
    ''' The View item and the form's help request both open the same help page through
    ''' Help.ShowHelp.
    ''' </summary>
    Private Sub ViewStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViewStripMenuItem.Click
        Help.ShowHelp(Me, "https://www.devicehelp.example/helpfiles/WelrovanDashboard.html")
    End Sub

    ''' <summary>
    ''' HelpRequested fires when the user asks for help on the form, such as by pressing F1.
    ''' </summary>
    Private Sub Form1_HelpRequested(sender As Object, hlpevent As HelpEventArgs) Handles Me.HelpRequested
        Help.ShowHelp(Me, "https://www.devicehelp.example/helpfiles/WelrovanDashboard.html")
    End Sub

    ''' <summary>
    ''' A manual refresh runs the timer's tick handler directly on the UI thread, with the same
    ''' sender and arguments as the click.
    ''' </summary>
    Private Sub btnUpdateList_Click(sender As Object, e As EventArgs) Handles btnUpdateList.Click
        Timer1_Tick(sender, e)
    End Sub

    Private Function GetStandAloneUnlockedFlag(key As String, serialNumber As String) As Boolean
        Dim result As Boolean = False
        Dim DllFileName As String = "teadll.dll"

        Dim iRep As Integer
        Dim s As String = key
        Dim myBytes(16) As Byte
        myBytes = System.Text.Encoding.ASCII.GetBytes(key)
        Dim x As String

        Try
            iRep = Decode(myBytes)
            s = System.Text.Encoding.ASCII.GetString(myBytes)
        Catch ex As Exception
            ' The null-conditional ?. gives an empty name when TargetSite is Nothing, so building
            ' the log line cannot throw here.
            logText = "Error in " & ex.TargetSite?.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs each time the Configure menu opens. It syncs the expert-mode tick, makes sure a row is
    ''' checked, resolves myDevice, and enables each submenu item by the device's status and
    ''' capabilities. The top menu is disabled while this runs and enabled again afterwards.
    ''' </summary>
    Private Sub ConfigureToolStripMenuItem_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles ConfigureToolStripMenuItem.DropDownOpening

        Try
            If (bExpertMode) Then
                ExpertModeToolStripMenuItem.Checked = True
            Else
                ExpertModeToolStripMenuItem.Checked = False
            End If

            ' With rows present but none checked, the first row is checked automatically. That
            ' raises ItemCheck, whose rules, such as refusing a Busy row, still apply.
            If (ListView1.CheckedItems.Count = 0) Then
                If (ListView1.Items.Count > 0) Then
                    ListView1.Items(0).Checked = True
                End If
            End If
            ListView1.Update()
            ' Pumping messages lets the check from above, and any refusal of it, take effect
            ' before the checked count is read again below.
            Application.DoEvents()

            ConfigureToolStripMenuItem.Enabled = False

            logText = "ConfigureToolStripMenuItem_DropDownOpening"
            SaveToLogFile(logFileName, logText)

            If ListView1.CheckedItems.Count < 1 Then
                ' No device selected (dashboard loading or device has been disconnected)
                SetClockToolStripMenuItem.Enabled = False
                ConfigureChannelsToolStripMenuItem.Enabled = False
                ConfigureEthernetToolStripMenuItem.Enabled = False
                DigitalIODirectionToolStripMenuItem.Enabled = False
                DeviceInfoToolStripMenuItem.Enabled = False
                FileManagementToolStripMenuItem.Enabled = False
                logText = "No devices selected"
                SaveToLogFile(logFileName, logText)

            ElseIf ListView1.CheckedItems.Count = 1 Then
                ' One device selected
                myDevice = Nothing
                ' Takes the first device whose first serial number equals column 1 of the checked
                ' row. Status is compared in lower case, so "Available" and "available" both
                ' count.
                For Each de As KeyValuePair(Of String, Pribero.Devices.IDevice) In myDevices
                    Dim dev As Pribero.Devices.IDevice = de.Value
                    If dev.SerialNumber(0) = ListView1.CheckedItems(0).SubItems(1).Text Then
                        myDevice = dev
                        If LCase(ListView1.CheckedItems(0).SubItems(2).Text) = "available" Then
                            DeviceInfoToolStripMenuItem.Enabled = True
                        Else
                            SetClockToolStripMenuItem.Enabled = False
                            ConfigureChannelsToolStripMenuItem.Enabled = False
                            ConfigureEthernetToolStripMenuItem.Enabled = False
                            DigitalIODirectionToolStripMenuItem.Enabled = False
                            FileManagementToolStripMenuItem.Enabled = False
                            ' A device that is not available is unchecked here. This makes the
                            ' count test further down fail, so nothing is enabled for it.
                            ListView1.CheckedItems(0).Checked = False
                            DeviceInfoToolStripMenuItem.Enabled = False
                        End If
                        Exit For
                    End If
                Next

                ' No device matched the serial text, for example because the row outlived a
                ' disconnected device.
                If IsNothing(myDevice) Then
                    MsgBox("no device selected")
                    SetClockToolStripMenuItem.Enabled = False
                    ConfigureChannelsToolStripMenuItem.Enabled = False
                    ConfigureEthernetToolStripMenuItem.Enabled = False
                    DigitalIODirectionToolStripMenuItem.Enabled = False
                    DeviceInfoToolStripMenuItem.Enabled = False
                    FileManagementToolStripMenuItem.Enabled = False
                ElseIf ListView1.CheckedItems.Count = 1 Then
                    ' Clock, channel and file-management items need standalone support and exactly
                    ' one serial number. Because And does not short-circuit, both sides are always
                    ' evaluated.
                    If myDevice.StandaloneSupported And (myDevice.SerialNumber.Count = 1) Then
                        SetClockToolStripMenuItem.Enabled = True    ' allow set clock if stand alone supported
                        ConfigureChannelsToolStripMenuItem.Enabled = True
                        FileManagementToolStripMenuItem.Enabled = True
                        logText = "Standalone supported."
                        SaveToLogFile(logFileName, logText)
                    Else
                        SetClockToolStripMenuItem.Enabled = False
                        ConfigureChannelsToolStripMenuItem.Enabled = False
                        FileManagementToolStripMenuItem.Enabled = False
                        logText = "Standalone not supported."
                        SaveToLogFile(logFileName, logText)

                    End If

                    ' File management can be switched off here or by the connection test below,
                    ' never switched back on. It ends enabled only for a device that is
                    ' standalone, has one serial, supports Ethernet and is on a UDP connection.
                    If myDevice.EthernetSupported = True Then
                        ConfigureEthernetToolStripMenuItem.Enabled = True
                        logText = "Ethernet supported."
                        SaveToLogFile(logFileName, logText)
                    Else
                        ConfigureEthernetToolStripMenuItem.Enabled = False
                        FileManagementToolStripMenuItem.Enabled = False
                        logText = "Ethernet not supported."
                        SaveToLogFile(logFileName, logText)
                    End If

                    If TypeOf (myDevice.Connection) Is Pribero.Connections.UDPConnection Then
                    Else
                        FileManagementToolStripMenuItem.Enabled = False
                    End If

                    ' Digital IO direction is offered for any matched, available device, whatever
                    ' its capabilities.
                    DigitalIODirectionToolStripMenuItem.Enabled = True
                End If
            Else
                ' More than one selected
                SetClockToolStripMenuItem.Enabled = False
                ConfigureChannelsToolStripMenuItem.Enabled = False
                ConfigureEthernetToolStripMenuItem.Enabled = False
                DigitalIODirectionToolStripMenuItem.Enabled = False
                FileManagementToolStripMenuItem.Enabled = False
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            ' The menu is enabled both here and after the Try, so an error can never leave
            ' Configure disabled.
            ConfigureToolStripMenuItem.Enabled = True
            Dim emsg As String = ex.Message
        End Try

        ConfigureToolStripMenuItem.Enabled = True
        ' This handler never stops Timer1, but it starts it here, so opening the menu can resume
        ' polling that another handler paused.
        If bDiscoverDevicesButton = False Then Timer1.Start()

    End Sub

    ''' <summary>
    ''' Enforces the check rules. The first check may be in any group; later checks must share the
    ''' group of the first checked row. A row with status "Busy" is always refused. When the first
    ''' check lands on an Ethernet row, the recording buttons change to match its status.
    ''' </summary>
    Private Sub ListView1_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles ListView1.ItemCheck
        Dim strNull As String

        Try
            ' Mono's ListViewItem.Checked applies the asked-for state whatever NewValue ends as, so
            ' a check refused below (NewValue set back to Unchecked) is taken back once it is done.
            Dim checkedItem As ListViewItem = Me.ListView1.Items(e.Index)
            If e.NewValue = CheckState.Checked Then Me.BeginInvoke(Sub() If e.NewValue = CheckState.Unchecked Then checkedItem.Checked = False)


            ' This code will apply only for ListViews in which the Groups property is set. If Not Nothing...
            ' For event handling to work, this code has to reside in Listview1_ItemCheck instead of ListView1_ItemChecked 
            If Me.ListView1.CheckedItems.Count > 0 Then ' If at least One Item at least is checked...
                ' During ItemCheck the row being changed is not yet in CheckedItems, so this
                ' compares against rows that were already checked. If either row has no group,
                ' .Name throws, the Catch logs it, and the requested state stands.
                If Me.ListView1.CheckedItems(0).Group.Name = Me.ListView1.Items(e.Index).Group.Name Then ' C) ...and if it is a Item of the same Group as last Item checked from the user...
                    '...continue.
                Else
                    ' So here we are following B) "uncheck the Item"
                    e.NewValue = CheckState.Unchecked
                    ' Leaving here skips the Busy test below, which is harmless because the row is
                    ' already refused.
                    Exit Sub
                End If
                ' Note: D) "do nothing" means reset e.NewValue = CheckState.Unchecked
            Else
                ' And here A). Allow to check an Item from any Group because no Item is yet checked.
                ' This is done by NOT checking any precedent user Item selection as the above code does.
                If e.NewValue = CheckState.Checked Then
                    ' IndexOf must be greater than 0, so an "E" only at the first character of the
                    ' name does not mark the row as Ethernet.
                    If Me.ListView1.Items.Item(e.Index).SubItems(0).Text.IndexOf("E") > 0 Then
                        ' device is ethernet
                        If ListView1.Items.Item(e.Index).SubItems.Item(2).Text = "Recording" Then
                            ' A recording Ethernet device turns the record button into a stop
                            ' button and disables the other start button. Other statuses only
                            ' reset the text.
                            btnStartRecording.Text = "Stop Stand Alone Recording"
                            btnStartWelroVan.Enabled = False
                        Else
                            btnStartRecording.Text = "Start Stand Alone Recording"
                        End If

                    End If
                End If
            End If
            ' So far, so good. Now we assure the new check state can be accepted by testing whether...
            If Me.ListView1.Items.Count > 0 Then
                ' A Busy row is refused even on the first check. Under Mono, the BeginInvoke above
                ' then unchecks the row once the event is done.
                If Me.ListView1.Items(e.Index).SubItems.Count > 1 Then
                    ' ... it is not..
                    If Me.ListView1.Items.Item(e.Index).SubItems.Item(2).Text = "Busy" Then
                        e.NewValue = CheckState.Unchecked ' re-assert unchecked state to user
                    End If
                End If
            Else
                strNull = "no item"
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim value As String = "no item"
        End Try

    End Sub

    Private Sub ListView1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListView1.SelectedIndexChanged
        ' This code disables Item selection so that only the check box helper remains. Otherwise the highlight bar would indicate a selection when the user checks a given Item.
        Me.ListView1.SelectedItems.Clear()
    End Sub

    ''' <summary>
    ''' Needs exactly one checked row and a myDevice resolved by the Configure menu. Polling stays
    ''' stopped for as long as the modal dialog is open.
    ''' </summary>
    Private Sub ConfigureChannelsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles ConfigureChannelsToolStripMenuItem.Click

        Try
            If ListView1.CheckedItems.Count > 1 Then
                MsgBox("Select only 1 device to configure")
                Exit Sub
            ElseIf ListView1.CheckedItems.Count = 0 Then
                Exit Sub
            Else
                If IsNothing(myDevice) Then
                    Exit Sub
                End If

                Timer1.Stop()


                ' Model DI-2160 gets the event-recorder dialog, and every other model gets the
                ' standalone setup dialog.
                If (myDevice.ModelNumber = "DI-2160") Then
                    frmEventRecorderSetup.Device() = myDevice
                    frmEventRecorderSetup.ShowDialog()
                    frmEventRecorderSetup.Device() = Nothing
                    ' The form's Device is cleared and the default form instance is disposed. VB
                    ' then creates a new default instance on the next access, so each opening
                    ' starts with fresh state.
                    frmEventRecorderSetup.Dispose()
                    If bDiscoverDevicesButton = False Then Timer1.Start()
                Else
                    frmStandaloneSetup.Device() = myDevice
                    frmStandaloneSetup.ShowDialog()
                    frmStandaloneSetup.Device() = Nothing
                    frmStandaloneSetup.Dispose()
                    If bDiscoverDevicesButton = False Then Timer1.Start()
                End If
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim emsg As String = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' No selection check is made and Timer1 keeps running. The device is whatever myDevice the
    ''' last menu opening resolved, which the Configure menu gates by enabling this item.
    ''' </summary>
    Private Sub SetClockToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles SetClockToolStripMenuItem.Click

        frmSetClock.Device() = myDevice
        frmSetClock.ShowDialog()

    End Sub

    ''' <summary>
    ''' Runs each time the Help menu opens. Manual and data-folder items are enabled when at least
    ''' one row is checked. Device info is enabled only for exactly one checked row whose device is
    ''' available. This handler also updates myDevice.
    ''' </summary>
    Private Sub HelpToolStripMenuItem_DropDownOpening(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles HelpToolStripMenuItem.DropDownOpening

        Try
            logText = "HelpToolStripMenuItem_DropDownOpening"
            SaveToLogFile(logFileName, logText)
            If ListView1.CheckedItems.Count < 1 Then
                OpenHardwareManualToolStripMenuItem.Enabled = False
                OpenDataFileLocationToolStripMenuItem.Enabled = False
                DeviceInfoToolStripMenuItem.Enabled = False
            ElseIf ListView1.CheckedItems.Count = 1 Then
                OpenHardwareManualToolStripMenuItem.Enabled = True
                OpenDataFileLocationToolStripMenuItem.Enabled = True

                ' The lookup works like the one in the Configure handler. If no device matches,
                ' the Device info item keeps its earlier enabled state.
                For Each de As KeyValuePair(Of String, Pribero.Devices.IDevice) In myDevices
                    Dim dev As Pribero.Devices.IDevice = de.Value
                    If dev.SerialNumber(0) = ListView1.CheckedItems(0).SubItems(1).Text Then
                        myDevice = dev
                        If LCase(ListView1.CheckedItems(0).SubItems(2).Text) = "available" Then
                            DeviceInfoToolStripMenuItem.Enabled = True
                        Else
                            DeviceInfoToolStripMenuItem.Enabled = False
                            ' Returning here also skips the line below that hides the debugging
                            ' item.
                            Exit Sub
                        End If
                        Exit For
                    End If
                Next

            Else
                OpenHardwareManualToolStripMenuItem.Enabled = True
                OpenDataFileLocationToolStripMenuItem.Enabled = True
                DeviceInfoToolStripMenuItem.Enabled = False
            End If

            ' The debugging item is hidden on every path that reaches this line.
            EnableDebuggingToolStripMenuItem.Visible = False
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim emsg As String = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Uses the current myDevice with no checks of its own, and Timer1 is not stopped while the
    ''' dialog is open.
    ''' </summary>
    Private Sub DigitalIODirectionToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles DigitalIODirectionToolStripMenuItem.Click

        frmDigitalDirection.Device = myDevice
        frmDigitalDirection.ShowDialog()

    End Sub

    ''' <summary>
    ''' The Configure menu enables this only for a UDP device that supports standalone and Ethernet.
    ''' The dialog then gets the current myDevice.
    ''' </summary>
    Private Sub FileManagementToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles FileManagementToolStripMenuItem.Click
        frmFileManagement.Device = myDevice
        frmFileManagement.ShowDialog()

    End Sub

    ''' <summary>
    ''' Starts a fresh log. It deletes any old file, turns logging on, writes the version and OS
    ''' lines, then waits for a running timer tick to finish before it resets the discover counter
    ''' and updates the status.
    ''' </summary>
    Private Sub CreateLogFileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles CreateLogFileToolStripMenuItem.Click

        Try
            ' The name has no folder, so the file is made in the process's current working
            ' directory.
            Dim filename As String = "Dashboard.log"
            logFileName = filename
            If (File.Exists(filename)) Then
                File.Delete(filename)
            End If

            ' The flag is set before the first SaveToLogFile call, so the header lines go into the
            ' new file.
            createLogFileFlag = True        ' used by   SaveToLogFile

            ' The counter is -1 while the header is written and any tick finishes. It is set to 0
            ' only after inTimer drops.
            logFileDiscoverCount = -1
            logText = "Version: " & Application.ProductVersion
            SaveToLogFile(logFileName, logText)
            logText = "Windows Version: " & Environment.OSVersion.VersionString
            SaveToLogFile(logFileName, logText)

            If Environment.Is64BitOperatingSystem Then
                logText = "64-bit OS."
            Else
                logText = "32-bit OS."
            End If
            SaveToLogFile(logFileName, logText)

            ' wait for timer to finish
            While inTimer = 1
                Application.DoEvents()
                Thread.Sleep(50)
            End While
            ' From here the next tick starts with a zero counter, and UpdateStatus refreshes the
            ' display.
            logFileDiscoverCount = 0
            UpdateStatus()

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim emsg As String = ex.Message
        End Try

    End Sub


    ''' <summary>
    ''' Sets the description of the single checked device to its first serial number, then reads it
    ''' back to confirm. It opens a connection only if none is open, and closes only a connection it
    ''' opened itself.
    ''' </summary>
    Private Sub ChangeDescriptionToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles ChangeDescriptionToolStripMenuItem.Click
        Dim command As String = ""
        Dim result As String = ""
        ' True means the connection was already open on entry, so the code must leave it open.
        Dim connectFlag As Boolean = False
        Dim numRetries As Integer = 32      'arbitrary number >10

        Try
            If ListView1.CheckedItems.Count > 1 Then
                MsgBox("Select only 1 device to configure")
                Exit Sub
            ElseIf ListView1.CheckedItems.Count = 0 Then
                Exit Sub
            Else
                If IsNothing(myDevice) Then
                    Exit Sub
                End If
                ' The connection is opened through the USB or UDP type. Any other connection type
                ' relies on the general Connect call further down.
                If TypeOf (myDevice.Connection) Is Pribero.Connections.LibUSBConnection Then
                    If Not DirectCast(myDevice.Connection, Pribero.Connections.LibUSBConnection).IsConnected Then
                        DirectCast(myDevice.Connection, Pribero.Connections.LibUSBConnection).Connect()
                    Else
                        connectFlag = True
                    End If
                ElseIf TypeOf (myDevice.Connection) Is Pribero.Connections.UDPConnection Then
                    If Not DirectCast(myDevice.Connection, Pribero.Connections.UDPConnection).IsConnected Then
                        DirectCast(myDevice.Connection, Pribero.Connections.UDPConnection).Connect()
                    Else
                        connectFlag = True
                    End If
                End If

                If IsNothing(myDevice) Then
                    Exit Sub
                End If

                Timer1.Stop()

                myDevice.Connection.Connect()

                ' change description 
                command = "info 5 " & myDevice.SerialNumber.Item(0)
                ' The serial number sent is the device's first serial number, the same value the
                ' reply is later checked against.
                result = myDevice.SendCommandWithEcho(command, 0, 200)

                ' A pause of 100 ms separates the write from the read-back query.
                System.Threading.Thread.Sleep(100)

                ' verify change description
                command = "info 5"
                result = myDevice.SendCommandWithEcho(command, 0, 200)


                ' The first 8 characters of the reply are compared with the serial number. A reply
                ' shorter than 8 characters throws, and the Catch logs it, closes a connection
                ' opened here and restarts polling.
                If result.Substring(0, 8) = myDevice.SerialNumber.Item(0) Then
                    MsgBox("Device description changed to: " & result)
                Else
                    MsgBox("Change device description failed")
                End If


                ' Only a connection this handler opened (connectFlag False) is closed. One that
                ' was already open stays open for its owner.
                If TypeOf (myDevice.Connection) Is Pribero.Connections.LibUSBConnection Then
                    If connectFlag Then
                    Else
                        DirectCast(myDevice.Connection, Pribero.Connections.LibUSBConnection).Disconnect()
                    End If

                ElseIf TypeOf (myDevice.Connection) Is Pribero.Connections.UDPConnection Then
                    If connectFlag Then
                    Else
                        DirectCast(myDevice.Connection, Pribero.Connections.UDPConnection).Disconnect()
                    End If
                End If

                If bDiscoverDevicesButton = False Then Timer1.Start()
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            ' The error path follows the same rule: it closes only a connection opened here.
            ' Polling is restarted even though the handler stopped partway through.
            If Not connectFlag AndAlso Not IsNothing(myDevice) Then
                Try
                    myDevice.Connection.Disconnect()
                Catch ex2 As Exception
                    logText = "Error: " & ex2.Message
                    SaveToLogFile(logFileName, logText)
                End Try
            End If
            If bDiscoverDevicesButton = False Then Timer1.Start()

        End Try

    End Sub

    ''' <summary>
    ''' Val reads the leading numeric part of the text, so "12.5abc" gives 12.5 and an empty box
    ''' gives 0. The number is rounded through RoundValue and shown in Label1.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim num1 As Double = 0
        Dim num2 As Double = 0

        num1 = Val(TextBox1.Text)
        num2 = RoundValue(num1, 16)
        Label1.Text = num2.ToString

    End Sub

    ''' <summary>
    ''' Uses the same gating as channel configuration: exactly one checked row and a resolved
    ''' myDevice. Polling stays paused while the dialog is open. The form is not disposed, so its
    ''' default instance keeps its state.
    ''' </summary>
    Private Sub SendDataToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SendDataToolStripMenuItem.Click

        If ListView1.CheckedItems.Count > 1 Then
            MsgBox("Select only 1 device")
            Exit Sub
        ElseIf ListView1.CheckedItems.Count = 0 Then
            Exit Sub
        Else
            If IsNothing(myDevice) Then
                Exit Sub
            End If


            Timer1.Stop()

            frmSendData.Device = myDevice
            frmSendData.ShowDialog()
            If bDiscoverDevicesButton = False Then Timer1.Start()

        End If

    End Sub

    ''' <summary>
    ''' Sends the reset command to myDevice and always tries to disconnect afterwards, in a separate
    ''' Try. It does so even when the connection was open before this handler ran. Timer1 is not
    ''' stopped.
    ''' </summary>
    Private Sub RestoreDefaultConfigurationToolStripMenuItem_Click(sender As Object, e As EventArgs) _
        Handles RestoreDefaultConfigurationToolStripMenuItem.Click

        Try
            Dim cmd As String = "eeinit WELROVAN"
            Dim response As String = ""


            myDevice.Connection.Connect()
            ' If the connection cannot be opened, Exit Try skips the command. The Disconnect block
            ' below still runs.
            If myDevice.Connection.IsConnected = False Then
                MsgBox("WelroVan Dashboard is not able to communicate with the selected device.  Confirm device is not being used by another application.")
                Exit Try
            End If

            ' The user is only told about a reply containing "timeout". Any other reply is taken
            ' as success, with no message.
            response = myDevice.SendCommandWithEcho(cmd, 1, 200)

            ' reset device to use default config on power up
            If response.Contains("timeout") Then
                MsgBox("Restoring default configuration failed.  Please verify firmware revision is 1.26 or later.")
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try

        ' Disconnecting has its own Try so that a failure here is logged separately. If myDevice
        ' is Nothing, both this block and the one above throw and log.
        Try
            myDevice.Connection.Disconnect()
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try


    End Sub

End Class
