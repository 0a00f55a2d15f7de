' Refreshes the device list view from a fresh discovery pass, stopping Timer1 for the duration and
' restarting it afterwards unless bDiscoverDevicesButton is set. Each discovered device is stored
' in myDevices under each of its serial numbers. It is then written into the shared form-level
' myUpdateListViewItem and placed in a list view group, and it either becomes a new row or updates
' the status and colour of the existing row with the same name. Rows whose name matches no
' device's first serial are then removed, and a "No devices found." placeholder stands in for an
' empty list. Detailed logging happens only while logFileDiscoverCount is 0, and the Start button
' follows the status of the first checked row, or of the first row when none is checked.
Imports System.Collections.Concurrent

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Function UpdateStatus() As Integer
        Dim logText As String
        Try
            Timer1.Stop()
            ' The blank entry written first separates this pass from the previous one in the log.
            If (logFileDiscoverCount = 0) Then
                logText = " "
                SaveToLogFile(logFileName, logText)
                logText = "Start UpdateStatus"
                SaveToLogFile(logFileName, logText)
            End If

#Region "Discover new devices"
            'Check to see if there's any new or dropped devices.
            Dim FoundDevices As New List(Of Pribero.Devices.IDevice)
            FoundDevices.Clear()

            If debugLevel And 0 Then
                MsgBox("DiscoverAll")
            End If
            If (logFileDiscoverCount = 0) Then
                logText = "DiscoverAll"
                SaveToLogFile(logFileName, logText)
            End If
            FoundDevices.AddRange(myDiscovery.DiscoverAll().ToList())
            If (logFileDiscoverCount = 0) Then
                logText = "DiscoverAll found " & FoundDevices.Count & " device(s)."
                SaveToLogFile(logFileName, logText)
            End If

            ' myDevices is rebuilt from scratch on every pass, so it only ever holds what this
            ' DiscoverAll call returned.
            myDevices.Clear()
            Dim duplicated As New ConcurrentBag(Of Pribero.Devices.IDevice)
            For Each dev In FoundDevices
                ' SerialNumber is a collection, and a device is added once for each serial it
                ' reports. Any exception from Add, such as a key already present, is swallowed, so
                ' if Add rejects a repeated key the first device holding that serial keeps the
                ' entry.
                For Each str As String In dev.SerialNumber
                    Try
                        myDevices.Add(str, dev)
                    Catch ex As Exception
                    End Try
                Next
            Next

            Dim tempKV As KeyValuePair(Of String, Pribero.Devices.IDevice)
            For Each tempKV In myDevices
                duplicated.Add(tempKV.Value)
            Next

            Dim tempDevice As Pribero.Devices.IDevice
            For t = 1 To duplicated.Count
                duplicated.TryPeek(tempDevice)

            Next

