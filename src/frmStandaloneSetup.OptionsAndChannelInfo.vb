' Handles part of the standalone setup form: enabling analog and digital channel boxes, choosing
' the recording mode, entering the sample interval, setting channel 9's range, a factory reset,
' and sending a timed-recording window to the connected device. Handlers work on the shared
' currentDevice and cast it to capability interfaces such as IStorage, ITrigger or ITimedStorage
' before writing to it. Several handlers do nothing until formLoaded is True, so filling the
' controls during load does not write values back to the device. Most handlers catch errors and
' write them to the log file instead of showing them. ChannelInfo, at the end, is a separate
' XML-serializable record of per-channel scaling, flags and labels with fixed defaults.
Imports System.Xml.Serialization
Imports WindowsApplication1.Pribero
Imports WindowsApplication1.Pribero.Storage
Imports WindowsApplication1.Pribero.Trigger
Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.Pribero.Devices

Partial Public Class frmStandaloneSetup
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Small class with a single string property that starts as "default" when an instance is
    ''' created.
    ''' </summary>
    Public Class testXml
        Public Sub New()
            _test1 = "default"
        End Sub
        Private _test1 As String

        Public Property test1 As String
            Get
                Return _test1
            End Get
            Set(value As String)
                _test1 = value
            End Set
        End Property
    End Class

    Private Delegate Function myDecode(key As String) As Integer

#Region "Channel Enabling"
    ''' <summary>
    ''' Shared Click handler for all eight analog boxes; it sets Checked itself and then runs the
    ''' CheckedChanged logic directly.
    ''' </summary>
    Private Sub chkAnalog_Click(sender As Object, e As System.EventArgs) Handles chkAnalog6.Click, chkAnalog5.Click, chkAnalog4.Click, chkAnalog3.Click, chkAnalog2.Click, chkAnalog7.Click, chkAnalog8.Click, chkAnalog1.Click
        Try

            ' When the form is locked and at least one channel is already enabled, a click can
            ' only clear a box, never set it. Otherwise the click toggles the box.
            If Me.bstandAloneUnlocked = False And channelsEnabled > 0 Then

                ' A checked box is cleared and its change handler runs. An unchecked box stays
                ' cleared and no change handler is called.
                If DirectCast(sender, System.Windows.Forms.CheckBox).Checked = True Then
                    'Turn it off
                    DirectCast(sender, System.Windows.Forms.CheckBox).Checked = False
                    Call chkAnalog_CheckedChanged(sender, e)
                Else
                    DirectCast(sender, System.Windows.Forms.CheckBox).Checked = False
                End If
            Else

                ' Unlocked, or nothing enabled yet: flip the state, then run the same change logic
                ' the locked path uses.
                DirectCast(sender, System.Windows.Forms.CheckBox).Checked = Not DirectCast(sender, System.Windows.Forms.CheckBox).Checked
                Call chkAnalog_CheckedChanged(sender, e)

            End If


        Catch ex As Exception
            ' Every handler in this file that catches errors logs the failing method's name, the
            ' message and the stack trace, and does not rethrow. The user sees nothing.
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call SaveToLogFile(logFileName, logText)


        End Try
    End Sub

    ''' <summary>
    ''' Same rule as the analog handler, for the eight digital boxes.
    ''' </summary>
    Private Sub chkDigital_Click(sender As Object, e As System.EventArgs) Handles chkDigital0.Click, chkDigital1.Click, chkDigital2.Click, chkDigital3.Click, chkDigital4.Click, chkDigital5.Click, chkDigital6.Click, chkDigital7.Click
        Try


            ' When locked with channels enabled, only a checked box is acted on: it is cleared and
            ' its change handler runs. Clicking an unchecked box changes nothing.
            If Me.bstandAloneUnlocked = False And channelsEnabled > 0 Then

                If DirectCast(sender, System.Windows.Forms.CheckBox).Checked = True Then
                    DirectCast(sender, System.Windows.Forms.CheckBox).Checked = False
                    Call chkDigital_CheckedChanged(sender, e)
                End If
            Else

                DirectCast(sender, System.Windows.Forms.CheckBox).Checked = Not DirectCast(sender, System.Windows.Forms.CheckBox).Checked
                Call chkDigital_CheckedChanged(sender, e)


            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call SaveToLogFile(logFileName, logText)


        End Try
    End Sub
#End Region

#Region "Storage Toab"
    ''' <summary>
    ''' Hands the form's device to the timed-storage dialog and blocks until that dialog closes.
    ''' </summary>
    Private Sub btnConfigureTimedStorage_Click(sender As System.Object, e As System.EventArgs) Handles btnConfigureTimedStorage.Click
        frmTimedStorage.Device = myDevice
        frmTimedStorage.ShowDialog()
    End Sub

    ''' <summary>
    ''' Choosing the CSV format turns off triggered or circular recording, but only after load and
    ''' only on devices that implement IStorage.
    ''' </summary>
    Private Sub rbCSVformat_Click(sender As Object, e As System.EventArgs) Handles rbCSVformat.Click
        Try

            If formLoaded = True Then
                If TypeOf (currentDevice) Is IStorage Then
                    CType(currentDevice, IStorage).RecordingMode = RecordingMode.NONCIRCULAR
                End If
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call SaveToLogFile(logFileName, logText)
        End Try
    End Sub

