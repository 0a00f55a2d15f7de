' Sets up a standalone recording run on the current device from this form's controls, then writes
' that setup to the device. The Configure button's handler calls PrepareDevice, which checks the
' channel selection, sample interval and trigger settings against the device, fills the shared
' myHeader and then myByteArray, and returns 0 or -1. Only on 0 does the handler send the 1536
' header bytes, commit them, and send the timestamp, timed-storage and re-arm commands.
' currentDevice, myHeader and myByteArray are shared form state, so PrepareDevice must run before
' any header byte is written. Each per-channel button opens a modal analog-channel dialog on the
' chosen channel.
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.Pribero.Storage
Imports WindowsApplication1.Pribero.Trigger

Partial Public Class frmStandaloneSetup
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region

#Region "Methods"
    ''' <summary>
    ''' Format the number for display in engineering notation
    ''' </summary>
    ''' <param name="input">number to be converted</param>
    ''' <returns>converted number

    Private Function EngineeringNotation(ByVal input As Double) As String

        ' Stays empty if an exception is caught, so callers then get an empty string.
        Dim output As String = ""
        Try
            ' The decimal exponent picks the unit: 0.0025 gives about -2.6, so "2.5 ms"; 0.00005
            ' gives about -4.3, so "50 µs". Zero gives negative infinity and NaN compares false,
            ' so both fall to plain seconds, as do values of 1 s or more and values below 1 µs.
            Dim exp As Double = Math.Log10(Math.Abs(input))
            If (exp >= -3 And exp < 0) Then
                output = (input * 1000).ToString() + " ms"
            ElseIf (exp >= -6 And exp < -3) Then
                output = (input * 1000000).ToString() + " µs"
            Else
                output = input.ToString() + " s"
            End If

        Catch ex As Exception
            ' Errors are written to the shared log file and not raised; nothing is shown to the
            ' user.
            Dim msg As String = ex.Message
            logText = "Error in " & ex.TargetSite.Name & ControlChars.NewLine _
            & ex.Message & ControlChars.NewLine _
            & ex.StackTrace()
            SaveToLogFile(logFileName, logText)
        End Try

        Return output
    End Function

    ''' <summary>
    ''' Configure the specified analog channel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>Reads the channel index from the Tag of the button that
    ''' was clicked. Calls the method ConfigureAnalogChannel to display a
    ''' dialog to the end user and set parameters</remarks>
    Private Sub btnConfigAnalog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfigAnalog8.Click, btnConfigAnalog7.Click, btnConfigAnalog6.Click, btnConfigAnalog5.Click, btnConfigAnalog4.Click, btnConfigAnalog3.Click, btnConfigAnalog2.Click, btnConfigAnalog1.Click

        Dim analogChannelString As String = ""
        Dim analogChannelNumber As Integer = 0

        ' The button's Tag holds the channel's index into currentDevice.Channels; a Tag that is
        ' not numeric makes CInt throw, and nothing here catches it.
        analogChannelString = CInt(CType(sender, Button).Tag)
        ' ConfigureAnalogChannel always returns 0, and the value is not used afterwards.
        analogChannelNumber = ConfigureAnalogChannel(currentDevice.Channels(CInt(analogChannelString)))
    End Sub

    Private Function ConfigureAnalogChannel(ByVal myChannel As IChannel) As Integer

        ' Uses the default instance of the dialog form, so the channel is handed over through its
        ' Channel property before it is shown; any edits are made on that channel object, not
        ' returned.
        frmConfigAnalogChannel.Channel = myChannel

        ' ShowDialog blocks until the dialog closes; its result is ignored and 0 is returned
        ' whatever the user chose.
        frmConfigAnalogChannel.ShowDialog()

        Return 0

    End Function

#End Region

#Region "Event Handlers"

    Private Sub btnConfigureDevice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfigureDevice.Click

        Dim intCallReturn As Integer
        Dim i As Integer = Nothing
        Dim j As Integer

        Dim dblSampleInterval As Double
        Dim response As String
        Dim logChan0Text As String = ""

        Dim AnySelected As Boolean = False
        Dim TrigEnableResponse As Integer = 0

        Dim TrigChanSelected As Boolean = False
        Dim NumEnabledChan As Integer = 0

        Try

            ' Both buttons stay disabled while the device is being written, and every exit path
            ' below turns them back on.
            btnConfigureDevice.Enabled = False
            btnCancel.Enabled = False

            ' reset i
            i = 0

            ' Set the Ending address 
            SetRecordTime(myHeader)

            ' Try to prepare the device for configuration
            j = PrepareDevice()
            ' PrepareDevice returns 0 on success and -1 on failure; False converts to 0, so any
            ' failure leaves here before any header byte is written. PrepareDevice has already
            ' shown its own message, except when it failed on a caught exception.
            If j <> False Then
                btnCancel.Enabled = True
                btnConfigureDevice.Enabled = True
                intCallReturn = i
                Exit Sub
            End If

            ' Sends the 1536 header bytes that PrepareDevice placed in myByteArray, one byte per
            ' call, stopping at the first -1; bytes already written stay on the device.
            For i = 0 To 1535
                j = WriteHeaderByte(currentDevice.Connection, i, myByteArray(i))
                If j = -1 Then
                    MsgBox("Device failed to load configuration.")
                    btnCancel.Enabled = True
                    btnConfigureDevice.Enabled = True
                    Exit Sub
                End If
            Next

            ' Commit the header to the device.
            j = WriteHeaderByte(currentDevice.Connection, myConstants.COMMIT_HEADER_INDEX, myByteArray(0))

            ' The commit call uses a special index, not a header position; the byte passed with it
            ' is just myByteArray(0).
            If j = -1 Then
                MsgBox("Device failed to load configuration.")
                btnCancel.Enabled = True
                btnConfigureDevice.Enabled = True
                Exit Sub
            End If

            'set whether device timestamp is using UTC or local time
            If chkLocalTime.Checked Then
                ' Setting device to UL3 or UL4 so time stamp in tim files is local time
                CType(currentDevice, ITimedStorage).UTCFlag = True
                ' Checked local time sets UTCFlag True and sends "info L 0"; unchecked sets False
                ' and sends "info L 1". The casts to ITimedStorage here and to ITrigger below
                ' throw on a device without those interfaces, which lands in the Catch after the
                ' header is already committed. Responses are kept but not checked.
                response = currentDevice.SendCommandWithEcho("info L 0", 0, 200)
            Else
                ' Setting device to UL3 or UL4 so time stamp in tim files is UTC time
                CType(currentDevice, ITimedStorage).UTCFlag = False
                response = currentDevice.SendCommandWithEcho("info L 1", 0, 200)
            End If


            ' set whether device will store to disk or continue accumulating data if storage rate cannot be maintained
            If chkTimedStorage.Checked Then
                ' The same ud_dtr setting was already sent by PrepareDevice; here it is sent again
                ' after the commit.
                response = currentDevice.SendCommandWithEcho("ud_dtr 1", 0, 100)
            Else
                response = currentDevice.SendCommandWithEcho("ud_dtr 0", 0, 100)
            End If

            ' ReArm is read from the device object, not from a control on this form.
            If CType(currentDevice, ITrigger).ReArm Then
                response = currentDevice.SendCommandWithEcho("ud_cfgwr rearm 1", 0, 100)
            Else
                response = currentDevice.SendCommandWithEcho("ud_cfgwr rearm 0", 0, 100)
            End If

            ' Notify the user that the device has been configured
            MsgBox("Device was configured successfully.")

            ' If the user is using the 8b module then save this data to the
            ' device as well. This will establish the 'mapping' between the unique states of
            ' the 8b module and the log files that are created.
            If TypeOf (currentDevice.Channels(0)) Is I8BModule Then
                ' Runs only after the success message, and a negative result just shows a warning;
                ' the form still closes.
                j = Save8bToDevice(currentDevice, i8bModuleList)

                If j < 0 Then
                    MsgBox("8b module index was not saved properly")
                End If
            End If

        Catch ex As Exception
            ' Any exception logs its details, tells the user, re-enables the buttons and returns
            ' with the form still open so the settings can be changed.
            Dim msg As String = ex.Message
            logText = "Error in " & ex.TargetSite.Name & ControlChars.NewLine _
            & ex.Message & ControlChars.NewLine _
            & ex.StackTrace()
            SaveToLogFile(logFileName, logText)
            MsgBox("Device failed to load configuration.")
            btnCancel.Enabled = True
            btnConfigureDevice.Enabled = True
            Exit Sub
        End Try

        ' This runs after success, so the form closes once the device is configured.
        btnCancel.Enabled = True
        btnConfigureDevice.Enabled = True

        ' Reached only on success; i is 1536 here because the write loop ran to completion.
        intCallReturn = i
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns 0 when myHeader and myByteArray are ready to write and -1 otherwise. Each check that
    ''' fails shows its own message first, while an exception is only logged. The sample interval
    ''' reaches the device before the trigger checks, so a later failure still leaves it changed.
    ''' </summary>
    Private Function PrepareDevice() As Integer

        Dim returnValue As Integer

        Dim intHeaderEndAddress As Integer
        Dim LogPath As String
        Dim j As Integer = 0
        Dim dblSampleInterval As Double
        Dim actualSampleRate As Double
        Dim response As String
        Dim logChan0Text As String = ""
        Dim AnySelected As Boolean = False
        Dim trigChanID As Integer = 0
        Dim TrigEnableResponse As Integer

        Dim TrigChanSelected As Boolean = False
        Dim EnabledChanCount As Integer = 0
        Dim NumEnabledIChanCount As Integer = 0

        Try

            ' Counts every enabled channel, digital ones included; this count becomes the header's
            ' ChannelCount and feeds the throughput and scan-count limits below.
            For Each chan As IChannel In currentDevice.Channels
                If chan.Enabled Then EnabledChanCount += 1
            Next

            If EnabledChanCount <= 0 Then
                MsgBox("No Channels Selected")
                returnValue = -1
                Return returnValue
            End If

            myHeader.ChannelCount = CShort(EnabledChanCount)

            ' Check and set the sample interval variable
            dblSampleInterval = CDbl(Math.Round(Val(txtSampleRate.Text) * (10 ^ (cmbIntervalUnits.SelectedIndex * (-3))), 9))
            ' The text is scaled by 10^(-3 × unit index): index 0 is seconds, 1 multiplies by
            ' 0.001 and 2 by 0.000001, so "250" with index 1 gives 0.25. With no unit selected the
            ' index is -1 and the factor is 1000. Val reads leading digits and yields 0 for text
            ' that is not a number. Rounding keeps nine decimal places.
            actualSampleRate = CDbl(Math.Round(Val(txtSampleRate.Text) * (10 ^ (cmbIntervalUnits.SelectedIndex * (-3))), 9))

            ' An interval outside the device's range skips every check below and goes straight to
            ' the Else rejection.
            If currentDevice.SampleIntervalRange.ContainsValue(dblSampleInterval) Then
                ' The shortest allowed interval is the enabled channel count divided by
                ' MaxThroughput: with 4 channels and a MaxThroughput of 4000, anything under 0.001
                ' s is rejected. The cast throws on a device without IStorage, ending in the Catch
                ' with -1.
                If dblSampleInterval < (EnabledChanCount / (CType(currentDevice, IStorage)).MaxThroughput) Then
                    logChan0Text = "The sample interval specified is outside the allowable range. "
                    Dim msgOut As MsgBoxResult
                    msgOut = MsgBox(logChan0Text)
                    returnValue = -1
                    Return returnValue
                End If

                ' This test reads the CSV/FL3 radio buttons directly. They are applied to
                ' myHeader further down, after the interval has been checked.
                If rbCSVformat.Checked Then
                    ' CSV logging has a fixed lower bound of 0.001 s whatever the device minimum
                    ' is; FL3 uses the device's own Minimum.
                    If dblSampleInterval < 0.001 Or dblSampleInterval > currentDevice.SampleIntervalRange.Maximum Then
                        logChan0Text = "The sample interval specified is outside the allowable range. "
                        Dim msgOut As MsgBoxResult
                        msgOut = MsgBox(logChan0Text)
                        returnValue = -1
                        Return returnValue
                    End If
                Else
                    If dblSampleInterval < currentDevice.SampleIntervalRange.Minimum Or dblSampleInterval > currentDevice.SampleIntervalRange.Maximum Then
                        logChan0Text = "The sample interval specified is outside the allowable range. "
                        Dim msgOut As MsgBoxResult
                        msgOut = MsgBox(logChan0Text)
                        returnValue = -1
                        Return returnValue
                    End If
                End If

                ' The device may store a different interval from the one requested, so it is read
                ' back and compared; OK accepts the device's value and Cancel aborts with -1.
                currentDevice.SetSampleInterval(dblSampleInterval)

                actualSampleRate = currentDevice.GetSampleInterval()
                If dblSampleInterval <> actualSampleRate Then
                    logChan0Text = "The sample interval specified is not possible. " _
                    & "WelroVan dashboard has set your sample interval to " _
                    & EngineeringNotation(actualSampleRate) & _
                    ". Click the Cancel button to go back and change your " _
                    & "sample interval or click OK to keep the interval at " _
                    & EngineeringNotation(actualSampleRate) & "."
                    Dim msgOut As MsgBoxResult
                    msgOut = MsgBox(logChan0Text, MsgBoxStyle.OkCancel)
                    If msgOut = MsgBoxResult.Cancel Then
                        returnValue = -1
                        Return returnValue
                    End If
                End If
            Else
                MsgBox("The sample interval specified is outside the allowable range.")
                returnValue = -1
                Return returnValue
            End If


            ' Set the storage mode (OPTIONAL CSV AND FL3 LOGGING 
            If rbCSVformat.Checked Then
                ' User selected CSV format
                myHeader.FileStorageMode = 0 'set mode to log file
            Else
                ' User selected FL3 format, either non triggered or triggered
                myHeader.FileStorageMode = 1  'set mode to Flash Write
            End If

            ' Detect the trigger mode and act accordingly
            If rbNonTriggerMode.Checked Then
                ' User has selected a non-triggered mode
                intHeaderEndAddress = 1156
                ' Non-triggered mode uses a header end of 1156 and turns circular recording off;
                ' both triggered branches below use 1536.
                myHeader.CircularRecordState = 0

            ElseIf rbTriggerMode.Checked Then

                For Each chan As IChannel In currentDevice.Channels
                    If chan.Enabled Then
                        If TypeOf chan Is IDigital Then
                            ' Digital channels leave the count unchanged, so only enabled
                            ' non-digital channels count toward the one that trigger mode
                            ' requires.
                            NumEnabledIChanCount = NumEnabledIChanCount
                        Else
                            NumEnabledIChanCount += 1
                        End If
                        ' Matches on myTrigger's channel number, while the header fill further
                        ' down matches on the device's ITrigger channel number.
                        If chan.Number = myTrigger.ChannelNumber Then TrigChanSelected = True
                    End If
                Next

                If NumEnabledIChanCount = 0 Then
                    MsgBox("Trigger mode requires at least 1 Analog channel enabled.")
                    returnValue = -1
                    Return returnValue
                End If

                If Not TrigChanSelected Then
                    MsgBox("Trigger channel doesn't exist in currently enabled channels. ")
                    returnValue = -1
                    Return returnValue
                End If

                ' There was no error detecting the trigger channel
                ' User has selected a triggered mode
                intHeaderEndAddress = 1536
                myHeader.CircularRecordState = 1
            Else
                ' Default to a triggered mode.

                intHeaderEndAddress = 1536
                ' Any other selection, such as circular mode, gets the triggered header size and
                ' circular state without the channel checks above.
                myHeader.CircularRecordState = 1
            End If

            ' The header end goes into bytes 6 and 7 low byte first: 1156 is 0x0484, giving 0x84
            ' then 0x04; 1536 is 0x0600, giving 0x00 then 0x06.
            myHeader.HeaderSize = CUShort(intHeaderEndAddress And &HFFFF)
            myByteArray(6) = CByte(intHeaderEndAddress And &HFF)
            myByteArray(7) = CByte((intHeaderEndAddress And &HFF00) >> 8)

            ' set the correct device sample interval 
            dblSampleInterval = CDbl(Math.Round(Val(txtSampleRate.Text) * (10 ^ (cmbIntervalUnits.SelectedIndex * (-3))), 9))

            ' The interval is recomputed from the text, so the requested value, not the one read
            ' back earlier, is sent again; the value read back here is not compared or shown.
            If (currentDevice.SampleIntervalRange.ContainsValue(dblSampleInterval)) Then
                currentDevice.SetSampleInterval(dblSampleInterval)
                dblSampleInterval = currentDevice.GetSampleInterval()

            Else
                MsgBox("Invalid sample rate")
                returnValue = -1
                Return returnValue
            End If

            If TypeOf (currentDevice) Is ITrigger Then

                If rbTriggerMode.Checked Or rbCircularMode.Checked Then
                    For Each chan As IChannel In currentDevice.Channels
                        ' Only enabled analog-voltage channels advance trigChanID, so it is the
                        ' trigger channel's position among them: with enabled analog channels
                        ' numbered 0, 2 and 5 and trigger channel 5, the source index is 2.
                        If TypeOf chan Is IAnalogVoltage Then
                            If chan.Enabled Then
                                If chan.Number = CType(currentDevice, ITrigger).ChannelNumber Then
                                    myHeader.triggerMode = 3 * CType(currentDevice, ITrigger).Enabled
                                    myHeader.PretriggerCount = CType(currentDevice, ITrigger).PreTriggerLength
                                    myHeader.PostTriggerCount = CType(currentDevice, ITrigger).PostTriggerLength
                                    myHeader.HysteresisIndex = CType(CType(currentDevice, ITrigger).HysteresisValue, Byte)
                                    myHeader.TriggerLevel = CType(CType(currentDevice, ITrigger).Level, Integer)
                                    myHeader.TriggerSlope = CByte(CType(currentDevice, ITrigger).Slope)
                                    myHeader.TriggerChannelSource = CByte(trigChanID)

                                    ' The device gets the same position index as the header, not
                                    ' the channel number.
                                    CType(currentDevice, ITrigger).ChannelIndex = trigChanID
                                    TrigChanSelected = True
                                End If
                                trigChanID += 1
                            End If
                        End If
                    Next


                    ' ChannelCount times pre- plus post-trigger scans must reach 1024 samples:
                    ' with 3 channels at least ceiling(1024/3) = 342 scans are needed. The upper
                    ' test is done in Long so that the product cannot overflow Integer.
                    If (myHeader.ChannelCount * (myHeader.PretriggerCount + myHeader.PostTriggerCount)) < 1024 Then
                        MsgBox("The minimum number of Scans to record must be no less than " & Math.Ceiling(1024 / myHeader.ChannelCount) & " with " & myHeader.ChannelCount.ToString() & " channels enabled.")
                        returnValue = -1
                        Return returnValue
                    ElseIf (CLng(myHeader.ChannelCount) * (CLng(myHeader.PretriggerCount) + CLng(myHeader.PostTriggerCount))) > 2147482880L Then
                        MsgBox("The maximum number of Scans to record must be no greater than " & Math.Floor(2147482880.0 / myHeader.ChannelCount) & " with " & myHeader.ChannelCount.ToString() & " channels enabled.")
                        returnValue = -1
                        Return returnValue
                    ElseIf TrigChanSelected Then
                    Else
                        ' In trigger mode TrigChanSelected was already set by the earlier loop
                        ' over all enabled channels; in circular mode only the analog-voltage
                        ' match above sets it.
                        MsgBox("Trigger channel doesn't exist in currently enabled channels.")
                        returnValue = -1
                        Return returnValue
                    End If

                Else
                    ' Outside trigger and circular mode the device's trigger settings are zeroed;
                    ' the header's trigger fields are not touched here.
                    CType(currentDevice, ITrigger).ChannelIndex = 0
                    CType(currentDevice, ITrigger).Enabled = 0
                    CType(currentDevice, ITrigger).PreTriggerLength = 0
                    CType(currentDevice, ITrigger).PostTriggerLength = 0
                    CType(currentDevice, ITrigger).HysteresisValue = 0
                    CType(currentDevice, ITrigger).Level = 0
                    CType(currentDevice, ITrigger).Slope = 0
                End If

            Else
            End If

            ' bRecordOnPowerUp is form state, not a control read here; the flag goes to the
            ' header, to the device by command, and to the IStorage object when the device
            ' implements it.
            If bRecordOnPowerUp Then
                myHeader.RecordOnPowerUp = True
                response = currentDevice.SendCommandWithEcho("ud_pwronrecord 1", 1, 100)
                If TypeOf (currentDevice) Is IStorage Then
                    CType(currentDevice, IStorage).RecordOnPowerUp = True
                Else
                End If
            Else
                myHeader.RecordOnPowerUp = False
                response = currentDevice.SendCommandWithEcho("ud_pwronrecord 0", 1, 100)
                If TypeOf (currentDevice) Is IStorage Then
                    CType(currentDevice, IStorage).RecordOnPowerUp = False
                Else
                End If
            End If

            ' set whether device will store to disk or continue accumulating data if storage rate cannot be maintained
            If chkTimedStorage.Checked Then
                ' This is the last device command. The header is then turned into myByteArray,
                ' which must follow every myHeader change above because the click handler writes
                ' that array as it stands.
                response = currentDevice.SendCommandWithEcho("ud_dtr 1", 0, 100)
            Else
                ' When unchecked this sends ud_dtr 0 with 1 as the second argument, while the
                ' click handler sends the same command with 0.
                response = currentDevice.SendCommandWithEcho("ud_dtr 0", 1, 100)
            End If

            ' Fill in the myByteArray with the header data.
            MyDeviceHeaderToArray(currentDevice, myByteArray)
            ' Successful.

            returnValue = 0
        Catch ex As Exception
            ' The exception is only logged; the caller re-enables its buttons and returns without
            ' any message, so on this path the user sees none.
            Dim msg As String = ex.Message
            logText = "Error in " & ex.TargetSite.Name & ControlChars.NewLine _
            & ex.Message & ControlChars.NewLine _
            & ex.StackTrace()
            SaveToLogFile(logFileName, logText)
            returnValue = -1
        End Try

        Return returnValue

    End Function

#End Region


End Class