#End Region
            bSkipCDCDetect = True
            'GetCDCDevices also checks for USB CDC Mode operation.
            If Not bSkipCDCDetect Then
                If (debugLevel And 0) Then
                    MsgBox("GetCDCDevices")
                End If
                If (logFileDiscoverCount = 0) Then
                    logText = "GetCDCDevices"
                    SaveToLogFile(logFileName, logText)
                End If
                GetCDCDevices(CDCDevices)
                If (logFileDiscoverCount = 0) Then
                    logText = "GetCDCDevices found " & CDCDevices.Count & " device(s)."
                    SaveToLogFile(logFileName, logText)
                End If
                For Each UsbDevice As LibUSBDeviceInfo In CDCDevices
                    logText = "The " + UsbDevice.ModelName + " with serial number " + UsbDevice.SerialNumber(0) + " is in CDC mode.  Please switch the device back to LibUSB mode."
                    MsgBox(logText)
                    Me.Close()
                Next
            End If

            If (logFileDiscoverCount = 0) Then
                Module1.logText = "Total Devices Found: " + myDevices.Count.ToString
                SaveToLogFile(logFileName, Module1.logText)
            End If

            If (debugLevel And 0) Then
                MsgBox("Devices Found: " + myDevices.Count.ToString)
            End If

            ' With nothing discovered, the list ends with exactly one placeholder row: an existing
            ' lone placeholder is left alone, and anything else is cleared, groups included. Exit
            ' Function skips the end-of-pass counter update, so logFileDiscoverCount stays as it
            ' was and the next pass logs with the same detail.
            If myDevices.Count = 0 Then
                ListView1.CheckBoxes = False
                If ListView1.Items.Count = 0 Then
                    ListView1.Items.Add("No devices found.")
                Else
                    If ((ListView1.Items.Count = 1) And (ListView1.Items(0).Text = "No devices found.")) Then
                    Else
                        ListView1.Items.Clear()
                        ListView1.Groups.Clear()
                        ListView1.Items.Add("No devices found.")
                    End If
                End If
                If Not bDiscoverDevicesButton Then
                    Timer1.Start()
                End If
                Exit Function
            Else
                ' The placeholder is only looked for as the first row, where the empty branch
                ' above always puts it.
                ListView1.CheckBoxes = True
                Try
                    If ListView1.Items.Count > 0 Then
                        If (ListView1.Items.Item(0).Text = "No devices found.") Then
                            ListView1.Items.Clear()
                            ListView1.Groups.Clear()
                        End If
                    End If
                Catch ex As Exception
                    Module1.logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                    SaveToLogFile(logFileName, Module1.logText)
                End Try
            End If

            If (debugLevel And 0) Then
                MsgBox("Update each device")
            End If
            If (logFileDiscoverCount = 0) Then
                Module1.logText = "Update each device"
                SaveToLogFile(logFileName, Module1.logText)
            End If

            ' Rows added by text alone, like the placeholder, have an empty Name. After each
            ' removal the For leaves with Exit For, because the indexes shift, and the While
            ' rescans. bRemove turns False as soon as a named row is seen, so the rescans continue
            ' only while unnamed rows lead the list.
            Dim bRemove As Boolean = True
            While bRemove = True
                If ListView1.Items.Count > 0 Then
                    For x = 0 To ListView1.Items.Count - 1
                        If ListView1.Items.Item(x).Name = "" Then
                            ListView1.Items.Item(x).Remove()
                            Exit For
                        Else
                            bRemove = False
                        End If
                    Next
                Else
                    bRemove = False
                End If
            End While

            ' A device stored under several serials is visited once per key, but every visit uses
            ' SerialNumber(0), so later visits find the row made by the first one and only update
            ' it.
            For Each mydevice As KeyValuePair(Of String, Pribero.Devices.IDevice) In myDevices
                Dim dev As Pribero.Devices.IDevice = mydevice.Value

                If (logFileDiscoverCount = 0) Then
                    Module1.logText = dev.SerialNumber(0)
                    SaveToLogFile(logFileName, Module1.logText)
                End If

                Try
                    bUpdateSkip = False
                    mySerialNumber = dev.SerialNumber(0)
                    ' myUpdateListViewItem is a form-level item reused across devices. Its Name,
                    ' the first serial, is the key that the Items.Item(name) lookups below depend
                    ' on.
                    myUpdateListViewItem.Name = mySerialNumber

                    ' Unsupported models jump to the label just before the Catch. This skips all
                    ' row work but still reaches the disconnect step after the Try.
                    If SUPPORTED_DEVICES.Contains(dev.Connection.Model) Then
                        'Process device.
                    Else
                        GoTo NextDevice
                    End If

                    If (logFileDiscoverCount = 0) Then
                        Module1.logText = "Model# " + dev.ModelNumber
                        SaveToLogFile(logFileName, Module1.logText)
                    End If

                    ' Column layout used throughout: Text is the model, SubItems(1) the serial,
                    ' (2) the status text, (3) the family, (4) the serial or IP address, and (5)
                    ' the port number.
                    myUpdateListViewItem.Text = dev.ModelNumber
                    'Next line is the fix for MOXA UPort 1130 USB to serial converter with Android.
                    'Serial Number gets set to the serial number of the converter instead of the connected device.
                    'Thus all devices using that converter have the same serial number, and are treated as the same device, instead of different devices.
                    'Fix is that the myUpdateListview.item(1).text is set to this.mySerialNumber (which is the correct one for that instance of the function).
                    myUpdateListViewItem.SubItems(1).Text = mySerialNumber.ToString

                    ' For a status other than these three, myUpdateStatus and the colour keep
                    ' whatever the previous device left in these form-level fields.
                    If dev.Status = Pribero.Devices.IDevice.DeviceStatus.Available Then
                        myUpdateStatus = "Available"
                        myUpdateListViewItem.ForeColor = SystemColors.ControlText
                    ElseIf dev.Status = Pribero.Devices.IDevice.DeviceStatus.Busy Then
                        myUpdateStatus = "Busy"
                        myUpdateListViewItem.ForeColor = SystemColors.GrayText
                        myUpdateListViewItem.Checked = False
                    ElseIf dev.Status = Pribero.Devices.IDevice.DeviceStatus.Recording Then
                        myUpdateStatus = "Recording"
                        myUpdateListViewItem.ForeColor = SystemColors.GrayText
                        myUpdateListViewItem.Checked = False
                        ' The live data button is only decided here when exactly one row is
                        ' checked and that row's serial is this recording device's first serial.
                        If (ListView1.CheckedItems.Count = 1) Then
                            If (ListView1.CheckedItems.Item(0).SubItems(1).Text = dev.SerialNumber(0)) Then
                                ' Val reads only the leading number of FirmwareRev, so "130" gives
                                ' 130 and text with no leading digits gives 0. AndAlso skips the
                                ' cast when the connection is not a UDP one.
                                If (TypeOf dev.Connection Is Pribero.Connections.UDPConnection) AndAlso (CType(dev.Connection, Pribero.Connections.UDPConnection).UDPKey <> 0) AndAlso (Val(dev.FirmwareRev) > 127) Then
                                    btnViewLiveData.Enabled = False
                                Else
                                    btnViewLiveData.Enabled = True
                                End If
                            End If
                        End If
                    Else
                    End If

                    If (logFileDiscoverCount = 0) Then
                        Module1.logText = "Status: " + myUpdateStatus
                        SaveToLogFile(logFileName, Module1.logText)
                    End If
                    myUpdateListViewItem.SubItems(2).Text = myUpdateStatus


                    ' The connection type decides how family, group name and group label are
                    ' found. PID is hex text that gets the "&H" prefix for CInt, so a PID of "1A"
                    ' becomes 26. PID text that is not hex makes CInt throw, which lands in the
                    ' Catch below and leaves this device unlisted on this pass.
                    If (TypeOf dev.Connection Is Pribero.Connections.LibUSBConnection) Then
                        Dim LibUSBDev As Pribero.Connections.LibUSBConnection
                        LibUSBDev = CType(dev.Connection, Pribero.Connections.LibUSBConnection)
                        myUpdateDeviceFamily = GetDeviceFamily(CInt("&H" + LibUSBDev.PID), LibUSBDev.ParentID)
                        myUpdateGroupName = GetGroupName(CInt("&H" + LibUSBDev.PID), LibUSBDev.ParentID)
                        myUpdateGroupLabel = GetGroupLabel(CInt("&H" + LibUSBDev.PID))
                        myUpdateListViewItem.SubItems(4).Text = mySerialNumber.ToString
                    ElseIf (TypeOf dev.Connection Is Pribero.Connections.ArduinoConnection) Then
                        Dim ArduinoDevice As Pribero.Connections.ArduinoConnection
                        ArduinoDevice = CType(dev.Connection, Pribero.Connections.ArduinoConnection)
                        myUpdateDeviceFamily = GetDeviceFamily(CInt("&H" + ArduinoDevice.PID), "")
                        myUpdateGroupName = GetGroupName(CInt("&H" + ArduinoDevice.PID), "")
                        myUpdateGroupLabel = NON_CHANNELSTRETCH_LIST_GROUP_HEADER
                        myUpdateListViewItem.SubItems(4).Text = mySerialNumber.ToString()
                        ' Substring(3) drops the first three characters of the port name, so
                        ' "COM7" is shown as "7".
                        myUpdateListViewItem.SubItems(5).Text = ArduinoDevice._SerialPort.PortName.Substring(3)
                    ElseIf (TypeOf dev.Connection Is Pribero.Connections.UsbConnection) Then
                        Dim SerialDevice As Pribero.Connections.UsbConnection
                        SerialDevice = CType(dev.Connection, Pribero.Connections.UsbConnection)
                        myUpdateDeviceFamily = GetDeviceFamily(CInt("&H" + SerialDevice.PID), "")
                        myUpdateGroupName = GetGroupName(CInt("&H" + SerialDevice.PID), "")
                        myUpdateGroupLabel = NON_CHANNELSTRETCH_LIST_GROUP_HEADER
                        myUpdateListViewItem.SubItems(4).Text = mySerialNumber.ToString()
                        myUpdateListViewItem.SubItems(5).Text = SerialDevice._SerialPort.PortName.Substring(3)
                    ElseIf (TypeOf dev.Connection Is Pribero.Connections.UDPConnection) Then
                        Dim UDPDevice As Pribero.Connections.UDPConnection
                        UDPDevice = CType(dev.Connection, Pribero.Connections.UDPConnection)
                        ' For network devices the family column is filled from GetGroupName as
                        ' well, so family and group name hold the same value; only the first IP
                        ' address is used.
                        myUpdateDeviceFamily = GetGroupName(UDPDevice.Model, UDPDevice.IPAddress(0))
                        myUpdateGroupName = GetGroupName(UDPDevice.Model, UDPDevice.IPAddress(0))
                        myUpdateGroupLabel = GetGroupLabel(UDPDevice.Model)
                        myUpdateListViewItem.SubItems(4).Text = UDPDevice.IPAddress(0)
                    ElseIf (TypeOf dev.Connection Is Pribero.Connections.TCPConnection) Then
                        Dim TCPDevice As Pribero.Connections.TCPConnection
                        TCPDevice = CType(dev.Connection, Pribero.Connections.TCPConnection)
                        myUpdateDeviceFamily = GetGroupName(TCPDevice.Model, TCPDevice.IPAddress)
                        myUpdateGroupName = GetGroupName(TCPDevice.Model, TCPDevice.IPAddress)
                        myUpdateGroupLabel = GetGroupLabel(TCPDevice.Model)
                        myUpdateListViewItem.SubItems(4).Text = TCPDevice.IPAddress
                    End If

                    If (logFileDiscoverCount = 0) Then
                        Module1.logText = "Device family: " + myUpdateDeviceFamily
                        SaveToLogFile(logFileName, Module1.logText)
                        Module1.logText = "Group name: " + myUpdateGroupName
                        SaveToLogFile(logFileName, Module1.logText)
                    End If
                    myUpdateListViewItem.SubItems(3).Text = myUpdateDeviceFamily

                    ' The group collection's Item(key) gives Nothing for a missing key, so reading
                    ' .Name or .Header throws and the Catch creates the group. UpdateTemp is only
                    ' assigned so that the If has a body.
                    Try
                        If (myUpdateGroupLabel = CHANNELSTRETCH_LIST_GROUP_HEADER) Then
                            If (ListView1.Groups.Item(myUpdateGroupName).Name = myUpdateGroupName) Then
                                UpdateTemp = ""
                            End If

                        Else
                            If (ListView1.Groups.Item(myUpdateGroupLabel).Header = myUpdateGroupLabel) Then
                                UpdateTemp = ""
                            End If
                        End If


                    Catch ex As Exception
                        ' Channel-stretch groups are keyed by group name, with the label as
                        ' header, so each group name gets its own group.
                        If (myUpdateGroupLabel = CHANNELSTRETCH_LIST_GROUP_HEADER) Then
                            ListView1.Groups.Add(New ListViewGroup(myUpdateGroupName, myUpdateGroupLabel))
                        Else
                            ' For other labels a second lookup by the label itself is tried. If
                            ' that also fails, a group is added under the fixed
                            ' NON_CHANNELSTRETCH_LIST_GROUP_HEADER key, with this label as its
                            ' header.
                            Try
                                If (ListView1.Groups.Item(myUpdateGroupLabel).Name = myUpdateGroupLabel) Then
                                    UpdateTemp = ""
                                End If
                            Catch ex2 As Exception
                                ListView1.Groups.Add(New ListViewGroup(NON_CHANNELSTRETCH_LIST_GROUP_HEADER, myUpdateGroupLabel))
                            End Try

                        End If

                    End Try

                    ' All devices carrying the non-channel-stretch label share one group, fetched
                    ' by that fixed key; the rest go to the group named by myUpdateGroupName.
                    If myUpdateGroupLabel = NON_CHANNELSTRETCH_LIST_GROUP_HEADER Then
                        myUpdateListViewItem.Group = ListView1.Groups.Item(NON_CHANNELSTRETCH_LIST_GROUP_HEADER)
                    Else
                        myUpdateListViewItem.Group = ListView1.Groups.Item(myUpdateGroupName)
                    End If

                    ' Items.Item(name) also gives Nothing for a missing key, so a device with no
                    ' row yet throws here and the Catch marks it to be added.
                    Try
                        If ListView1.Items.Count = 0 Then
                            bUpdateSkip = False
                        ElseIf ListView1.Items.Item(mySerialNumber).Name = mySerialNumber Then
                            bUpdateSkip = True
                        End If
                    Catch ex As Exception
                        bUpdateSkip = False
                    End Try

                    ' A row with the same serial text in column 1 also counts as existing, even if
                    ' its Name differs.
                    For Each item As ListViewItem In ListView1.Items
                        If item.SubItems(1).Text = myUpdateListViewItem.SubItems(1).Text Then
                            If item.SubItems(1).Text = myUpdateListViewItem.SubItems(1).Text Then
                                bUpdateSkip = True
                            End If
                        End If
                    Next

                    ' After Add the list owns the filled item, so a fresh one is made for the next
                    ' device. A new ListViewItem starts with one subitem, the text, and the five
                    ' added here give indexes 0 to 5, which the column writes above need.
                    If bUpdateSkip = False Then
                        ListView1.Items.Add(myUpdateListViewItem)
                        myUpdateListViewItem = New ListViewItem
                        myUpdateListViewItem.SubItems.Add("")
                        myUpdateListViewItem.SubItems.Add("")
                        myUpdateListViewItem.SubItems.Add("")
                        myUpdateListViewItem.SubItems.Add("")
                        myUpdateListViewItem.SubItems.Add("")
                    Else
                        ' An existing row only takes the new status text and colour; its model,
                        ' family, address and group stay as first set.
                        If ListView1.Items.Item(myUpdateListViewItem.Name).SubItems(2).Text = myUpdateListViewItem.SubItems(2).Text Then
                        Else
                            ListView1.Items.Item(myUpdateListViewItem.Name).SubItems(2).Text = myUpdateListViewItem.SubItems(2).Text
                        End If
                        If ListView1.Items.Item(myUpdateListViewItem.Name).ForeColor = myUpdateListViewItem.ForeColor Then
                        Else
                            ListView1.Items.Item(myUpdateListViewItem.Name).ForeColor = myUpdateListViewItem.ForeColor
                        End If
                    End If
