' The Ethernet jobs run against the device stand-in, each through the main window's own menus,
' buttons and dialogs, as a user starts them.
Public Class EthernetTests
    Inherits ProgramTest

    ''' <summary>
    ''' The main window with the stand-in's row listed and checked, so the menus pick its device.
    ''' </summary>
    Private Shared Function ListedAndChecked(serial As String) As Form1
        Dim main As Form1 = StartMainWindow()
        ' Discovery fills ListView1 through the window's timer and posted passes, so the row keyed
        ' by the serial only appears after PumpUntil has run messages for a while; if it never
        ' appears within the default 10 s, the test fails here.
        Assert.True(PumpUntil(Function() main.ListView1.Items.ContainsKey(serial)))
        ' The menus read the checked row to pick their device. The caller owns the returned window
        ' and must Close it.
        main.ListView1.Items(serial).Checked = True
        Return main
    End Function

    ''' <summary>
    ''' Opens the Configure menu (which picks myDevice), then runs the item; a dialog it opens is
    ''' handled by the WhenShown set up before.
    ''' </summary>
    Private Shared Sub ConfigureMenu(main As Form1, item As ToolStripMenuItem)
        ' Showing the drop-down runs its opening handler, which picks myDevice from the checked
        ' row and sets which items are enabled. Hiding it again leaves that state in place for the
        ' click.
        main.ConfigureToolStripMenuItem.ShowDropDown()
        main.ConfigureToolStripMenuItem.HideDropDown()
        ' If the item opens a modal dialog, this call returns only after the dialog closes. That
        ' is why the WhenShown timer must be armed before calling.
        item.PerformClick()
    End Sub

    ''' <summary>
    ''' Notes the text of each message box shown while the owner form is open and closes it.
    ''' </summary>
    Private Shared Sub CloseMessageBoxes(owner As Form, texts As List(Of String))
        ' A Forms timer ticks on the UI thread, so it keeps polling every 100 ms even while a
        ' modal message box runs its own message loop.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                ' Once the owner is hidden, this timer is disposed. Each call creates its own
                ' timer, so several can poll at once.
                If Not owner.Visible Then timer.Dispose()
                ' Message boxes are found by their form type name, and only a visible one is
                ' taken.
                Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(b) b.Visible AndAlso b.GetType().Name = "MessageBoxForm")
                If box IsNot Nothing Then
                    ' Field reads the private text by reflection. Texts are kept in the order the
                    ' boxes appeared, and the tests compare them as exact arrays.
                    texts.Add(Field(Of String)(box, "msgbox_text"))
                    ' Closing the box lets the program's call that showed it return, so the
                    ' handler that raised it can go on.
                    box.Close()
                End If
            End Sub
        timer.Start()
    End Sub

    <Fact>
    Public Sub DiscoveryListsTheStandInAsItsModelAndDropsTheRowWhenItStops()
        Dim main As Form1 = StartMainWindow()
        Try
            Using sim As New DeviceStandIn("4208", "0000B002")
                Assert.True(PumpUntil(Function() main.ListView1.Items.ContainsKey("0000B002")))
                Dim row As ListViewItem = main.ListView1.Items("0000B002")
                ' Only the first five sub-items of the row are compared, in their column order.
                Assert.Equal({"DI-4208E", "0000B002", "Available", "4x08E\\10.77.0.0", "10.77.0.2"},
                             row.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Take(5).Select(Function(s) s.Text))
            End Using
            ' With its only device gone, later discovery passes drop the row and leave a single
            ' placeholder row, read at index 0.
            Assert.True(PumpUntil(Function() main.ListView1.Items(0).Text = "No devices found."))
        Finally
            main.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ConfigureMenuIsDisabledWithNoDeviceAndEnabledForTheStandIn()
        Dim main As Form1 = StartMainWindow()
        Try
            ' Waiting for any row, even the placeholder, makes sure a discovery pass has run
            ' before the menu's state is read.
            Assert.True(PumpUntil(Function() main.ListView1.Items.Count > 0))
            main.ConfigureToolStripMenuItem.ShowDropDown()
            Assert.False(main.SetClockToolStripMenuItem.Enabled)
            Assert.False(main.ConfigureEthernetToolStripMenuItem.Enabled)
            main.ConfigureToolStripMenuItem.HideDropDown()
        Finally
            main.Close()
        End Try
        Using sim As New DeviceStandIn()
            main = ListedAndChecked("0000A001")
            Try
                main.ConfigureToolStripMenuItem.ShowDropDown()
                ' Opening the drop-down set the shared myDevice; its first serial must be the
                ' checked row's.
                Assert.Equal("0000A001", myDevice.SerialNumber(0))
                Assert.True(main.SetClockToolStripMenuItem.Enabled)
                Assert.True(main.ConfigureChannelsToolStripMenuItem.Enabled)
                Assert.True(main.FileManagementToolStripMenuItem.Enabled)
                Assert.True(main.ConfigureEthernetToolStripMenuItem.Enabled)
                main.ConfigureToolStripMenuItem.HideDropDown()
            Finally
                main.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub StandAloneRecordingStartsAndStopsAndTheRowFollows()
        Using sim As New DeviceStandIn()
            Dim main As Form1 = ListedAndChecked("0000A001")
            Try
                ' Column 2 holds the status. The lambda rereads it on each call, because discovery
                ' passes rewrite the row.
                Dim status As Func(Of String) = Function() main.ListView1.Items("0000A001").SubItems(2).Text
                ' The caption changes as soon as the button is clicked. The status column follows
                ' only after a discovery pass reads the device, hence PumpUntil.
                main.btnStartRecording.PerformClick()
                Assert.Equal("Stop Stand Alone Recording", main.btnStartRecording.Text)
                Assert.True(PumpUntil(Function() status() = "Recording"))
                main.btnStartRecording.PerformClick()
                Assert.True(PumpUntil(Function() status() = "Available"))
                ' A device that no longer answers leaves the caption as it was and says so.
                Dim shown As New List(Of String)
                ' Armed before the click, because the modal box would otherwise block the click
                ' from returning.
                CloseMessageBoxes(main, shown)
                sim.Dispose()
                main.btnStartRecording.PerformClick()
                Assert.Equal("Start Stand Alone Recording", main.btnStartRecording.Text)
                Assert.Equal({"WelroVan Dashboard is not able to communicate with the selected device.  Confirm device is not being used by another application."}, shown)
            Finally
                main.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SetClockShowsTheDeviceClockAndWritesThePcTime()
        Using sim As New DeviceStandIn()
            Dim main As Form1 = ListedAndChecked("0000A001")
            Try
                main.ConfigureToolStripMenuItem.ShowDropDown()
                main.ConfigureToolStripMenuItem.HideDropDown()
                myDevice.Connection.Connect()
                ' Writing a 2020 date first lets the year shown in the dialog prove it read the
                ' device's clock rather than the PC's.
                myDevice.SendCommandWithEcho("ymd 2020/01/02", 10, 500)
                ' Disconnecting leaves the connection closed again before the dialog opens.
                myDevice.Connection.Disconnect()
                Dim shown As String = ""
                ' The action reads the label, writes the PC time with Set Clock, then cancels.
                ' Cancelling closes the modal dialog so PerformClick below returns.
                WhenShown(Of frmSetClock)(
                    Sub(f)
                        shown = f.lblDate.Text
                        f.btnSetClock.PerformClick()
                        f.btnCancel.PerformClick()
                    End Sub)
                main.SetClockToolStripMenuItem.PerformClick()
                Assert.Equal(2020, Date.Parse(shown).Year)
                myDevice.Connection.Connect()
                ' The bare query must start with today's UTC date in yyyy/MM/dd form. The
                ' invariant culture keeps the separators as slashes.
                Assert.StartsWith(Date.UtcNow.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture),
                                  myDevice.SendCommandWithEcho("ymd", 10, 500))
                myDevice.Connection.Disconnect()
            Finally
                main.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AssignIpAddressReadsWritesStaticAndDhcpAndRefusesAMalformedAddress()
        Using sim As New DeviceStandIn()
            Dim main As Form1 = ListedAndChecked("0000A001")
            Try
                Dim read As String = ""
                Dim refused As New List(Of String)
                ' One opening of the dialog runs three steps: read the current values, offer a
                ' malformed address, then offer a valid address and gateway.
                WhenShown(Of frmNetworkConfiguration)(
                    Sub(f)
                        read = f.txtIPAddress.Text & " " & f.txtNetmask.Text & " " & f.txtGateway.Text
                        f.txtIPAddress.Text = "10.77.0.x"
                        ' Armed on the dialog itself, so this polling ends when the dialog is
                        ' hidden.
                        CloseMessageBoxes(f, refused)
                        f.btnOK.PerformClick()
                        f.txtIPAddress.Text = "10.77.0.2"
                        f.txtGateway.Text = "10.77.0.254"
                        f.btnOK.PerformClick()
                        f.Close()       ' in case a refused value left it open
                    End Sub)
                ConfigureMenu(main, main.AssignIPAddressToolStripMenuItem)
                Assert.Equal("10.77.0.2 255.255.255.0 0.0.0.0", read)
                ' Exactly one refusal means the valid values that followed raised no box.
                Assert.Equal({"invalid ip address"}, refused)
                ' The second opening reads back the gateway written above, which shows the first
                ' OK reached the device. It then switches to DHCP.
                WhenShown(Of frmNetworkConfiguration)(
                    Sub(f)
                        read = f.txtGateway.Text
                        f.rbDHCP.Checked = True
                        f.btnOK.PerformClick()
                    End Sub)
                ConfigureMenu(main, main.AssignIPAddressToolStripMenuItem)
                Assert.Equal("10.77.0.254", read)
                WhenShown(Of frmNetworkConfiguration)(
                    Sub(f)
                        ' The third opening must show DHCP selected with the address box still
                        ' filled. Cancel then closes it without writing.
                        read = f.rbDHCP.Checked & " " & f.txtIPAddress.Text
                        f.btnCancel.PerformClick()
                    End Sub)
                ConfigureMenu(main, main.AssignIPAddressToolStripMenuItem)
                Assert.Equal("True 10.77.0.2", read)
            Finally
                main.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DeviceInfoShowsModelSerialRevisionsCalibrationDateAndUnlockCode()
        Using sim As New DeviceStandIn()
            Dim main As Form1 = ListedAndChecked("0000A001")
            Try
                Dim shown As String = ""
                WhenShown(Of frmDeviceInfo)(
                    Sub(f)
                        ' The calibration date is parsed and reformatted, so the comparison does
                        ' not depend on the label's date format.
                        shown = String.Join(" ", f.lblModelNumber.Text, f.lblSerialNumber.Text, f.lblHardwareRev.Text,
                                            f.lblFirmwareRev.Text, Date.Parse(f.lblCalDate.Text).ToString("yyyy-MM-dd"), f.lblUnlockCode.Text)
                        f.btnOK.PerformClick()
                    End Sub)
                ' The Configure menu was looked at first (its port command is on record); the next
                ' discovery pass lists a new device object, on which Device Info opens a new socket.
                main.ConfigureToolStripMenuItem.ShowDropDown()
                main.ConfigureToolStripMenuItem.HideDropDown()
                ' This waits until a discovery pass has put a new object under the serial in
                ' myDevices, so it differs from the myDevice the menu picked.
                Assert.True(PumpUntil(Function() myDevices("0000A001") IsNot myDevice))
                ' Help is opened and closed the same way, so its opening handler runs before
                ' Device Info is clicked.
                main.HelpToolStripMenuItem.ShowDropDown()
                main.HelpToolStripMenuItem.HideDropDown()
                main.DeviceInfoMenuItem.PerformClick()
                Assert.Equal("DI-4108E 0000A001 50 1.39 2023-06-01 0000000000000000", shown)
            Finally
                main.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CreateLogFileWritesDashboardLogWithOneDiscoveryPass()
        Using sim As New DeviceStandIn()
            Dim main As Form1 = ListedAndChecked("0000A001")
            Try
                ' The passes the timer queued before the click are run first (each restarts the
                ' timer), so none runs inside the menu's own pass.
                Dim timer1 As Timers.Timer = Field(Of Timers.Timer)(main, "Timer1")
                ' Each round stops the timer and pumps for 600 ms, letting queued passes run. A
                ' pass restarts the timer, so the loop repeats until a round ends with it still
                ' stopped.
                Do
                    timer1.Stop()
                    PumpUntil(Function() False, 600)
                Loop While timer1.Enabled
                ' With no pass pending, only the pass that the click itself causes can be logged.
                main.CreateLogFileToolStripMenuItem.PerformClick()
                Dim log As String = File.ReadAllText("Dashboard.log")
                Assert.Contains("Version: ", log)
                ' Splitting on both CRLF and LF counts lines whatever their ending. Exactly one
                ' line may end with the start marker of a pass.
                Assert.Single(log.Split({vbCrLf, vbLf}, StringSplitOptions.None).Where(Function(l) l.EndsWith("Start UpdateStatus")))
                Assert.Contains("Model# DI-4108E", log)
            Finally
                ' The click sets this shared flag. It is cleared so the next test starts with it
                ' off.
                createLogFileFlag = False
                main.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SendCommandShowsTheReplyAndRestoreDefaultConfigurationResetsTheHeader()
        Using sim As New DeviceStandIn()
            Dim main As Form1 = ListedAndChecked("0000A001")
            Try
                ' As the sendcommand and defaultheader switches show them.
                main.SendDataToolStripMenuItem.Visible = True
                main.SendDataToolStripMenuItem.Enabled = True
                main.RestoreDefaultConfigurationToolStripMenuItem.Visible = True
                main.RestoreDefaultConfigurationToolStripMenuItem.Enabled = True
                Dim replies As New List(Of String)
                ' Each call arms the dialog handler, opens Send Data through the Configure menu
                ' and adds one reply, with carriage returns trimmed.
                Dim send As Action(Of String) =
                    Sub(command)
                        WhenShown(Of frmSendData)(
                            Sub(f)
                                f.txtCommand.Text = command
                                f.btnSend.PerformClick()
                                replies.Add(f.txtReply.Text.Trim(ControlChars.Cr))
                                f.btnClose.PerformClick()
                            End Sub)
                        ConfigureMenu(main, main.SendDataToolStripMenuItem)
                    End Sub
                send("ud_cfgwr 0 5")
                send("ud_cfgrd 0")
                Dim failed As New List(Of String)
                ' Any box raised while restoring would land in failed, which must stay empty.
                CloseMessageBoxes(main, failed)
                ConfigureMenu(main, main.RestoreDefaultConfigurationToolStripMenuItem)
                send("ud_cfgrd 0")
                ' The write and the read both give 5. After the restore, the same read gives 8, so
                ' the restore rewrote that value.
                Assert.Equal({"5", "5", "8"}, replies)
                Assert.Empty(failed)
            Finally
                main.Close()
            End Try
        End Using
    End Sub
End Class
