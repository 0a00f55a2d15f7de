' Loads a configuration read from a recording header into this setup form and into the device
' object, and lets the user change the sample interval, storage format and recording state.
' UpdateForm1 first shows or hides channel controls according to what the device supports. It then
' enables and configures the channels the header lists, fills the interval and trigger settings,
' and selects the storage and mode radio buttons. The interval and format handlers keep the
' device, the shared myHeader and the range label in step, and act only once formLoaded is set.
' The Start button writes and commits the header, stores the 8b module indices and sends the start
' command, and its caption records whether a recording is running.
Imports WindowsApplication1.PriberoInstruments
Imports System.Math
Imports WindowsApplication1.Pribero.Channels
Partial Public Class frmStandaloneSetup
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region

#Region "Methods"
    ''' <summary>
    ''' Applies a header to the form and to currentDevice in a fixed order: capability scan, control
    ''' visibility, channel enabling and scaling, sample interval, range label, scan count, mode
    ''' radios, trigger, then storage format. Any exception stops the remaining steps and is only
    ''' logged, and the function returns 0 in every case.
    ''' </summary>
    Private Function UpdateForm1(ByVal aHeader As WHCHeader) As Integer
        UpdateForm1 = 0
        Dim VChannels As Integer = 0
        Dim DigitalChannels As Integer = 0
        Dim anError As Integer = 0
        Dim anIndex As Integer = 0
        Dim aString As String
        Dim tempSR As Double = 0.0
        Dim isEnabled As Boolean = False

        Try
            ' determine how many analog voltage and digital channels device can support
            For Each aChannel In currentDevice.Channels

                ' Each supported channel type is instantiated only to test which interface it
                ' implements, and each type is counted on its own. For example, eight channels
                ' that each offer one voltage type give VChannels = 8, which enables the GroupBox1
                ' controls tagged 0 to 7.
                For Each aType In aChannel.SupportedTypes
                    Dim myChannel As Pribero.Channels.IChannel
                    ' Activator.CreateInstance needs a public parameterless constructor on the
                    ' type; if it throws, the Catch block skips the rest of the form update.
                    myChannel = Activator.CreateInstance(aType)
                    If GetType(IAnalogVoltage).IsAssignableFrom(myChannel.GetType) Then
                        VChannels += 1
                    ElseIf GetType(IDigital).IsAssignableFrom(myChannel.GetType) Then
                        DigitalChannels += 1
                    End If
                    myChannel = Nothing
                Next
            Next
            ' enable the number of V channels and digital channels available
            For Each aControl As Control In GroupBox1.Controls
                ' Only check boxes and buttons are enabled or disabled here, using the Tag as a
                ' zero-based position; other controls in GroupBox1 keep their current state.
                If aControl.GetType() = GetType(CheckBox) Or aControl.GetType() = GetType(Button) Then
                    If CInt(aControl.Tag) < VChannels Then
                        aControl.Enabled = True
                    Else
                        aControl.Enabled = False
                    End If
                End If
            Next
            ' disable all digital channels, unless a corresponding channel was supplied by aHeader
            For Each aControl As Control In GroupBox2.Controls
                ' Every GroupBox2 control starts hidden and disabled, so a control shows only if a
                ' matching digital or frequency channel is found below.
                aControl.Enabled = False
                aControl.Visible = False
                If aControl.GetType() = GetType(CheckBox) Then
                    For Each aChannel In currentDevice.Channels
                        If TypeOf (aChannel) Is Pribero.Channels.IDigital Then
                            If CInt(aControl.Tag) = aChannel.Number Then
                                aControl.Enabled = True
                                aControl.Visible = True
                            Else
                            End If
                        End If
                    Next
                End If
                ' Frequency combo boxes are refilled with the maximum of each supported frequency
                ' range, so a range topping out at 1000 gives the item "1000 Hz".
                If aControl.GetType() = GetType(ComboBox) Then
                    For Each aChannel In currentDevice.Channels
                        If TypeOf aChannel Is IFrequency Then
                            If CInt(aControl.Tag) = aChannel.Number Then
                                aControl.Enabled = True
                                aControl.Visible = True
                                If TypeOf (aChannel) Is IFrequency Then
                                    DirectCast(aControl, ComboBox).Items.Clear()
                                    For Each aRange In DirectCast(aChannel, IFrequency).SupportedFrequencyRanges
                                        DirectCast(aControl, ComboBox).Items.Add(aRange.Maximum & " " & "Hz")
                                    Next
                                End If
                            Else
                            End If
                        End If
                    Next
                End If
            Next

            ' This clears Enabled on every device channel. Only channels named in the header are
            ' switched back on below.
            For Each aChannel In currentDevice.Channels
                aChannel.Enabled = False
            Next

            For Each aControl As Control In GroupBox1.Controls
                If aControl.GetType() = GetType(CheckBox) Then
                    isEnabled = False
                    Dim ChannelString As String
                    ' The annotations are joined with Chr(0) separators and split again, which
                    ' gives one entry per ChannelInfo item plus a trailing empty entry, so index
                    ' cnt lines up with header entry cnt.
                    For Each aChannel In aHeader.ChannelInfo
                        ChannelString = ChannelString & aChannel.UserAnnotation & Chr(0)
                    Next
                    Dim channelComments() As String = ChannelString.Split(Chr(0))
                    For cnt As Integer = 0 To aHeader.ChannelCount - 1
                        ' Header channel numbers are one-based, while check-box tags hold
                        ' zero-based indices: ChannelNumber 3 becomes index 2 and matches the box
                        ' tagged "2".
                        anIndex = aHeader.ChannelInfo(cnt).ChannelNumber - 1
                        If (aControl.Tag = anIndex.ToString) Then
                            isEnabled = True
                            currentDevice.Channels(anIndex).Enabled = True

                            Dim inputRange As New Pribero.Range(Of Double)
                            inputRange = aHeader.GetWDHInputRange(cnt)
                            ' The header's input range is copied field by field into the channel's
                            ' existing InputRange rather than replacing that object.
                            DirectCast(currentDevice.Channels(anIndex), Pribero.Channels.IIn).InputRange.Maximum = inputRange.Maximum
                            DirectCast(currentDevice.Channels(anIndex), Pribero.Channels.IIn).InputRange.Minimum = inputRange.Minimum

                            DirectCast(currentDevice.Channels(anIndex), Pribero.IWelrovanChannel).gGainIndex = aHeader.ChannelInfo(cnt).GainIndex
                            ' The sensor range spans ±8192 raw counts scaled by DataScaling and
                            ' shifted by DataOffset; for example, scaling 0.001 and offset 0 give
                            ' +8.192 to -8.192.
                            DirectCast(currentDevice.Channels(anIndex), Pribero.Channels.ISensor).SensorInputRange.Maximum = aHeader.ChannelInfo(cnt).DataScaling * (2 ^ 13) + aHeader.ChannelInfo(cnt).DataOffset
                            DirectCast(currentDevice.Channels(anIndex), Pribero.Channels.ISensor).SensorInputRange.Minimum = aHeader.ChannelInfo(cnt).DataScaling * -(2 ^ 13) + aHeader.ChannelInfo(cnt).DataOffset

                            DirectCast(currentDevice.Channels(anIndex), Pribero.Channels.ISensor).SensorUnits = aHeader.ChannelInfo(cnt).EngineeringUnits

                            ' The guard keeps the annotation lookup inside the split array; when
                            ' it fails, a single space is stored instead.
                            If cnt < channelComments.Count Then
                                currentDevice.Channels(anIndex).Annotation = channelComments(cnt)
                            Else
                                currentDevice.Channels(anIndex).Annotation = " "
                            End If
                            ' anError counts matched channels rather than errors. It is never
                            ' reset, so it keeps growing through the GroupBox2 loop, and the final
                            ' count scales the interval floor.
                            anError += 1
                        Else
                        End If
                    Next cnt
                    ' A box is checked only if at least one header entry mapped to its tag; all
                    ' other boxes end up unchecked.
                    DirectCast(aControl, CheckBox).Checked = isEnabled

                End If
            Next

            ' Digital check boxes and frequency combos use the same one-based to zero-based
            ' mapping as the analog loop, and each digital match also adds to the anError count.
            For Each aControl As Control In GroupBox2.Controls
                If aControl.GetType() = GetType(CheckBox) Then
                    isEnabled = False
                    For cnt As Integer = 0 To aHeader.ChannelCount - 1
                        anIndex = aHeader.ChannelInfo(cnt).ChannelNumber - 1
                        If (aControl.Tag = anIndex.ToString) Then
                            isEnabled = True
                            anError += 1
                            currentDevice.Channels(anIndex).Enabled = True
                        Else
                        End If
                    Next cnt
                    DirectCast(aControl, CheckBox).Checked = isEnabled
                End If
                If aControl.GetType() = GetType(ComboBox) Then
                    For cnt As Integer = 0 To aHeader.ChannelCount - 1
                        anIndex = aHeader.ChannelInfo(cnt).ChannelNumber - 1
                        If aControl.Tag = anIndex.ToString Then
                            If (TypeOf currentDevice.Channels(anIndex) Is IFrequency) Then
                                DirectCast(aControl, ComboBox).Items.Clear()
                                For Each aRange In DirectCast(currentDevice.Channels(anIndex), IFrequency).SupportedFrequencyRanges
                                    DirectCast(aControl, ComboBox).Items.Add(aRange.Maximum & " " & "Hz")
                                Next
                                DirectCast(currentDevice.Channels(anIndex), Pribero.IWelrovanChannel).gGainIndex = aHeader.ChannelInfo(cnt).GainIndex
                                ' The combo's selection comes from the channel's InputRangeIndex,
                                ' so it assumes the items just added are in the same order as the
                                ' ranges that index counts.
                                DirectCast(aControl, ComboBox).SelectedIndex = DirectCast(currentDevice.Channels(anIndex), Pribero.Channels.IIn).InputRangeIndex
                            End If
                        End If
                    Next cnt
                End If
            Next

            ' get sample interval and fill in sample rate TB
            currentDevice.SetSampleInterval(aHeader.SampleInterval)
            ' Picks display units from the interval in seconds: above 1 it stays in units index 0,
            ' above 0.001 it is multiplied by 1000 with index 1, and otherwise by 1,000,000 with
            ' index 2. For example, 0.0005 is shown as 500 with index 2, and exactly 1 falls to
            ' the middle case and is shown as 1000.
            tempSR = aHeader.SampleInterval
            If tempSR > 1 Then
                txtSampleRate.Text = RoundValue(tempSR, 16)
                cmbIntervalUnits.SelectedIndex = 0
            ElseIf tempSR > 0.001 Then
                txtSampleRate.Text = RoundValue(tempSR * 1000, 16)
                cmbIntervalUnits.SelectedIndex = 1
            Else
                txtSampleRate.Text = RoundValue(tempSR * 1000000, 16)
                cmbIntervalUnits.SelectedIndex = 2
            End If
            ' next, set the sample interval range and SR range display
            Dim aText As String
            ' This branch reads myHeader rather than aHeader. Mode 0 shows a fixed 1 ms lower
            ' bound; otherwise the device minimum is multiplied by the match count, so a minimum
            ' of 0.00001 with 4 matches shows 0.00004.
            If myHeader.FileStorageMode = 0 Then
                aText = EngineeringNotation(0.001) & " to " & EngineeringNotation(currentDevice.SampleIntervalRange.Maximum)
            Else
                aText = EngineeringNotation(RoundValue(currentDevice.SampleIntervalRange.Minimum * anError, 16)) & " to " & EngineeringNotation(RoundValue(currentDevice.SampleIntervalRange.Maximum, 16))
            End If

            lblIntervalRange.Text = aText

            ' The division treats the data as two bytes per sample spread across all header
            ' channels; for example, 8000 bytes over 4 channels gives 1000 scans.
            myScanCount = (aHeader.DataSize / 2) / aHeader.ChannelCount  ' need # of scans. stored at program initialization for  CSV streaming

            DirectCast(currentDevice, Pribero.Storage.IStorage).HeaderSize = aHeader.HeaderSize
            ' CircularRecordState 0 selects the non-triggered mode. Otherwise triggerMode 0
            ' selects circular mode and any other value selects trigger mode; remote storage is
            ' disabled in all three cases.
            If aHeader.CircularRecordState = 0 Then
                rbNonTriggerMode.Checked = True
                chkRemoteStorage.Enabled = False
            Else
                If aHeader.triggerMode = 0 Then
                    rbCircularMode.Checked = True
                    chkRemoteStorage.Enabled = False
                Else
                    rbTriggerMode.Checked = True
                    chkRemoteStorage.Enabled = False
                End If
            End If
            DirectCast(currentDevice, Pribero.Trigger.ITrigger).ChannelIndex = aHeader.TriggerChannelSource
            DirectCast(currentDevice, Pribero.Trigger.ITrigger).Enabled = aHeader.triggerMode
            DirectCast(currentDevice, Pribero.Trigger.ITrigger).PreTriggerLength = aHeader.PretriggerCount
            DirectCast(currentDevice, Pribero.Trigger.ITrigger).PostTriggerLength = aHeader.PostTriggerCount
            DirectCast(currentDevice, Pribero.Trigger.ITrigger).HysteresisValue = aHeader.HysteresisIndex
            DirectCast(currentDevice, Pribero.Trigger.ITrigger).Level = aHeader.TriggerLevel
            DirectCast(currentDevice, Pribero.Trigger.ITrigger).Slope = aHeader.TriggerSlope
            ' TriggerChannelSource is used as an index into ChannelInfo, so it must lie within
            ' that array. If it does not, the exception skips the I/O-direction query and the
            ' format radio below.
            DirectCast(currentDevice, Pribero.Trigger.ITrigger).ChannelNumber = aHeader.ChannelInfo(aHeader.TriggerChannelSource).ChannelNumber - 1
            ' The device is asked for its I/O direction only when at least one digital channel
            ' type was counted; Val reads the leading numeric part of the reply.
            If DigitalChannels > 0 Then
                aString = currentDevice.SendCommandWithEcho("endo", 1, 200)
                IODirection = Val(aString)
            End If
            ' Setting either format radio can raise its CheckedChanged handler, which does its
            ' work only once formLoaded is true.
            If aHeader.FileStorageMode = 1 Then
                rbWelrovanFormat.Checked = True
            Else
                rbCSVformat.Checked = True
            End If

        Catch ex As Exception
            ' The same logging pattern is used in each handler: the failing method name, the
            ' message and the stack trace are appended to the log file, and the exception is not
            ' rethrown.
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Function
#End Region

