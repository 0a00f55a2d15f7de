' A Windows Forms dialog that edits a device's trigger settings: the trigger channel, level,
' slope, hysteresis, re-arm, and the number of scans kept before and after the trigger. On load it
' reads the device's trigger interface into the controls. If no enabled analog channel matches the
' stored trigger channel, it defaults to the first channel. The scan counts can be typed directly
' or set as day/hour/minute/second spinners. focusLevel records which group the user entered, so
' UpdateTriggerGroups recomputes the other groups without overwriting the one being edited. OK
' validates sizes and range, then writes raw-count values to myTrigger, the device and myHeader
' before closing.
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero.Channels


Public Class frmConfigureTrigger
    ''' <summary>
    ''' Device being edited, assigned through the Device property before the form loads; it is cast
    ''' to the trigger interface wherever trigger settings are read or written.
    ''' </summary>
    Private currentDevice As Pribero.Devices.IDevice
    Private tempDevice As Pribero.Devices.IDevice
    Private currentChannel As Pribero.Channels.IChannel
    ''' <summary>
    ''' Scan count before the trigger; set by the scan text box or the pre-trigger time spinners and
    ''' read by UpdateTriggerGroups.
    ''' </summary>
    Private preTriggerLength As Double = 0.0
    Private postTriggerLength As Double = 0.0
    ''' <summary>
    ''' Seconds per scan, copied from the device on load: scans × interval gives seconds, and
    ''' seconds ÷ interval gives scans.
    ''' </summary>
    Private samplingInterval As Double = 1.0
    Private preTimeSpan As TimeSpan
    Private postTimeSpan As TimeSpan
    Private scansToRecord As Double
    ''' <summary>
    ''' Which input group has focus: 0 none, 1 pre-trigger spinners, 2 post-trigger spinners, 3
    ''' pre-trigger text, 4 post-trigger text. Change handlers act only for their own group, so
    ''' UpdateTriggerGroups writing to the other controls does not feed back into the lengths.
    ''' </summary>
    Private focusLevel As Integer = 0

    Friend Property Device() As Pribero.Devices.IDevice
        Get
            Return currentDevice
        End Get
        Set(ByVal value As Pribero.Devices.IDevice)
            currentDevice = value
        End Set
    End Property

    Private Sub frmConfigureCircular_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim trigChn As Integer = -1
        Dim s As Double = 0.0
        Dim fs As Double = 0.0
        Dim slp As String = ""
        Dim ts As TimeSpan
        Dim preSeconds As Double = 0.0
        Dim postSeconds As Double = 0.0
        Dim counter As Integer = 0
        Dim trigFound As Boolean = False
        Dim sensorMaxLevel As Double
        Dim sensorMinLevel As Double
        Try
            ' Reads the stored lengths first so UpdateTriggerGroups at the end of load shows the
            ' device's current values.
            preTriggerLength = CType(currentDevice, Pribero.Trigger.ITrigger).PreTriggerLength
            postTriggerLength = CType(currentDevice, Pribero.Trigger.ITrigger).PostTriggerLength
            samplingInterval = currentDevice.SampleInterval
            ' Populate the channels drop down with enabled analog channels
            cmbTriggerChannel.Items.Clear()
            ' Combo entries are one-based channel numbers (Number + 1). Right after an Add, the
            ' new entry's index is Items.Count - 1, which selects the matching channel. That
            ' selection fires SelectedIndexChanged, which indexes Channels by the displayed number
            ' minus one.
            For Each myChn As Pribero.Channels.IChannel In currentDevice.Channels
                If myChn.Enabled = True Then
                    If TypeOf (myChn) Is Pribero.Channels.IDigital Then
                        ' Ignore digital channels for now
                    Else
                        cmbTriggerChannel.Items.Add(myChn.Number + 1)
                        If myChn.Number = CType(currentDevice, Pribero.Trigger.ITrigger).ChannelNumber Then
                            trigChn = myChn.Number
                            currentChannel = myChn
                            cmbTriggerChannel.SelectedIndex = cmbTriggerChannel.Items.Count - 1
                            trigFound = True
                        End If
                    End If
                    counter += 1
                End If
            Next
            ' In case that there is no previous trigger set
            If trigFound = False Then
                currentChannel = currentDevice.Channels(0)
                cmbTriggerChannel.SelectedIndex = 0
                CType(currentDevice, Pribero.Trigger.ITrigger).ChannelNumber = currentChannel.Number
                CType(currentDevice, Pribero.Trigger.ITrigger).ChannelIndex = 0
                CType(currentDevice, Pribero.Trigger.ITrigger).Enabled = 1
                CType(currentDevice, Pribero.Trigger.ITrigger).PreTriggerLength = 0
                CType(currentDevice, Pribero.Trigger.ITrigger).PostTriggerLength = 0
                CType(currentDevice, Pribero.Trigger.ITrigger).HysteresisValue = 0.0
                CType(currentDevice, Pribero.Trigger.ITrigger).Level = 0.0
                CType(currentDevice, Pribero.Trigger.ITrigger).Slope = 0
            End If

            ' Total scans kept per trigger; the pre and post counts are shown as whole numbers.
            scansToRecord = preTriggerLength + postTriggerLength
            fs = 2.0 * scansToRecord * cmbTriggerChannel.Items.Count + 1536.0
            txtPreTriggerLength.Text = CLng(preTriggerLength)
            txtPostTriggerLength.Text = CLng(postTriggerLength)
            Try
                s = scansToRecord * currentDevice.SampleInterval
            Catch ex As Exception
                Dim msg As String = ex.Message
            End Try
            ' Get slope and offset of trigger channel
            Dim m As Double = CType(currentChannel, ISensor).m
            Dim b As Double = CType(currentChannel, ISensor).b

            Dim maxLevel As Double = (32768 * m) + b
            Dim minLevel As Double = (-32768 * m) + b

            ' Fill Hysteresis dropdown box with values
            cmbHysteresis.Items.Clear()
            Dim val As Double
            ' Hysteresis values are raw counts, shown as |raw × m| to three decimals; for example,
            ' raw 40 with m = 0.0025 shows "0.100". The device's HysteresisValue is used as an
            ' index into this list, not as a magnitude.
            For Each val In CType(currentDevice, Pribero.Trigger.ITrigger).PossibleHysteresisValues
                Dim holder As Double = val
                Dim displayval As Double = Math.Abs(holder * m)
                cmbHysteresis.Items.Add(displayval.ToString("F3"))
            Next
            cmbHysteresis.SelectedIndex = CType(currentDevice, Pribero.Trigger.ITrigger).HysteresisValue
            lblUnits.Text = CType(currentChannel, ISensor).SensorUnits

            ' Initialize trigger fields
            lblHysteresisUnits.Text = CType(currentChannel, ISensor).SensorUnits
            ' The stored level is in raw counts and is converted to sensor units for display.
            txtTriggerLevel.Text = RoundValue((CType(currentDevice, Pribero.Trigger.ITrigger).Level * m) + b, 16)
            If CType(currentDevice, Pribero.Trigger.ITrigger).Slope = 1 Then
                rbSlopePos.Checked = True
            Else
                rbSlopeNeg.Checked = True
            End If
            If CType(currentDevice, Pribero.Trigger.ITrigger).ReArm = True Then
                chkRe_arm.Checked = True
            Else
                chkRe_arm.Checked = False
            End If
            ' Zero matches no group, so UpdateTriggerGroups refreshes all four groups.
            focusLevel = 0
            UpdateTriggerGroups()
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Function CalculateTriggerLevel(ByVal aChannel As IChannel, ByVal aTrigger As Pribero.Trigger.ITrigger) As Double
        Try

        Catch ex As Exception
            Dim errmsg As String = ex.Message
            logText = "Error in " & ex.TargetSite.Name & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
        Return 0.0
    End Function

    ''' <summary>
    ''' Validates the edited values, then copies them to myTrigger, the device and myHeader. A
    ''' failed check shows a message and returns before Me.Close, so the dialog stays open. An
    ''' exception is logged and the dialog still closes.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim idx As Integer
        Dim preTriggerLengthTemp As ULong
        Dim postTriggerLengthTemp As ULong
        Dim channelCount As Integer
        Dim m As Double
        Dim b As Double
        Dim triggerLevel As Integer
        Dim updatePeriod As Double
        Try
            ' Count the number of enabled channels
            channelCount = 0
            For Each chn As IChannel In currentDevice.Channels
                If chn.Enabled Then
                    channelCount += 1
                End If
            Next

            ' update the device's trigger parameters
            m = CType(currentDevice.Channels(Val(cmbTriggerChannel.Text) - 1), ISensor).m
            b = CType(currentDevice.Channels(Val(cmbTriggerChannel.Text) - 1), ISensor).b
            ' Size in bytes is scans × enabled channels × 2 bytes per sample, and each limit is
            ' UInt32.MaxValue; for example, 1,000,000 scans with 4 channels gives 8,000,000 bytes.
            updatePeriod = Val(txtPreTriggerLength.Text) * channelCount * 2

            If updatePeriod > UInt32.MaxValue Then
                MsgBox("Pretrigger length exceeds maximum limit", vbOKOnly)
                Exit Sub
            Else
                preTriggerLengthTemp = Val(txtPreTriggerLength.Text)
            End If

            updatePeriod = Val(txtPostTriggerLength.Text) * channelCount * 2
            If updatePeriod > UInt32.MaxValue Then
                MsgBox("Posttrigger length exceeds maximum limit", vbOKOnly)
                Exit Sub
            Else
                postTriggerLengthTemp = Val(txtPostTriggerLength.Text)
            End If

            ' The pre and post counts can each pass their own check yet exceed the limit together,
            ' so the sum is checked as well.
            updatePeriod = (Val(txtPreTriggerLength.Text) + Val(txtPostTriggerLength.Text)) * channelCount * 2
            If updatePeriod > UInt32.MaxValue Then
                MsgBox("File size exceeds maximum limit", vbOKOnly)
                Exit Sub
            End If

            ' Calculate a minimum update period of 1024 bytes or 512 2-byte values
            Dim divisor As ULong = Convert.ToUInt64((postTriggerLengthTemp + preTriggerLengthTemp) * channelCount * 2)
            ' Requires at least 2048 bytes in total. The message gives the minimum scans as
            ' ceil(1024 / channels); with 3 channels that is 342, since 342 × 3 × 2 = 2052 passes
            ' and 341 gives 2046, which fails.
            If updatePeriod < 2048 Then
                MsgBox("The combined number of Scans before trigger and Scans after trigger must be at least " & Math.Ceiling(1024 / channelCount) & " with " & channelCount.ToString & " channels enabled.")
                Exit Sub
            End If

            ' update trigger parameters in myTrigger object
            myTrigger.PreTriggerLength = preTriggerLengthTemp
            myTrigger.PostTriggerLength = postTriggerLengthTemp
            myTrigger.ChannelIndex = cmbTriggerChannel.SelectedIndex
            ' SelectedItem holds the channel number plus one, so subtracting one recovers the
            ' channel number.
            myTrigger.ChannelNumber = cmbTriggerChannel.SelectedItem - 1

            ' Converts the entered level from units back to raw counts, raw = (value − b) / m.
            ' Assigning to an Integer rounds the result before it is checked against the channel's
            ' data range; for example, 2.0 with m = 0.001 and b = 0 gives 2000.
            triggerLevel = ((Val(txtTriggerLevel.Text) - b) / m)
            If currentDevice.Channels(Val(cmbTriggerChannel.Text) - 1).DataRange.ContainsValue(triggerLevel) Then
            Else
                MsgBox("Trigger value is outside the input range of this channel.", vbOKOnly)
                Exit Sub
            End If
            ' And &HFFFFFFFC clears the two lowest bits, rounding the raw level down to a multiple
            ' of 4; for example, 2003 becomes 2000 and −3 becomes −4.
            myTrigger.Level = CInt(((Val(txtTriggerLevel.Text)) - b) / m) And (&HFFFFFFFC)
            myTrigger.Enabled = 1
            ' The hysteresis setting is stored as the list position whose text exactly matches the
            ' combo text.
            myTrigger.HysteresisValue = cmbHysteresis.FindStringExact(cmbHysteresis.Text)
            If rbSlopePos.Checked = True Then
                myTrigger.Slope = 1
            Else
                myTrigger.Slope = 0
            End If
            If chkRe_arm.Checked = True Then
                myTrigger.ReArm = True
            Else
                myTrigger.ReArm = False
            End If

            ' reconfigure trigger in currentDevice and myHeader
            CType(currentDevice, Pribero.Trigger.ITrigger).ReArm = chkRe_arm.Checked
            myHeader.RearmAfterTrigger = chkRe_arm.Checked
            CType(currentDevice, Pribero.Trigger.ITrigger).PreTriggerLength = preTriggerLengthTemp
            myHeader.PretriggerCount = preTriggerLengthTemp
            CType(currentDevice, Pribero.Trigger.ITrigger).PostTriggerLength = postTriggerLengthTemp
            myHeader.PostTriggerCount = postTriggerLengthTemp
            CType(currentDevice, Pribero.Trigger.ITrigger).ChannelIndex = cmbTriggerChannel.SelectedIndex
            ' The header's trigger channel comes from its ChannelInfo at the combo's position.
            ' This assumes ChannelInfo is ordered like the combo's entries.
            myHeader.TriggerChannel = myHeader.ChannelInfo.Item(cmbTriggerChannel.SelectedIndex).ChannelNumber
            CType(currentDevice, Pribero.Trigger.ITrigger).ChannelNumber = cmbTriggerChannel.SelectedItem - 1
            idx = CType(currentDevice, Pribero.Trigger.ITrigger).ChannelNumber

            CType(currentDevice, Pribero.Trigger.ITrigger).Enabled = 1
            ' Repeats the conversion and masking done for myTrigger.Level, so all three objects
            ' get the same raw level.
            CType(currentDevice, Pribero.Trigger.ITrigger).Level = CInt((Val(txtTriggerLevel.Text) - CType(currentDevice.Channels(Val(cmbTriggerChannel.Text) - 1), ISensor).b) / CType(currentDevice.Channels(Val(cmbTriggerChannel.Text) - 1), ISensor).m) And (&HFFFFFFFC)
            myHeader.TriggerLevel = CInt((Val(txtTriggerLevel.Text) - CType(currentDevice.Channels(Val(cmbTriggerChannel.Text) - 1), ISensor).b) / CType(currentDevice.Channels(Val(cmbTriggerChannel.Text) - 1), ISensor).m) And (&HFFFFFFFC)
            updatePeriod = 1
            CType(currentDevice, Pribero.Trigger.ITrigger).HysteresisValue = cmbHysteresis.SelectedIndex
            myHeader.HysteresisIndex = cmbHysteresis.SelectedIndex
            If rbSlopePos.Checked Then
                CType(currentDevice, Pribero.Trigger.ITrigger).Slope = 1
            Else
                CType(currentDevice, Pribero.Trigger.ITrigger).Slope = 0
            End If
            myHeader.TriggerSlope = CType(currentDevice, Pribero.Trigger.ITrigger).Slope
            If chkRe_arm.Checked Then
                CType(currentDevice, Pribero.Trigger.ITrigger).ReArm = True
            Else
                CType(currentDevice, Pribero.Trigger.ITrigger).ReArm = False
            End If
            myHeader.RearmAfterTrigger = CType(currentDevice, Pribero.Trigger.ITrigger).ReArm

        Catch ex As System.Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closes without copying anything, but defaults written by Load when no trigger channel
    ''' matched stay on the device.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub


    Private Sub txtPostTriggerLength_Leave(sender As Object, e As EventArgs) Handles txtPostTriggerLength.Leave
        ' Val yields 0 for non-numeric text, so leaving the box empty sets the post-trigger length
        ' to zero.
        postTriggerLength = Val(txtPostTriggerLength.Text)
        UpdateTriggerGroups()
    End Sub

    ''' <summary>
    ''' Recomputes the file-size label and refreshes every pre/post display except the one the user
    ''' is editing, as chosen by focusLevel.
    ''' </summary>
    Private Function UpdateTriggerGroups() As Integer
        Dim counter As Integer = 0
        Dim fileSize As Double
        Dim fileSizeString As String = ""
        Dim ts As TimeSpan
        Try
            ' Calculate filesize and display

            fileSize = 2 * (preTriggerLength + postTriggerLength) * cmbTriggerChannel.Items.Count + 1536
            If fileSize > 4294967296 Then
                MsgBox("Filesize exceeds the 4GB limit.")
                Exit Function
            End If
            ' The number string is used as the format and contains no placeholders, so the "0"
            ' argument has no effect and the text is just the kilobyte count.
            fileSizeString = String.Format((fileSize \ 1000).ToString, "0") & " KB"
            lblFileSize.Text = fileSizeString

            ' Update pre-trigger time
            If Not focusLevel = 1 Then
                ' Seconds are scans × interval; for example, 3600 scans at 0.5 s gives 1800 s,
                ' shown as 0 days, 0 hours, 30 minutes, 0 seconds.
                preTimeSpan = TimeSpan.FromSeconds(preTriggerLength * samplingInterval)
                lblPreDays.Text = preTimeSpan.Days.ToString
                lblPreHours.Text = preTimeSpan.Hours.ToString
                lblPreMinutes.Text = preTimeSpan.Minutes.ToString
                lblPreSeconds.Text = preTimeSpan.Seconds.ToString
            End If

            ' Update post-trigger time
            If Not focusLevel = 2 Then
                postTimeSpan = TimeSpan.FromSeconds(postTriggerLength * samplingInterval)
                lblPostDays.Text = postTimeSpan.Days.ToString
                lblPostHours.Text = postTimeSpan.Hours.ToString
                lblPostMinutes.Text = postTimeSpan.Minutes.ToString
                lblPostSeconds.Text = postTimeSpan.Seconds.ToString
            End If

            ' Update pre-trigger scans
            If Not focusLevel = 3 Then
                ' Lengths derived from the time spinners can be fractional; CInt rounds them to
                ' the nearest whole scan for display.
                txtPreTriggerLength.Text = CInt(preTriggerLength)
            End If

            ' Update post-trigger scans
            If Not focusLevel = 4 Then
                txtPostTriggerLength.Text = CInt(postTriggerLength)
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.NewLine & ex.Message & ControlChars.NewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
        Return counter
    End Function

    Private Sub txtPreTriggerLength_Leave(sender As Object, e As EventArgs) Handles txtPreTriggerLength.Leave
    End Sub

    Private Sub txtPostTriggerLength_TextChanged(sender As Object, e As EventArgs) Handles txtPostTriggerLength.TextChanged
        If focusLevel = 4 Then
            Try
                ' Unlike the other handlers, this assigns the text directly. Non-numeric text
                ' throws, the exception is swallowed, and the previous length is kept.
                postTriggerLength = txtPostTriggerLength.Text
                UpdateTriggerGroups()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub lblPreSeconds_ValueChanged(sender As Object, e As EventArgs) Handles lblPreDays.ValueChanged, lblPreMinutes.ValueChanged, lblPreSeconds.ValueChanged, lblPreHours.ValueChanged
        If focusLevel = 1 Then
            Try
                ' Total seconds from the spinners; for example, 0 days, 1 hour, 2 minutes, 3
                ' seconds gives 3723 s, which is 7446 scans at a 0.5 s interval.
                Dim pretrigSeconds As Double = (
                    (((((lblPreDays.Value * 24) + lblPreHours.Value) * 60) + lblPreMinutes.Value) * 60) + lblPreSeconds.Value)
                preTriggerLength = pretrigSeconds / samplingInterval
                UpdateTriggerGroups()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub lblPostSeconds_ValueChanged(sender As Object, e As EventArgs) Handles lblPostSeconds.ValueChanged, lblPostMinutes.ValueChanged, lblPostHours.ValueChanged, lblPostDays.ValueChanged
        If focusLevel = 2 Then
            Try
                ' Same conversion as for the pre-trigger spinners, but it sets the post-trigger
                ' length.
                Dim pretrigSeconds As Double = (
                    (((((lblPostDays.Value * 24) + lblPostHours.Value) * 60) + lblPostMinutes.Value) * 60) + lblPostSeconds.Value)
                postTriggerLength = pretrigSeconds / samplingInterval
                UpdateTriggerGroups()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub txtPreTriggerLength_TextChanged(sender As Object, e As EventArgs) Handles txtPreTriggerLength.TextChanged
        If focusLevel = 3 Then
            Try
                ' Val parses the leading number, so "12abc" gives 12 and empty text gives 0.
                preTriggerLength = Val(txtPreTriggerLength.Text)
                UpdateTriggerGroups()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Each Enter handler marks its group as the one being edited, which enables that group's
    ''' change handler.
    ''' </summary>
    Private Sub lblPreSeconds_Enter(sender As Object, e As EventArgs) Handles lblPreSeconds.Enter, lblPreMinutes.Enter, lblPreHours.Enter, lblPreDays.Enter
        focusLevel = 1
    End Sub

    Private Sub lblPostSeconds_Enter(sender As Object, e As EventArgs) Handles lblPostSeconds.Enter, lblPostHours.Enter, lblPostMinutes.Enter, lblPostDays.Enter
        focusLevel = 2
    End Sub

    Private Sub txtPreTriggerLength_Enter(sender As Object, e As EventArgs) Handles txtPreTriggerLength.Enter
        focusLevel = 3
    End Sub

    Private Sub txtPostTriggerLength_Enter(sender As Object, e As EventArgs) Handles txtPostTriggerLength.Enter
        focusLevel = 4
    End Sub

    ''' <summary>
    ''' On a channel change, rebuilds the hysteresis list with the new channel's scale. It also
    ''' re-shows the stored raw level in that channel's units, so the same raw level can read as a
    ''' different value.
    ''' </summary>
    Private Sub cmbTriggerChannel_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTriggerChannel.SelectedIndexChanged
        Dim m As Double = CType(currentDevice.Channels(Val(cmbTriggerChannel.Text) - 1), ISensor).m
        Dim b As Double = CType(currentDevice.Channels(Val(cmbTriggerChannel.Text) - 1), ISensor).b
        ' Fill Hysteresis dropdown box with values
        cmbHysteresis.Items.Clear()
        For Each val As Double In CType(currentDevice, Pribero.Trigger.ITrigger).PossibleHysteresisValues
            Dim holder As Double = val
            Dim displayval As Double = Math.Abs(holder * m)
            cmbHysteresis.Items.Add(displayval.ToString("F3"))
        Next
        cmbHysteresis.SelectedIndex = CType(currentDevice, Pribero.Trigger.ITrigger).HysteresisValue

        ' Set units labels
        lblUnits.Text = myTrigger.Units
        lblHysteresisUnits.Text = myTrigger.Units

        ' Set current trigger level
        txtTriggerLevel.Text = RoundValue((CType(currentDevice, Pribero.Trigger.ITrigger).Level * m) + b, 16)
        lblUnits.Text = CType(currentDevice.Channels(Val(cmbTriggerChannel.Text) - 1), ISensor).SensorUnits
        lblHysteresisUnits.Text = CType(currentDevice.Channels(Val(cmbTriggerChannel.Text) - 1), ISensor).SensorUnits
    End Sub

End Class
