' The main window's own jobs: launching, live view, data folder, expert mode, unlock,
' about, the list's check rules, the switches and closing, each through Form1's handlers.

Public Class MainWindowTests
    Inherits ProgramTest

    <Fact>
    Public Sub StartWelroVanFindsNoDriverHereSaysSoAndGivesTheButtonBack()
        Using device As New DeviceStandIn(), shown As New Messages()
            Dim main As Form1 = StartMainWindow()
            Try
                Assert.True(PumpUntil(Function() main.ListView1.Items.ContainsKey("0000A001") AndAlso main.btnStartWelroVan.Enabled))
                ' As a ChannelStretch group (the hidden box is checked at start) no driver DLL is
                ' found and nothing is said; the rows are unchecked and the button comes back.
                main.btnStartWelroVan.PerformClick()
                Assert.Empty(shown.Texts)
                Assert.Empty(main.ListView1.CheckedItems)
                Assert.True(main.btnStartWelroVan.Enabled)
                ' Device by device, the program says the device can't run the software.
                main.chkRunSynced.Checked = False
                main.btnStartWelroVan.PerformClick()
                Assert.Single(shown.Texts)
                Assert.StartsWith("This device does not support WelroVan.", shown.Texts(0))
                Assert.True(main.btnStartWelroVan.Enabled)
            Finally
                main.Close()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub LaunchFolderAndCommandLinesComeFromTheCheckedRows()
        Dim models As String = Path.Combine(Path.GetDirectoryName(WindowsApplication1.My.MyProject.Application.Info.DirectoryPath), "4x08E")
        Using a As New DeviceStandIn(), b As New DeviceStandIn("4208", "0000B002", address:="10.77.0.3")
            Dim main As Form1 = StartMainWindow()
            Try
                Dim rows As ListView.ListViewItemCollection = main.ListView1.Items
                Assert.True(PumpUntil(Function() rows.ContainsKey("0000A001") AndAlso rows.ContainsKey("0000B002")))
                Dim folder() As Object = {New List(Of ListViewItem) From {rows("0000A001")}, ""}
                Assert.Equal(0, Run(main, "CreateSyncGroupFolderName", folder))
                Assert.Equal("0000A001", folder(1))
                ' A group: the lowest serial and the serials folded together, in whatever order.
                For Each order As ListViewItem() In {({rows("0000A001"), rows("0000B002")}), ({rows("0000B002"), rows("0000A001")})}
                    folder = {order.ToList(), ""}
                    Assert.Equal(0, Run(main, "CreateSyncGroupFolderName", folder))
                    Assert.Equal("0000A001210d5be0", folder(1))
                Next
                Dim serials() As Object = {New List(Of ListViewItem) From {rows("0000A001"), rows("0000B002")}, ""}
                Assert.Equal(0, Run(main, "CreateListOfSerialNumbers", serials))
                Assert.Equal("10.77.0.2,3", serials(1))
                ' Expert Mode picks the acquisition program; -D the driver, -N the address(es).
                main.ExpertModeToolStripMenuItem.Checked = True
                Dim line() As Object = {"DI-4108E", "10.77.0.2", "DI370NT.DLL", "", ""}
                Assert.Equal("0", Run(main, "CreateCommandLineOld", line))
                Assert.EndsWith("\4x08E\DI316ANT.EXE", CStr(line(3)))
                Assert.Equal("-DDI370NT.DLL -N10.77.0.2", line(4))
                main.ExpertModeToolStripMenuItem.Checked = False
                line = {"DI-4108E", serials(1), "DI370NT.DLL", "", ""}
                Assert.Equal("0", Run(main, "CreateCommandLineOld", line))
                Assert.EndsWith("\4x08E\LITE316ANT.EXE", CStr(line(3)))
                Assert.Equal("-DDI370NT.DLL -N10.77.0.2,3", line(4))
                ' The model's configuration is copied into a folder of the group's name.
                Directory.CreateDirectory(models)
                File.WriteAllText(Path.Combine(models, "codaspar.bin"), "")
                Dim copy As Reflection.MethodInfo = GetType(Form1).GetMethod("CopyCodasparToFolderOld", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, {GetType(String), GetType(String)}, Nothing)
                Assert.EndsWith("\4x08E\0000A001210d5be0", CStr(copy.Invoke(main, {"DI-4108E", "0000A001210d5be0"})))
                Assert.True(File.Exists(Path.Combine(models, "0000A001210d5be0", "codaspar.bin")))
            Finally
                main.Close()
                If Directory.Exists(models) Then Directory.Delete(models, True)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Open Data File Location looks for codaspar.bin in the model folder beside the program's
    ''' folder, under the device's serial, and opens the folder only when it is there.
    ''' </summary>
    <Fact>
    Public Sub OpenDataFileLocationLooksUnderTheModelFolderForTheSerial()
        Dim models As String = Path.Combine(Path.GetDirectoryName(WindowsApplication1.My.MyProject.Application.Info.DirectoryPath), "4x08E")
        Using device As New DeviceStandIn(), shown As New Messages()
            Dim main As Form1 = StartMainWindow()
            Try
                Assert.True(PumpUntil(Function() main.ListView1.Items.ContainsKey("0000A001")))
                main.ListView1.Items("0000A001").Checked = True
                main.OpenDataFileLocationToolStripMenuItem.PerformClick()
                Assert.Equal({"A folder for this configuration doesn't exist.  Verify you have selected the correct devices."}, shown.Texts)
                Directory.CreateDirectory(Path.Combine(models, "0000A001"))
                File.WriteAllText(Path.Combine(models, "0000A001", "codaspar.bin"), "")
                main.OpenDataFileLocationToolStripMenuItem.PerformClick()
                Assert.Single(shown.Texts)
            Finally
                main.Close()
                If Directory.Exists(models) Then Directory.Delete(models, True)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Started while the device records: checking its row offers Stop, and View Live Data starts
    ''' LiveViewer.exe (put beside the program, where it runs) with the device's address.
    ''' </summary>
    <Fact>
    Public Sub ARecordingRowOffersStopAndViewLiveDataStartsTheViewer()
        Dim here As String = Environment.CurrentDirectory, beside As String = WindowsApplication1.My.MyProject.Application.Info.DirectoryPath
        File.Copy(Path.Combine(DeviceStandIn.RepoRoot, "stubs", "LiveViewer", "bin", "Debug", "net48", "LiveViewer.exe"), Path.Combine(beside, "LiveViewer.exe"), True)
        Using device As New DeviceStandIn(), shown As New Messages()
            Dim first As Form1 = StartMainWindow()
            Assert.True(PumpUntil(Function() first.ListView1.Items.ContainsKey("0000A001")))
            first.ListView1.Items("0000A001").Checked = True
            first.btnStartRecording.PerformClick()
            first.Close()
            Dim main As Form1 = StartMainWindow()
            Try
                Dim rows As ListView.ListViewItemCollection = main.ListView1.Items
                Assert.True(PumpUntil(Function() rows.ContainsKey("0000A001") AndAlso rows("0000A001").SubItems(2).Text = "Recording"))
                Assert.Equal("Start Stand Alone Recording", main.btnStartRecording.Text)
                rows("0000A001").Checked = True
                Assert.Equal("Stop Stand Alone Recording", main.btnStartRecording.Text)
                Assert.False(main.btnStartWelroVan.Enabled)
                ' A recording device is not configured: the Configure menu unchecks it and keeps
                ' its items off.
                main.ConfigureToolStripMenuItem.ShowDropDown()
                Assert.False(main.SetClockToolStripMenuItem.Enabled)
                Assert.False(main.ConfigureChannelsToolStripMenuItem.Enabled)
                Assert.False(main.FileManagementToolStripMenuItem.Enabled)
                main.ConfigureToolStripMenuItem.HideDropDown()
                rows("0000A001").Checked = True
                Environment.CurrentDirectory = beside
                main.btnViewLiveData.PerformClick()
                Environment.CurrentDirectory = here
                Dim viewer As Process = Nothing
                Assert.True(PumpUntil(Function()
                                          viewer = Started("LiveViewer.exe", "10.77.0.2").FirstOrDefault()
                                          Return viewer IsNot Nothing
                                      End Function))
                viewer.Kill()
            Finally
                main.Close()
                Environment.CurrentDirectory = here
                File.Delete(Path.Combine(beside, "LiveViewer.exe"))
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UnlockRefusesTheCodeForTheCheckedDeviceAndAboutOpens()
        Using device As New DeviceStandIn(), shown As New Messages()
            Dim main As Form1 = StartMainWindow()
            Try
                Assert.True(PumpUntil(Function() main.ListView1.Items.ContainsKey("0000A001")))
                main.ListView1.Items("0000A001").Checked = True
                myDevice = Nothing
                main.HelpToolStripMenuItem.ShowDropDown()
                main.HelpToolStripMenuItem.HideDropDown()
                Dim asked As String = Nothing
                WhenShown(Of frmUnlockCode)(
                    Sub(dialog)
                        asked = dialog.Device.SerialNumber(0)
                        dialog.txtUnlockCode.Text = "0123456789ABCDEF"
                        dialog.btnOK.PerformClick()
                    End Sub)
                main.EnterUnlockCodeToolStripMenuItem.PerformClick()
                Assert.Equal("0000A001", asked)
                Assert.Equal({"The unlock code is not valid for this device."}, shown.Texts)
                Dim about As Boolean = False
                WhenShown(Of AboutBox1)(
                    Sub(box)
                        about = True
                        box.btnOK.PerformClick()
                    End Sub)
                main.AboutToolStripMenuItem.PerformClick()
                Assert.True(about)
            Finally
                main.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Help > View Help hands the help address to the viewer named in MONO_HELP_VIEWER, here a
    ''' script that writes down what it is given.
    ''' </summary>
    <Fact>
    Public Sub ViewHelpHandsTheHelpAddressToTheHelpViewer()
        Dim viewer As String = Path.GetTempFileName(), given As String = viewer & ".url"
        File.WriteAllText(viewer, "#!/bin/sh" & vbLf & "echo ""$1"" > """ & given & """" & vbLf)
        Process.Start("chmod", "+x " & viewer).WaitForExit()
        Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", viewer)
        Using shown As New Messages()
            Dim main As Form1 = StartMainWindow()
            Try
                main.HelpToolStripMenuItem.ShowDropDown()
                main.ViewStripMenuItem.PerformClick()
                main.HelpToolStripMenuItem.HideDropDown()
                Assert.True(PumpUntil(Function() File.Exists(given) AndAlso File.ReadAllText(given).Trim() = "https://www.devicehelp.example/helpfiles/WelrovanDashboard.html"), String.Join(" / ", shown.Texts))
            Finally
                main.Close()
                Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", Nothing)
                File.Delete(viewer)
                File.Delete(given)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Only rows of one group can be checked at once, a Busy row not at all, and a row can't be
    ''' selected (only checked).
    ''' </summary>
    <Fact>
    Public Sub OnlyOneGroupIsCheckedAndBusyRowsStayUnchecked()
        Using a As New DeviceStandIn(), b As New DeviceStandIn("2109", "0000B002", address:="10.77.0.3")
            Dim main As Form1 = StartMainWindow()
            Try
                Dim rows As ListView.ListViewItemCollection = main.ListView1.Items
                Assert.True(PumpUntil(Function() rows.ContainsKey("0000A001") AndAlso rows.ContainsKey("0000B002")))
                Field(Of Timers.Timer)(main, "Timer1").Stop()
                PumpUntil(Function() False, 700)
                Dim rowA As ListViewItem = rows("0000A001"), rowB As ListViewItem = rows("0000B002")
                Assert.NotEqual(rowA.Group.Name, rowB.Group.Name)
                rowA.Checked = True
                rowB.Checked = True
                PumpUntil(Function() False, 300)
                Assert.Equal({rowA}, main.ListView1.CheckedItems.Cast(Of ListViewItem)())
                rowA.Checked = False
                rowB.SubItems(2).Text = "Busy"
                rowB.Checked = True
                PumpUntil(Function() False, 300)
                Assert.Empty(main.ListView1.CheckedItems)
                rowA.Selected = True
                Assert.Empty(main.ListView1.SelectedItems)
            Finally
                main.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The program itself started with switches: Load reads them from its command line. debug
    ''' starts a fresh Dashboard.log; noudp leaves the listed stand-in undiscovered.
    ''' </summary>
    <Fact>
    Public Sub LoadReadsTheSwitchesTheProgramIsStartedWith()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "welrovan-" & Guid.NewGuid().ToString("N"))).FullName
        Dim log As String = Path.Combine(folder, "Dashboard.log")
        File.WriteAllText(log, "an earlier run" & vbCrLf)
        Using device As New DeviceStandIn()
            Dim start As New ProcessStartInfo("mono", """" & GetType(Form1).Assembly.Location & """ debug noudp") With {.WorkingDirectory = folder, .UseShellExecute = False}
            Using program As Process = Process.Start(start)
                Try
                    Assert.True(PumpUntil(Function() If(File.Exists(log), File.ReadAllText(log), "").Contains("WMI"), 30000))
                    Threading.Thread.Sleep(4000)
                    Dim text As String = File.ReadAllText(log)
                    Assert.DoesNotContain("an earlier run", text)
                    Assert.DoesNotContain("Discover Ethernet", text)
                Finally
                    program.Kill()
                    program.WaitForExit()
                    Directory.Delete(folder, True)
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Closing writes the device ID list (SerialNumberList.txt, where the program runs) and keeps
    ''' Expert Mode in My.Settings, which the next start reads back.
    ''' </summary>
    <Fact>
    Public Sub ClosingWritesTheDeviceListAndKeepsExpertMode()
        Dim settings As WindowsApplication1.My.MySettings = WindowsApplication1.My.MySettings.Default
        Dim before As Integer = settings.WDQExpertMode, here As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "welrovan-" & Guid.NewGuid().ToString("N"))).FullName
        Dim list() As String = {"1", "USB\VID_0683&PID_2108\0000C003,DI-2108,0000C003,DI-2108,COM3"}
        File.WriteAllLines("SerialNumberList.txt", list)
        Try
            settings.WDQExpertMode = 0
            Dim main As Form1 = StartMainWindow()
            File.Delete("SerialNumberList.txt")
            Assert.False(ToggleExpertMode(main))
            main.Close()
            Assert.Equal(list, File.ReadAllLines("SerialNumberList.txt"))
            Assert.Equal(1, settings.WDQExpertMode)
            bExpertMode = False
            main = StartMainWindow()
            Assert.True(ToggleExpertMode(main))
            main.Close()
            Assert.Equal(0, settings.WDQExpertMode)
        Finally
            settings.WDQExpertMode = before
            Directory.Delete(Environment.CurrentDirectory, True)
            Environment.CurrentDirectory = here
        End Try
    End Sub

    ''' <summary>
    ''' Configure > Expert Mode as a user clicks it; returns whether it was checked before.
    ''' </summary>
    Private Shared Function ToggleExpertMode(main As Form1) As Boolean
        main.ConfigureToolStripMenuItem.ShowDropDown()
        Dim was As Boolean = main.ExpertModeToolStripMenuItem.Checked
        main.ExpertModeToolStripMenuItem.PerformClick()
        main.ConfigureToolStripMenuItem.HideDropDown()
        Return was
    End Function

    ''' <summary>
    ''' Runs one of Form1's private launch helpers; ByRef results come back in args.
    ''' </summary>
    Private Shared Function Run(main As Form1, name As String, ParamArray args() As Object) As Object
        Return GetType(Form1).GetMethod(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(main, args)
    End Function

    ''' <summary>
    ''' The running processes whose command line holds all the words (read from /proc).
    ''' </summary>
    Private Shared Function Started(ParamArray words() As String) As IEnumerable(Of Process)
        Return Process.GetProcesses().Where(
            Function(p)
                Try
                    Dim line() As String = File.ReadAllText("/proc/" & p.Id & "/cmdline").Split(ControlChars.NullChar)
                    Return words.All(Function(w) line.Contains(w))
                Catch ex As Exception
                    Return False
                End Try
            End Function)
    End Function

    ''' <summary>
    ''' While it lives, closes every message box the program shows and keeps its text.
    ''' </summary>
    Private NotInheritable Class Messages
        Implements IDisposable

        Public ReadOnly Texts As New List(Of String)
        Private WithEvents poll As New Timer With {.Interval = 100, .Enabled = True}

        Private Sub CloseShown() Handles poll.Tick
            For Each box As Form In Application.OpenForms.OfType(Of Form)().Where(Function(f) f.Visible AndAlso f.GetType().Name = "MessageBoxForm").ToList()
                Texts.Add(Field(Of String)(box, "msgbox_text"))
                box.Close()
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            poll.Dispose()
        End Sub
    End Class
End Class
