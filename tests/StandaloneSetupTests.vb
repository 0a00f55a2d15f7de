' Configure > Stand Alone Setup against the Ethernet device stand-in, opened from the main window's
' menu as a user opens it. The stand-in's device is locked (no teadll.dll here), so the form loads
' one channel of the stand-in's 8-channel header.
Public Class StandaloneSetupTests
    Inherits ProgramTest

    Private Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
    Private ReadOnly sim As New DeviceStandIn()
    Private ReadOnly main As Form1
    Private ReadOnly boxes As New List(Of String)
    Private ReadOnly closer As New Timer With {.Interval = 100}
    Private answerYes As Boolean = False

    Public Sub New()
        main = StartMainWindow()
        ' Every message box the program shows is kept and closed: the licence question with No
        ' (Yes when answerYes), any other box with OK.
        AddHandler closer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso f.GetType().Name = "MessageBoxForm").ToList()
                    Dim text As String = Field(Of String)(box, "msgbox_text")
                    boxes.Add(text)
                    box.DialogResult = If(text <> MESSAGE_DEVICE_STANDALONE_KEY_INVALID, DialogResult.OK, If(answerYes, DialogResult.Yes, DialogResult.No))
                Next
            End Sub
        closer.Start()
        Assert.True(PumpUntil(Function() main.ListView1.Items.Count > 0))
    End Sub

    Public Overrides Sub Dispose()
        closer.Dispose()
        main.Close()
        sim.Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Configure > Stand Alone Setup as the menu runs it; once the form has loaded (Load shows the
    ''' licence box while the form already counts as visible), body acts on it, and the form is
    ''' closed afterwards if body left it open.
    ''' </summary>
    Private Sub InSetup(body As Action(Of frmStandaloneSetup))
        Dim failure As Exception = Nothing
        Dim ran As Boolean = False
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim f As frmStandaloneSetup = Application.OpenForms.OfType(Of frmStandaloneSetup)().FirstOrDefault(Function(s) s.Visible AndAlso Field(Of Boolean)(s, "formLoaded"))
                If f Is Nothing Then Return
                timer.Dispose()
                ran = True
                Try
                    body(f)
                Catch ex As Exception
                    failure = ex
                End Try
                If f.Visible Then f.Close()
            End Sub
        timer.Start()
        main.ConfigureToolStripMenuItem.ShowDropDown()
        main.ConfigureChannelsToolStripMenuItem.PerformClick()
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        Assert.True(ran, "the form did not load: " & String.Join(" / ", boxes))
    End Sub

    ''' <summary>
    ''' Clicks button; once dialog T is shown, fill runs on it and its OK is clicked (a dialog still
    ''' open after OK is closed, so a refused entry cannot hang the test).
    ''' </summary>
    Private Sub Dialog(Of T As Form)(button As Button, fill As Action(Of T))
        WhenShown(Of T)(
            Sub(d)
                fill(d)
                CType(d.GetType().GetField("_btnOK", Flags).GetValue(d), Button).PerformClick()
                If d.Visible Then d.Close()
            End Sub)
        button.PerformClick()
    End Sub

    ''' <summary>
    ''' OK on Configure Device; returns the header bytes it wrote.
    ''' </summary>
    Private Function ConfigureDevice(f As frmStandaloneSetup) As Byte()
        f.btnConfigureDevice.PerformClick()
        Assert.Contains("Device was configured successfully.", boxes)
        Return Field(Of Byte())(f, "myByteArray").Take(1536).ToArray()
    End Function

    Private Function Handler(name As String) As Reflection.MethodInfo
        Return GetType(frmStandaloneSetup).GetMethod(name, Flags)
    End Function

    ''' <summary>
    ''' A value the stand-in holds, asked through the program's device class.
    ''' </summary>
    Private Function Held(command As String, Optional length As Integer = 1) As String
        myDevice.Connection.Connect()
        Dim reply As String = myDevice.SendCommandWithEcho(command, length, 300).Trim()
        myDevice.Connection.Disconnect()
        Return reply
    End Function

    <Fact>
    Public Sub LoadShowsTheDeviceHeaderLockedToOneChannel()
        InSetup(
            Sub(f)
                Assert.Equal("Stand alone setup (Locked)", f.Text)
                Assert.Equal(MESSAGE_DEVICE_STANDALONE_KEY_INVALID, boxes(0))
                Assert.Equal({True, False}, {f.chkAnalog1.Checked, f.chkAnalog2.Checked})
                Assert.Equal("10", f.txtSampleRate.Text)
                Assert.Equal(1, f.cmbIntervalUnits.SelectedIndex)
                Assert.Equal({True, True, False, False}, {f.rbNonTriggerMode.Checked, f.rbWelrovanFormat.Checked, f.chkTimedStorage.Checked, f.chkRemoteStorage.Checked})
                Assert.Equal({False, False}, {f.OpenReferenceFileToolStripMenuItem.Enabled, f.SaveReferenceToolStripMenuItem.Enabled})
                ' Locked, a second channel cannot be turned on.
                Handler("chkAnalog_Click").Invoke(f, {f.chkAnalog2, EventArgs.Empty})
                Assert.False(f.chkAnalog2.Checked)
            End Sub)
    End Sub

    <Fact>
    Public Sub UnlockCodeIsRefusedAndTheFormStaysLocked()
        answerYes = True
        WhenShown(Of frmUnlockCode)(
            Sub(u)
                u.txtUnlockCode.Text = "0123456789ABCDEF"
                u.btnOK.PerformClick()
            End Sub)
        InSetup(Sub(f) Assert.Equal("Stand alone setup (Locked)", f.Text))
        Assert.Contains("The unlock code is not valid for this device.", boxes)
    End Sub

    <Fact>
    Public Sub TriggerDialogRefusesShortLengthsAndConfigureDeviceRoundTrips()
        Dim written() As Byte = Nothing
        InSetup(
            Sub(f)
                f.rbTriggerMode.Checked = True
                Dialog(Of frmConfigureTrigger)(f.btnConfigureTrigger,
                    Sub(d)
                        d.btnOK.PerformClick()
                        d.txtPreTriggerLength.Text = "500"
                        d.txtPostTriggerLength.Text = "1000"
                        d.txtTriggerLevel.Text = "2.5"
                    End Sub)
                f.txtSampleRate.Text = "20"
                written = ConfigureDevice(f)
            End Sub)
        Assert.Contains("The combined number of Scans before trigger and Scans after trigger must be at least 1024 with 1 channels enabled.", boxes)
        Assert.Equal(1536, BitConverter.ToUInt16(written, 6))
        Assert.Equal(500, BitConverter.ToInt32(written, 1520))
        Assert.Equal(1000, BitConverter.ToInt32(written, 1524))
        Assert.Equal(CStr(written(1524)), Held("ud_cfgrd 1524"))
        ' What Configure Device wrote is what the next Load reads, channel numbers included.
        InSetup(
            Sub(f)
                Assert.Equal(written, Field(Of Byte())(f, "myByteArray"))
                Assert.True(f.rbTriggerMode.Checked And f.chkAnalog1.Checked)
                Assert.Equal("20", f.txtSampleRate.Text)
                Assert.Equal(1000UI, CType(myDevice, Pribero.Trigger.ITrigger).PostTriggerLength)
            End Sub)
    End Sub

    <Fact>
    Public Sub CircularRemoteAndAnalogDialogsChangeWhatConfigureDeviceWrites()
        Dim circular() As Byte = Nothing
        Dim other() As Byte = Nothing
        InSetup(
            Sub(f)
                f.rbCircularMode.Checked = True
                Dialog(Of frmConfigureCircular)(f.btnConfigureTrigger,
                    Sub(d)
                        d.txtScanCount.Focus()
                        d.txtScanCount.Text = "3000"
                    End Sub)
                circular = ConfigureDevice(f)
            End Sub)
        Assert.Equal(3000, BitConverter.ToInt32(circular, 1520))
        InSetup(
            Sub(f)
                f.rbNonTriggerMode.Checked = True
                f.chkRemoteStorage.Checked = True
                Dialog(Of frmRemoteStorage)(f.btnConfigRemoteStorage, Sub(d) d.rbLevelLow.Checked = True)
                Dialog(Of frmConfigAnalogChannel)(f.btnConfigAnalog1,
                    Sub(d)
                        d.cmbInputRange.SelectedIndex = 2
                        d.txtUnits.Text = "Amps"
                        d.txtM.Text = "0.0005"
                        d.txtB.Text = "1"
                    End Sub)
                other = ConfigureDevice(f)
            End Sub)
        ' The scaling typed comes back from the device on reopen.
        Dim scaling() As Double = Nothing
        InSetup(Sub(f) Dialog(Of frmConfigAnalogChannel)(f.btnConfigAnalog1, Sub(d) scaling = {CDbl(d.txtM.Text), CDbl(d.txtB.Text)}))
        Assert.Equal(0.0005, scaling(0), 9)
        Assert.Equal(1.0, scaling(1), 9)
        ' Byte 109: remote storage enabled (bit 5), level Low (bit 7 clear).
        Assert.Equal(&H20, CInt(other(109)))
        ' First channel record at 110: units at +24, gain code (+-2 V is code 2) at +33.
        Assert.Equal("Amps", Text.Encoding.ASCII.GetString(other, 134, 4))
        Assert.Equal(2, other(143) And &HF)
        Assert.Equal("32", Held("ud_cfgrd 109"))
    End Sub

    <Fact>
    Public Sub TimedStorageSyncsTheClockAndItsStartTimeIsSent()
        Dim start As Date = Today.AddHours(6.5)
        InSetup(
            Sub(f)
                myDevice.SendCommandWithEcho("ymd 2020/01/01", 10, 300)
                f.chkTimedStorage.Checked = True
                Dialog(Of frmTimedStorage)(f.btnConfigureTimedStorage,
                    Sub(d)
                        d.btnSyncTime.PerformClick()
                        d.dtpStartTime.Value = start
                    End Sub)
                ConfigureDevice(f)
            End Sub)
        Assert.Equal(Date.UtcNow.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture), Held("ymd", 10))
        Assert.Equal(start.ToUniversalTime().ToString("HH:mm:ss"), Held("ud_shms", 8))
        Assert.Equal("1", Held("ud_dtr"))
    End Sub

    <Fact>
    Public Sub SampleIntervalOutsideTheRangeIsRefused()
        InSetup(
            Sub(f)
                f.txtSampleRate.Text = "5000000"
                f.btnConfigureDevice.PerformClick()
                Assert.True(f.Visible)
            End Sub)
        Assert.Contains("The sample interval specified is outside the allowable range.", boxes)
        Assert.DoesNotContain(sim.Received, Function(line) line.StartsWith("<- ud_cfgwr"))
    End Sub

    <Fact>
    Public Sub ADeviceThatStopsAnsweringEndsTheLoadWithTheErrorShown()
        main.ConfigureToolStripMenuItem.ShowDropDown()
        sim.Dispose()
        main.ConfigureChannelsToolStripMenuItem.PerformClick()
        Assert.Contains(boxes, Function(b) b.Contains("The device did not answer ud_cfgrd 0"))
        Assert.DoesNotContain(Application.OpenForms.OfType(Of frmStandaloneSetup)(), Function(f) f.Visible)
    End Sub

    <Fact>
    Public Sub ADI4718ModuleChannelHasAGainCodeForBothItsRanges()
        Dim channel As Pribero.Channels.IChannel = New Pribero.Devices.DI4718(New Pribero.Connections.UDPConnection(GetType(Pribero.Devices.DI4718))).Channels(0)
        CType(channel, Pribero.Channels.IIn).InputRangeIndex = 1
        Assert.Equal(1, CType(channel, Pribero.Channels.IIn).InputRangeIndex)
        Assert.Equal(0, CInt(CType(channel, Pribero.IWelrovanChannel).gGainIndex))
    End Sub
End Class