#End Region

#Region "Trigger Tab"
    ''' <summary>
    ''' Runs when focus leaves the sample-rate box. It turns the typed number and the chosen unit
    ''' into an interval, checks it against the device's allowed range, sends it, then shows the
    ''' resulting rate.
    ''' </summary>
    Private Sub txtSampleRate_Leave(sender As Object, e As System.EventArgs) Handles txtSampleRate.Leave
        Try

            If formLoaded = True Then
                ' Does nothing if no unit is chosen.
                If (Not cmbIntervalUnits.SelectedIndex < 0) Then
                    Dim scaleTo9 As Double
                    Dim sampleRate As Double
                    Dim sampleInterval As Double

                    ' Each step down the unit list divides by 1000. For example, typing 5 with
                    ' unit index 1 gives 5 × 10^-3 = 0.005, and index 2 gives 0.000005. Val reads
                    ' the leading number and returns 0 for text that is not a number.
                    scaleTo9 = Val(txtSampleRate.Text) * 10 ^ (cmbIntervalUnits.SelectedIndex * -3)
                    ' Rounding to 9 decimal places removes floating-point noise from the power of
                    ' ten, so the range check compares a clean value.
                    scaleTo9 = Math.Round(scaleTo9, 9)
                    ' An out-of-range value shows a message and returns. Nothing is sent, and the
                    ' rate label keeps its old text.
                    If currentDevice.SampleIntervalRange.ContainsValue(scaleTo9) = True Then

                        currentDevice.SetSampleInterval(scaleTo9)
                        ' The interval is read back from the device rather than reused, so the
                        ' label reflects what the device actually holds.
                        sampleInterval = currentDevice.GetSampleInterval
                        ' Guards against dividing by zero. With a read-back interval of 0.005 the
                        ' rate is 200. A zero interval gives -1, which skips the label update.
                        If sampleInterval <> 0 Then
                            sampleRate = 1 / sampleInterval
                        Else
                            sampleRate = -1
                        End If
                        If sampleRate > 0 Then
                            lblSR.Text = sampleRate.ToString("#######.#########")
                        End If
                    Else
                        MsgBox("Invalid sampling interval")
                        Exit Sub

                    End If
                End If
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            Call SaveToLogFile(logFileName, logText)


        End Try
    End Sub


    ''' <summary>
    ''' When the triggered-mode button becomes checked after load, switches an IStorage device to
    ''' triggered recording. Remote storage is switched off and locked, and the trigger
    ''' configuration button is enabled.
    ''' </summary>
    Private Sub rbTriggerMode_CheckedChanged_1(sender As Object, e As System.EventArgs) Handles rbTriggerMode.CheckedChanged
        Try
            If formLoaded = True And rbTriggerMode.Checked = True Then
                If TypeOf (currentDevice) Is IStorage Then
                    CType(currentDevice, IStorage).RecordingMode = RecordingMode.TRIGGERED
                    btnConfigureTrigger.Enabled = True
                    chkRemoteStorage.Enabled = False
                    ' Setting Checked to False also raises chkRemoteStorage_CheckedChanged, which
                    ' turns remote storage off on the device.
                    chkRemoteStorage.Checked = False
                    btnConfigRemoteStorage.Enabled = False
                    ' The device must also implement ITrigger. If it does not, the cast throws,
                    ' and the catch logs it after the earlier changes have already been made.
                    CType(currentDevice, ITrigger).Enabled = 1
                End If
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    ''' <summary>
    ''' The form's help button and the F1 request below both open the same help page through
    ''' Help.ShowHelp.
    ''' </summary>
    Private Sub frmStandaloneSetup_HelpButtonClicked(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.HelpButtonClicked
        'open the web page for help
        Help.ShowHelp(Me, "https://www.vendor.example/helpfiles/Dashboard.html")
    End Sub

    Private Sub frmStandaloneSetup_HelpRequested(sender As Object, hlpevent As System.Windows.Forms.HelpEventArgs) Handles MyBase.HelpRequested
        'open the web page for help
        Help.ShowHelp(Me, "https://www.vendor.example/helpfiles/Dashboard.html")
    End Sub
#End Region

#Region "Standalone validation"
    ''' <summary>
    ''' Applies the range picked for channel 9 to the channel whose index is stored in the combo
    ''' box's Tag.
    ''' </summary>
    Private Sub cmbCh9_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cmbCh9.SelectedIndexChanged
        Dim selectedChannel As IChannel = currentDevice.Channels.Item(CType(CType(sender, System.Windows.Forms.ComboBox).Tag, Integer))

        ' Takes the text before the first space as the numeric rate, so every item in the list
        ' must contain a space.
        Dim temp As String = cmbCh9.Text.Substring(0, cmbCh9.Text.IndexOf(" "))

        CType(selectedChannel, IFrequency).Rate = Val(temp)
        CType(selectedChannel, IIn).InputRangeIndex = cmbCh9.SelectedIndex
        ' For IWelrovanChannel channels, the engineering-unit scaling follows the same number.
        ' With "100 …", Rate is 100, euSlope is 100/16384 ≈ 0.0061 and euOffset is 50.
        If TypeOf selectedChannel Is IWelrovanChannel Then
            CType(selectedChannel, IWelrovanChannel).euSlope = Val(temp) / 16384
            CType(selectedChannel, IWelrovanChannel).euOffset = Val(temp) / 2
        End If
    End Sub


#End Region

#Region "File Menu"

    ''' <summary>
    ''' Sends the device's reinitialise command, ignores its echo, then reloads the whole form from
    ''' the device.
    ''' </summary>
    Private Sub ResetToFactoryDefaultToolStripMenuItem_Click(sender As Object, e As System.EventArgs) Handles ResetToFactoryDefaultToolStripMenuItem.Click
        Dim command As String
        Dim junk As String

        command = "eeinit WELROVAN"
        junk = currentDevice.SendCommandWithEcho(command, 1, 200)
        ' Clearing formLoaded first keeps the guarded handlers from writing half-loaded control
        ' values back to the device while Standalone_setup_Load refills the controls. Load is
        ' presumably what sets the flag back to True.
        formLoaded = False
        Call Standalone_setup_Load(Me, e)
    End Sub

    Private Sub FileToolStripMenuItem_DropDownOpening(sender As Object, e As System.EventArgs) Handles FileToolStripMenuItem.DropDownOpening
    End Sub


#End Region

    ''' <summary>
    ''' Sends the storage's start and end date and time to the device as four commands, in this
    ''' order: start date, start time, end date, end time. Returns 0 on success, -1 if reading a
    ''' date or time failed, and -2 if sending failed. A later -2 replaces an earlier -1.
    ''' </summary>
    Private Function SetRecordTime(ByVal myStorage As ITimedStorage) As Integer
        Dim mydate As String = Nothing
        Dim mytime As String = Nothing
        Dim j As String = ""
        Dim errorStatus = 0

        Try
            'set the A: start time
            Try
                ' The invariant culture keeps "/" and ":" as the separators, so the text sent does
                ' not depend on the machine's regional settings.
                mydate = myStorage.StartDateTime.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
                mytime = myStorage.StartDateTime.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                Call SaveToLogFile(logFileName, logText)
                ' Even after a formatting failure, the commands below are still sent with whatever
                ' the date and time strings hold at this point.
                errorStatus = -1

            End Try

            j = "ud_symd " & mydate
            j = currentDevice.SendCommandWithEcho(j, 10, 200)

            j = "ud_shms " & mytime

            j = currentDevice.SendCommandWithEcho(j, 8, 200)
            'set the A: end time
            Try
                mydate = myStorage.endDateTime.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
                mytime = myStorage.endDateTime.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                Call SaveToLogFile(logFileName, logText)
                errorStatus = -1

            End Try

            ' With the daily flag set, the end date is sent as the word "daily" instead of a date.
            ' The end time is still sent afterwards.
            If myStorage.DailyRecordFlag = True Then
                j = "ud_eymd daily"
            Else
                j = "ud_eymd " & mydate
            End If
            j = currentDevice.SendCommandWithEcho(j, 10, 200)

            j = "ud_ehms " & mytime

            j = currentDevice.SendCommandWithEcho(j, 8, 200)


        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call SaveToLogFile(logFileName, logText)
            Dim tempStr = ex.Message
            errorStatus = -2

        End Try
        Return errorStatus
    End Function


    ''' <summary>
    ''' Channel 9's range list is usable only while digital box 1 is checked.
    ''' </summary>
    Private Sub chkDigital1_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkDigital1.CheckedChanged
        cmbCh9.Enabled = chkDigital1.Checked
    End Sub


    ''' <summary>
    ''' The local-time option can be changed only while CSV format is selected.
    ''' </summary>
    Private Sub rbCSVformat_CheckedChanged_1(sender As Object, e As System.EventArgs) Handles rbCSVformat.CheckedChanged
        If rbCSVformat.Checked Then
            chkLocalTime.Enabled = True
        Else
            chkLocalTime.Enabled = False
        End If
    End Sub


    ''' <summary>
    ''' Clearing the local-time box is refused on IStorage devices that report no local-time
    ''' support. The box is put back to checked and the user is told to update the firmware.
    ''' </summary>
    Private Sub chkLocalTime_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkLocalTime.CheckedChanged
        If TypeOf currentDevice Is IStorage Then
            If CType(currentDevice, IStorage).LocaltimeSupported Or chkLocalTime.CheckState = CheckState.Checked Then

            Else
                ' Setting CheckState here raises this handler again. The box is then checked, so
                ' that second pass takes the empty branch and stops.
                chkLocalTime.CheckState = CheckState.Checked
                MsgBox("This device needs updated to support this feature.  Please update the firmware to revision 1.39 or later.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hands the form's device to the remote-storage dialog and waits for it to close.
    ''' </summary>
    Private Sub btnConfigRemoteStorage_Click(sender As Object, e As System.EventArgs) Handles btnConfigRemoteStorage.Click
        frmRemoteStorage.Device = myDevice
        frmRemoteStorage.ShowDialog()
    End Sub


    ''' <summary>
    ''' Mirrors the remote-storage box onto the device's RemoteStorageEnabled setting, but only for
    ''' devices that implement IStorage.
    ''' </summary>
    Private Sub chkRemoteStorage_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkRemoteStorage.CheckedChanged

        If TypeOf currentDevice Is IStorage Then

            If chkRemoteStorage.Checked Then
                CType(currentDevice, IStorage).RemoteStorageEnabled = 1
            Else
                CType(currentDevice, IStorage).RemoteStorageEnabled = False
            End If
        End If

    End Sub

End Class

''' <summary>
''' Per-channel settings record built for XmlSerializer. Each public property is written as an
''' element, under the name given in its XmlElement attribute.
''' </summary>
<XmlType(AnonymousType:=True)> _
Public Class ChannelInfo
    ''' <summary>
    ''' Defaults for a new record: display scale 1 and offset 0, data scale 4 and offset 0, units
    ''' "Volts", MVFullScale 1 and TCType 3. All other flags start at 0.
    ''' </summary>
    Private displayScalingField As Single = 1.0
    Private displayOffsetField As Single = 0.0

    <XmlElement(ElementName:="DisplayScaling")> _
    Public Property DisplayScaling() As Single
        Get
            Return Me.displayScalingField
        End Get
        Set(ByVal value As Single)
            Me.displayScalingField = value
        End Set
    End Property

    <XmlElement(ElementName:="DisplayOffset")> _
    Public Property DisplayOffset() As Single
        Get
            Return Me.displayOffsetField
        End Get
        Set(ByVal value As Single)
            Me.displayOffsetField = value
        End Set
    End Property
    Private dataScalingField As Double = 4.0
    Private dataOffsetField As Double = 0.0

    <XmlElement(ElementName:="DataScaling")> _
    Public Property DataScaling() As Double
        Get
            Return Me.dataScalingField
        End Get
        Set(ByVal value As Double)
            Me.dataScalingField = value
        End Set
    End Property

    <XmlElement(ElementName:="DataOffset")> _
    Public Property DataOffset() As Double
        Get
            Return Me.dataOffsetField
        End Get
        Set(ByVal value As Double)
            Me.dataOffsetField = value
        End Set
    End Property
    Private engineeringUnitsField As String = "Volts"

    <XmlElement(ElementName:="EngineeringUnits")> _
    Public Property EngineeringUnits() As String
        Get
            Return Me.engineeringUnitsField
        End Get
        Set(ByVal value As String)
            ' Units are stored as 1 to 5 characters. "Millivolts" becomes "Milli", and an empty
            ' string becomes a single space. The setter reads Length, so the value must not be
            ' Nothing.
            If value.Length > 5 Then
                Me.engineeringUnitsField = value.Substring(0, 5)
            ElseIf value.Length < 1 Then
                Me.engineeringUnitsField = " "
            Else
                Me.engineeringUnitsField = value
            End If
        End Set
    End Property

    Private reserved2Field As Byte = 0
    <XmlElement(ElementName:="Reserved2")> _
    Public Property Reserved2() As Byte
        Get
            Return Me.reserved2Field
        End Get
        Set(ByVal value As Byte)
            Me.reserved2Field = value
        End Set
    End Property

    Private channelSRDivisorField As Byte = 0
    <XmlElement(ElementName:="ChannelSRDivisor")> _
    Public Property ChannelSRDivisor() As Byte
        Get
            Return Me.channelSRDivisorField
        End Get
        Set(ByVal value As Byte)
            Me.channelSRDivisorField = value
        End Set
    End Property

    Private channelNumberField As Byte = 0
    <XmlElement(ElementName:="ChannelNumber")> _
    Public Property ChannelNumber() As Byte
        Get
            Return Me.channelNumberField
        End Get
        Set(ByVal value As Byte)
            Me.channelNumberField = value
        End Set
    End Property

    Private tCChannelFlagField As Byte = 0
    <XmlElement(ElementName:="TCChannelFlag")> _
    Public Property TCChannelFlag() As Byte
        Get
            Return Me.tCChannelFlagField
        End Get
        Set(ByVal value As Byte)
            Me.tCChannelFlagField = value
        End Set
    End Property

    Private differentialFlagField As Byte = 0

    <XmlElement(ElementName:="DifferentialFlag")> _
    Public Property DifferentialFlag() As Byte
        Get
            Return Me.differentialFlagField
        End Get
        Set(ByVal value As Byte)
            Me.differentialFlagField = value
        End Set
    End Property


    Private digialChannelFlagField As Byte = 0
    <XmlElement(ElementName:="DigialChannelFlag")> _
    Public Property DigialChannelFlag() As Byte
        Get
            Return Me.digialChannelFlagField
        End Get
        Set(ByVal value As Byte)
            Me.digialChannelFlagField = value
        End Set
    End Property

    Private nonLinearFlagField As Byte = 0

    <XmlElement(ElementName:="NonLinearFlag")> _
    Public Property NonLinearFlag() As Byte
        Get
            Return Me.nonLinearFlagField
        End Get
        Set(ByVal value As Byte)
            Me.nonLinearFlagField = value
        End Set
    End Property

    Private unipolarFlagField As Byte = 0
    <XmlElement(ElementName:="UnipolarFlag")> _
    Public Property UnipolarFlag() As Byte
        Get
            Return Me.unipolarFlagField
        End Get
        Set(ByVal value As Byte)
            Me.unipolarFlagField = value
        End Set
    End Property

    Private lastPointModeField As Byte = 0
    <XmlElement(ElementName:="LastPointMode")> _
    Public Property LastPointMode() As Byte
        Get
            Return Me.lastPointModeField
        End Get
        Set(ByVal value As Byte)
            Me.lastPointModeField = value
        End Set
    End Property

    Private acquisitionModeField As Byte = 0
    <XmlElement(ElementName:="AcquisitionMode")> _
    Public Property AcquisitionMode() As Byte
        Get
            Return Me.acquisitionModeField
        End Get
        Set(ByVal value As Byte)
            Me.acquisitionModeField = value
        End Set
    End Property

    Private mVFullScaleField As Byte = 1

    <XmlElement(ElementName:="MVFullScale")> _
    Public Property MVFullScale() As Byte
        Get
            Return Me.mVFullScaleField
        End Get
        Set(ByVal value As Byte)
            Me.mVFullScaleField = value
        End Set
    End Property


    Private gainIndexField As Byte = 0
    <XmlElement(ElementName:="GainIndex")> _
    Public Property GainIndex() As Byte
        Get
            Return Me.gainIndexField
        End Get
        Set(ByVal value As Byte)
            Me.gainIndexField = value
        End Set
    End Property

    Private extendMVFullScaleField As Byte = 0
    <XmlElement(ElementName:="ExtendedMVFullScaleFlag")> _
    Public Property ExtendedMVFullScaleFlag() As Byte
        Get
            Return Me.extendMVFullScaleField
        End Get
        Set(ByVal value As Byte)
            Me.extendMVFullScaleField = value
        End Set
    End Property

    Private ExtendGainIndexField As Byte = 0
    <XmlElement(ElementName:="ExtendedGainIndexFlag")> _
    Public Property ExtendedGainIndexFlag() As Byte
        Get
            Return Me.ExtendGainIndexField
        End Get
        Set(ByVal value As Byte)
            Me.ExtendGainIndexField = value
        End Set
    End Property

    Private tCTypeField As Byte = 3
    <XmlElement(ElementName:="TCType")> _
    Public Property TCType() As Byte
        Get
            Return Me.tCTypeField
        End Get
        Set(ByVal value As Byte)
            Me.tCTypeField = value
        End Set
    End Property

    ''' <summary>
    ''' This field has no property, so XmlSerializer does not write it.
    ''' </summary>
    Private disallowRecalField As Byte = 0

    ''' <summary>
    ''' The two module fields below are exposed through properties that have no XmlElement
    ''' attribute. XmlSerializer still writes those properties, under their own names i8bModuleIndex
    ''' and i8bModuleName.
    ''' </summary>
    Private _8bModuleIndex As Integer = 0
    Private _8bModuleName As String = " "

    Public Property i8bModuleIndex As Integer
        Get
            Return _8bModuleIndex
        End Get
        Set(ByVal value As Integer)
            _8bModuleIndex = value
        End Set
    End Property

    Public Property i8bModuleName As String
        Get
            Return _8bModuleName
        End Get
        Set(ByVal value As String)
            _8bModuleName = value
        End Set
    End Property

    ''' <summary>
    ''' The annotation starts as a single space, and unlike EngineeringUnits its setter stores the
    ''' value as given.
    ''' </summary>
    Private userAnnotationField As String = " "
    <XmlElement(ElementName:="UserAnnotation")> _
    Public Property UserAnnotation() As String
        Get
            Return Me.userAnnotationField
        End Get
        Set(ByVal value As String)
            Me.userAnnotationField = value
        End Set
    End Property
End Class