#Region "UI Events"
    ''' <summary>
    ''' Converts the typed value to seconds by multiplying by 10^(-3 × units index), checks it
    ''' against the device range, applies it, and shows the reciprocal of the interval the device
    ''' reports back as the sample rate.
    ''' </summary>
    Private Sub cmbIntervalUnits_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbIntervalUnits.SelectedIndexChanged

        Try
            If formLoaded Then
                Dim tempSR As Double
                If cmbIntervalUnits.SelectedIndex >= 0 Then
                    ' For example, "500" with units index 2 gives 500 × 10^-6 = 0.0005 s, and the
                    ' rate label then shows 2000. Val turns text that is not numeric into 0
                    ' instead of throwing.
                    tempSR = RoundValue(Val(txtSampleRate.Text) * 10 ^ (cmbIntervalUnits.SelectedIndex * -3), 16)

                    If currentDevice.SampleIntervalRange.ContainsValue(tempSR) Then

                        currentDevice.SetSampleInterval(tempSR)
                        ' The interval is read back because the device may store a value different
                        ' from the one requested; the label uses that stored value, and a zero
                        ' result leaves the label unchanged.
                        tempSR = currentDevice.GetSampleInterval()
                        If tempSR <> 0 Then
                            Dim aDouble As Double = 1 / tempSR
                            lblSR.Text = aDouble.ToString("#######.#########")
                        End If
                    Else
                        MsgBox("Invalid sampling interval")
                    End If
                End If
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try

    End Sub
    ' the primary purpose of this routine is to fill 8b modules into the module index array
    Private Function Get8bFromDevice(ByVal myDevice As Pribero.Devices.IDevice) As List(Of Integer)
        ' Reads one stored module type per channel that implements I8BModule, asking in the order
        ' those channels appear and numbering the requests from 0.
        Dim deviceIndexList As New List(Of Integer)
        Dim modIndex As Integer = 0
        Dim temp As String
        Try
            For Each myChannel In myDevice.Channels
                If TypeOf myChannel Is Pribero.Channels.I8BModule Then
                    temp = currentDevice.SendCommandWithEcho("eestrd 0 " & modIndex.ToString, 1, 200)
                    ' The reply is parsed as hexadecimal, so "1A" becomes 26.
                    Dim modType As Integer = CInt(Val("&H" & temp))
                    ' A module type missing from my8BModuleIndexList is logged but still added, so
                    ' the returned list always has one entry per module channel read.
                    If my8BModuleIndexList.Contains(modType) = True Then

                    Else
                        logText = "Invalie 8b module index (" & modType & ")"
                        SaveToLogFile(logFileName, logText)
                    End If
                    modIndex += 1
                    deviceIndexList.Add(modType)
                End If
            Next

            Return deviceIndexList
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            ' On any exception the caller gets an empty list rather than a partial one.
            Return New List(Of Integer)
        End Try
    End Function
    ''' <summary>
    ''' Writes, for each channel that implements I8BModule, the value my8BModuleIndexList holds at
    ''' that channel's Index, addressed by the channel's Number. It returns how many modules were
    ''' written, or -1 if an exception occurred.
    ''' </summary>
    Private Function Save8bToDevice(ByVal myDevice As Pribero.Devices.IDevice, ByVal i8bList As List(Of Integer)) As Integer
        Dim modIndex As Integer = 0
        Dim temp As String = ""
        Try
            For Each myChannel In myDevice.Channels
                If TypeOf myChannel Is Pribero.Channels.I8BModule Then
                    temp = "eestwr 0 " & myChannel.Number.ToString & " " & my8BModuleIndexList.Item((DirectCast(myChannel, Pribero.Channels.I8BModule).Index)).ToString
                    Dim response As String = currentDevice.SendCommandWithEcho(temp, 1, 200)
                    modIndex += 1  ' record how many 8b modules are present
                End If
            Next
            Return modIndex
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1
        End Try
    End Function
    Private Sub rbCSVformat_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If formLoaded Then
                If rbCSVformat.Checked Then
                    ' Intervals below 1 ms are raised to exactly 1 ms, and the text box and units
                    ' are set to match ("1" with units index 1, which is milliseconds).
                    If currentDevice.SampleInterval < 0.001 Then
                        currentDevice.SampleInterval = 0.001
                        txtSampleRate.Text = "1"
                        cmbIntervalUnits.SelectedIndex = 1
                        Dim modIndex As Integer = 0
                        Dim anIndex As Integer = 0
                        ' Every check box whose tag matches a header channel is rechecked; boxes
                        ' that do not match are left as they are.
                        For cnt = 0 To myHeader.ChannelCount - 1
                            anIndex = myHeader.ChannelInfo(cnt).ChannelNumber - 1
                            For Each aControl As Control In GroupBox1.Controls
                                If (aControl.GetType = GetType(CheckBox)) Then
                                    If aControl.Tag = anIndex.ToString Then
                                        DirectCast(aControl, CheckBox).Checked = True
                                        modIndex += 1
                                    End If
                                End If
                            Next
                        Next
                    End If
                    Dim aText As String
                    If myHeader.FileStorageMode = 0 Then
                        aText = EngineeringNotation(0.001) & " to " & EngineeringNotation(currentDevice.SampleIntervalRange.Maximum)
                    Else
                        ' In mode 1 the lower bound is the device minimum multiplied by
                        ' channelsEnabled, the same scaling UpdateForm1 applies with its match
                        ' count.
                        aText = EngineeringNotation(RoundValue(currentDevice.SampleIntervalRange.Minimum * channelsEnabled, 16)) & " to " & EngineeringNotation(RoundValue(currentDevice.SampleIntervalRange.Maximum, 16))
                    End If
                    lblIntervalRange.Text = aText
                End If
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub
    Private Sub rbWelrovanFormat_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbWelrovanFormat.CheckedChanged
        Try
            If formLoaded Then
                Dim aText As String
                If rbWelrovanFormat.Checked Then
                    ' Checking this radio sets FileStorageMode to 1, and unchecking it sets 0; the
                    ' same flag is read later by the range label and the Start button.
                    myHeader.FileStorageMode = 1
                    Dim modIndex As Integer = 0
                    Dim anIndex As Integer = 0
                    ' The match count here counts header entries that found a tagged check box, so
                    ' a header channel with no box does not raise the interval floor.
                    For cnt = 0 To myHeader.ChannelCount - 1
                        anIndex = myHeader.ChannelInfo(cnt).ChannelNumber - 1
                        For Each aControl As Control In GroupBox1.Controls
                            If (aControl.GetType = GetType(CheckBox)) Then
                                If aControl.Tag = anIndex.ToString Then
                                    DirectCast(aControl, CheckBox).Checked = True
                                    modIndex += 1
                                End If
                            End If
                        Next
                    Next
                    rbCircularMode.Enabled = True
                    rbTriggerMode.Enabled = True
                    ' For WelroVan, the minimum interval is scaled by the number of header channels
                    ' matched to check boxes. For example, 4 channels times a 0.00001 s minimum
                    ' gives 0.00004 s.
                    aText = EngineeringNotation(RoundValue(currentDevice.SampleIntervalRange.Minimum * modIndex, 16)) & " to " & EngineeringNotation(RoundValue(currentDevice.SampleIntervalRange.Maximum, 16))
                    lblIntervalRange.Text = aText
                Else
                    ' In mode 0 the lower bound is fixed at 1 ms whatever the device minimum is,
                    ' and the circular and trigger radios are left in their current state.
                    myHeader.FileStorageMode = 0
                    Dim modIndex As Integer = 0
                    Dim anIndex As Integer = 0
                    For cnt = 0 To myHeader.ChannelCount - 1
                        anIndex = myHeader.ChannelInfo(cnt).ChannelNumber - 1
                        For Each aControl As Control In GroupBox1.Controls
                            If (aControl.GetType = GetType(CheckBox)) Then
                                If aControl.Tag = anIndex.ToString Then
                                    DirectCast(aControl, CheckBox).Checked = True
                                    modIndex += 1
                                End If
                            End If
                        Next
                    Next
                    aText = EngineeringNotation(RoundValue(0.001, 16)) & " to " & EngineeringNotation(RoundValue(currentDevice.SampleIntervalRange.Maximum, 16))
                    lblIntervalRange.Text = aText
                End If
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub


    Private Sub chkRecordOnStartup_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRecordOnStartup.CheckedChanged

        ' Only the stored flag changes here; the Start button sends it to the device before each
        ' recording.
        bRecordOnPowerUp = chkRecordOnStartup.Checked
    End Sub

    Private Sub btnStartRecord_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartRecord.Click
        Dim aString As String = ""
        Try

            ' The button caption acts as the running state: "Start Recording" means no recording
            ' is active, and any other caption takes the stop branch.
            If btnStartRecord.Text = "Start Recording" Then
                Dim triggerControl2 As Integer, tempSR As Double
                ' CDbl throws on text that is not numeric, which lands in the Catch block and is
                ' logged instead of showing the invalid-interval message.
                tempSR = RoundValue(CDbl(txtSampleRate.Text) * 10 ^ (cmbIntervalUnits.SelectedIndex * -3), 16)
                If (currentDevice.SampleIntervalRange.ContainsValue(tempSR)) Then
                    currentDevice.SetSampleInterval(tempSR)
                    tempSR = currentDevice.GetSampleInterval()
                Else
                    MsgBox("Invalid sampling interval")
                    Exit Sub
                End If
                If rbCSVformat.Checked Then
                    myHeader.FileStorageMode = 0
                Else
                    myHeader.FileStorageMode = 1
                End If
                If rbNonTriggerMode.Checked Then
                    ' The chosen value is stored both as the header size and, low byte first, in
                    ' header bytes 6 and 7: 0x484 gives 0x84 then 0x04, and 0x600 gives 0x00 then
                    ' 0x06.
                    triggerControl2 = &H484
                    myHeader.CircularRecordState = 0
                Else
                    triggerControl2 = &H600
                    myHeader.CircularRecordState = 1
                End If
                myHeader.HeaderSize = (triggerControl2 And &HFFFF)
                myByteArray(6) = CByte(triggerControl2 And &HFF)
                myByteArray(7) = CByte((triggerControl2 And &HFF00) >> 8)

                ' The interval is validated and applied a second time, computed the same way.
                tempSR = RoundValue(CDbl(txtSampleRate.Text) * 10 ^ (cmbIntervalUnits.SelectedIndex * -3), 16)
                If (currentDevice.SampleIntervalRange.ContainsValue(tempSR)) Then
                    currentDevice.SetSampleInterval(tempSR)
                    tempSR = currentDevice.GetSampleInterval()
                Else
                    MsgBox("Invalid sample rate")
                    Exit Sub
                End If
                If bRecordOnPowerUp Then
                    aString = currentDevice.SendCommandWithEcho("ud_pwronrecord 1", 1, 100)
                Else
                    aString = currentDevice.SendCommandWithEcho("ud_pwronrecord 0", 1, 100)
                End If

                ' this part of the code doesn't actually run an update to the listview
                ' dashboard can not be used to track bytes received in situations 
                ' where header size greater than 208, for WDH's the header size is locked
                ' at 1536 (0x600) so the dashboard can't really track bytes received. 
                MyDeviceHeaderToArray(currentDevice, myByteArray)

                Dim Result As Integer, i As Integer = 0
                ' Bytes 0 to 1535 are written in order and writing stops at the first -1, so a
                ' partly written header is never committed.
                For i = 0 To 1535
                    Result = WriteHeaderByte(currentDevice.Connection, i, myByteArray(i))
                    If Result = -1 Then
                        Exit For
                    End If
                Next
                If Result = -1 Then
                    MsgBox("Header could not be written to the device")
                    Exit Sub
                End If
                ' The commit write goes to a separate index and happens only after all 1536 bytes
                ' were accepted.
                WriteHeaderByte(currentDevice.Connection, myConstants.COMMIT_HEADER_INDEX, myByteArray(0))
                ' since a device may be changed before starting recording it's feasible a different number of 8b modules could be identified.
                ' therefore, adjust the appropriate number of modules corresponding to the response that we get from device
                If TypeOf (Me.currentDevice.Channels(0)) Is Pribero.Channels.I8BModule Then
                    Result = Save8bToDevice(currentDevice, i8bModuleList)
                    If Result < 0 Then
                        MsgBox("8b module index was not saved properly")
                    End If
                End If

                ' Recording starts only after the power-up flag, the header commit and the module
                ' list have been sent. The caption flips only when the device answered.
                aString = currentDevice.SendCommandWithEcho("ud_start", 1, 200)

                ' An empty reply or the text "timeout" counts as no answer, and the caption then
                ' stays "Start Recording".
                If aString <> "" AndAlso aString <> "timeout" Then
                    btnStartRecord.Text = "Stop Recording"
                Else
                    MsgBox("WelroVan Dashboard is not able to communicate with the selected device.  Confirm device is not being used by another application.")
                End If
                Form1.Update()
            Else  ' you want to stop recording

                ' The stop branch sends its command through myDevice, checking that connection
                ' first and exiting with the same message when it is closed.
                If myDevice.Connection.IsConnected = False Then
                    MsgBox("WelroVan Dashboard is not able to communicate with the selected device.  Confirm device is not being used by another application.")
                    Exit Sub
                End If
                aString = myDevice.SendCommandWithEcho("ud_stop", 1, 200)
                If aString <> "" AndAlso aString <> "timeout" Then
                    btnStartRecord.Text = "Start Recording"
                Else
                    MsgBox("WelroVan Dashboard is not able to communicate with the selected device.  Confirm device is not being used by another application.")
                End If
                Form1.ListView1.Update()

            End If
        Catch ex As Exception
            aString = ex.Message
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub chkTimedStorage_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTimedStorage.CheckedChanged
        ' The configure button follows the check box for every device, while the device flag and
        ' the header flag are updated only when myDevice implements ITimedStorage.
        btnConfigureTimedStorage.Enabled = chkTimedStorage.Checked
        If TypeOf (myDevice) Is Pribero.Storage.ITimedStorage Then
            DirectCast(myDevice, Pribero.Storage.ITimedStorage).TimedStorageFlag = chkTimedStorage.Checked
            myHeader.TimedStorageFlag = chkTimedStorage.Checked
        End If
    End Sub

#End Region
End Class