Nextdevice:
                Catch ex As Exception
                    ' A failure on one device is logged and the loop moves on to the next device.
                    Module1.logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                    SaveToLogFile(logFileName, Module1.logText)
                End Try
                ' Every visited device is disconnected here, including skipped and failed ones, so
                ' no connection stays open between timer ticks.
                If dev Is Nothing Then
                    'Do nothing.
                ElseIf dev.Connection Is Nothing Then
                    'Do nothing
                ElseIf dev.Connection.IsConnected() Then
                    dev.Connection.Disconnect()
                End If
            Next
            ' Names to remove are gathered first and removed afterwards, because removing rows
            ' from Items while a For Each walks it would break the enumeration.
            DevicesToRemove.Clear()
            For Each ItemToCheck As ListViewItem In ListView1.Items
                bUpdateDeleteItem = True
                For Each Item As KeyValuePair(Of String, Pribero.Devices.IDevice) In myDevices
                    Dim dev As Pribero.Devices.IDevice = Item.Value
                    Try
                        If ItemToCheck.Name = dev.SerialNumber(0) Then
                            bUpdateDeleteItem = False
                            Exit For
                        End If
                    Catch ex As Exception
                        Module1.logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                        SaveToLogFile(logFileName, Module1.logText)
                    End Try
                Next
                If bUpdateDeleteItem Then
                    DevicesToRemove.Add(ItemToCheck.Name)
                End If
            Next

            For Each RemoveDevice As String In DevicesToRemove
                Try
                    ' Removal looks the row up by its Name key.
                    ListView1.Items.Remove(ListView1.Items.Item(RemoveDevice))
                Catch ex As Exception
                    Module1.logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
                    SaveToLogFile(logFileName, Module1.logText)
                End Try
            Next
            DevicesToRemove.Clear()

            ' If pruning emptied the list, the placeholder comes back with checkboxes off, as on
            ' the empty-discovery path.
            If ListView1.Items.Count = 0 Then
                ListView1.CheckBoxes = False
                ListView1.Items.Add("No devices found.")
            End If

            ListView1.SelectedItems.Clear()

            ' The Start button follows the status text in column 2 of the first checked row, or of
            ' the first row when nothing is checked.
            If ListView1.Items.Count > 0 Then
                If ListView1.CheckedItems.Count = 0 Then
                    If ListView1.Items.Item(0).SubItems.Item(2).Text = "Available" Then
                        btnStartWelroVan.Enabled = True
                    Else
                        btnStartWelroVan.Enabled = False
                    End If
                Else
                    If ListView1.CheckedItems.Item(0).SubItems.Item(2).Text = "Available" Then
                        btnStartWelroVan.Enabled = True
                    Else
                        btnStartWelroVan.Enabled = False
                    End If
                End If
            End If

            If Not bDiscoverDevicesButton Then
                Timer1.Start()
            End If

        Catch ex As Exception
            ' Errors are logged, and Timer1.Enabled is set the same way the normal path restarts
            ' it, so a failed pass does not stop the polling.
            Module1.logText = "Error in " + ex.TargetSite.Name + vbNewLine + ex.Message + vbNewLine + ex.StackTrace
            SaveToLogFile(logFileName, Module1.logText)
            If (bDiscoverDevicesButton) Then
                Timer1.Enabled = False
            Else
                Timer1.Enabled = True
            End If
        End Try

        ' The blank entry after the end marker closes off this pass's block in the log.
        If (logFileDiscoverCount = 0) Then
            logText = "End UpdateStatus"
            SaveToLogFile(logFileName, logText)
            logText = " "
            SaveToLogFile(logFileName, logText)
        End If
        ' After any pass that reaches here, the counter becomes 1, which turns detailed logging
        ' off. The exception is a counter of -1, which becomes 0 so that the following pass logs
        ' in detail.
        If logFileDiscoverCount = -1 Then
            logFileDiscoverCount = 0
        Else
            logFileDiscoverCount = 1
        End If
    End Function
End Class
