' These form members write header reference files and load a WHC header into the setup form and
' the connected device. The SaveReferenceFile overloads that take bytes or a WHCHeader create or
' overwrite the target file and return 0. On an exception they log it through SaveToLogFile and
' return -1. UpdateForm works in passes over currentDevice.Channels and the two group boxes: it
' counts channel kinds, enables controls by Tag, disables every device channel, re-enables and
' configures the channels named in the header, then copies interval, storage, trigger and format
' settings to the device and the controls. Controls are tied to channels only through their Tag,
' which must convert to a channel number, and some settings are read from the form's myHeader
' field rather than from the header passed in.
Imports System.IO
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero
Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.Pribero.Storage
Imports WindowsApplication1.Pribero.Trigger

Partial Public Class frmStandaloneSetup
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes myByteArray unchanged, then a block of zero bytes sized from its first byte. An empty
    ''' array throws at myByteArray(0), which runs before the Try, so the caller gets the exception
    ''' instead of -1.
    ''' </summary>
    Private Function SaveReferenceFile(myByteArray As Byte(), FileToSave As String) As Int32

        Dim myHeaderFileName As String
        Dim myChanInfoByteArray As Byte()
        Dim currentDevice As IDevice
        Dim aWDHHeader As Header.WDHHeader

        myHeaderFileName = FileToSave
        Dim ReturnValue As Boolean
        Dim myPaddedFileSize As Int32
        Dim aoFileStream As FileStream
        Dim aByteArray As Byte()
        Dim myChannelCount As Int32
        Dim myChanneInfoArray() As Byte


        ReturnValue = False

        ' ReDim takes an upper bound, so the block holds twice the first byte in zeros. A first
        ' byte of 3 gives 5 here and 6 zero bytes; a first byte of 0 gives -1, which is clamped to
        ' 0, so one zero byte is still written.
        myPaddedFileSize = (myByteArray(0) * 2) - 1
        If myPaddedFileSize < 0 Then
            myPaddedFileSize = 0
        End If
        ReDim aByteArray(myPaddedFileSize)


        Try

            'Create a new file
            myChannelCount = myByteArray.Count()
            ' FileMode.Create truncates an existing file of this name, so a shorter header leaves
            ' none of the old file's bytes behind.
            aoFileStream = New FileStream(myHeaderFileName, FileMode.Create)

            'Now write it to the header file
            aoFileStream.Write(myByteArray, 0, myByteArray.Length)
            'Now add another block to sync up this file with the one on the device.
            'This block represents the rest of the WHCHeader data
            aoFileStream.Write(aByteArray, 0, aByteArray.Length)

            aoFileStream.Close()

            SaveReferenceFile = 0

        Catch ex As Exception

            ' logText and logFileName belong to the form and are shared by every handler;
            ' TargetSite names the method in which the exception was thrown.
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1

        End Try

    End Function
    Private Function SaveReferenceFile(currentDevice As IDevice, FileToSave As String) As Int32

        Dim myHeaderFileName As String
        Dim aWDHHeader As Header.WDHHeader
        Dim ReturnValue As Boolean = False

        myHeaderFileName = ""


        Try

            SaveReferenceFile = 0

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1

        End Try
    End Function
    ''' <summary>
    ''' Sets the header's data size to one scan before it is serialised with
    ''' Header.WHCHeaderToFileArray, and writes only that array to FileToSave.
    ''' </summary>
    Private Function SaveReferenceFile(currentHeader As WHCHeader, FileToSave As String) As Int32

        Dim myHeaderFileName As String
        Dim myByteArray() As Byte
        Dim currentDevice As IDevice

        myHeaderFileName = FileToSave
        Dim ReturnValue As Boolean = False

        Dim aoFileStream As FileStream

        Try


            ' Any positive CircularRecordState marks the header as circular, which also sets
            ' NextDataLocation below.
            If currentHeader.CircularRecordState > 0 Then
                ReturnValue = True
            End If


            If ReturnValue Then
                currentHeader.DataSize = currentHeader.ChannelCount * 2
                ' DataSize is two bytes per channel, so this ratio is 1 whenever ChannelCount is
                ' nonzero. For example, 4 channels give DataSize 8 and NextDataLocation 8 / 8 = 1.
                currentHeader.NextDataLocation = currentHeader.DataSize / (currentHeader.ChannelCount * 2)
                ' Both branches set DataSize the same way before converting, so the two files
                ' differ only in NextDataLocation.
                myByteArray = Header.WHCHeaderToFileArray(currentHeader)
            Else
                currentHeader.DataSize = currentHeader.ChannelCount * 2
                myByteArray = Header.WHCHeaderToFileArray(currentHeader)
            End If


            'Create a new file
            aoFileStream = New FileStream(myHeaderFileName, FileMode.Create)

            'Now write it to the header file
            aoFileStream.Write(myByteArray, 0, myByteArray.Length)

            aoFileStream.Close()

            SaveReferenceFile = 0

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1

        End Try

    End Function
    Private Function SaveReferenceFile(currentHeader As Header.WDHHeader, FileToSave As String) As Int32

        Dim myHeaderFileName As String
        Dim currentDevice As IDevice


        myHeaderFileName = ""


        Try

            SaveReferenceFile = 0

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1

        End Try

    End Function
    ''' <summary>
    ''' Returns 0 on success and -1 after an error, which is shown and logged; the form and device
    ''' may then be partly updated. The device must implement IStorage and ITrigger,
    ''' or the casts below throw.
    ''' </summary>
    Private Function UpdateForm(ByVal aHeader As WHCHeader) As Int32
        '--------------------------------------------------------------------
        UpdateForm = 0

        ' The analog and digital counts come from the first pass. The analog count decides which
        ' GroupBox1 controls are enabled, and the digital count decides whether the device is
        ' queried for IODirection. myEnabledChannelCount grows once for each header entry matched
        ' to a check box in either group box and scales the lower interval limit in the range
        ' label.
        Dim myAnalogVoltageChannelCount As Int32 = 0
        Dim myDigitalChannelCount As Int32 = 0
        Dim myEnabledChannelCount As Int32 = 0
        Dim myEnabledChannelNumber As Int32 = 0

        Dim sg As Double = 0
        Dim IsTemperatureChannel As Boolean = False
        Dim aStringArray() As String
        Dim chanInfoString As String = Nothing
        Dim myLabelText As String

        Try


            'First, set the limits for the channel check box for the sample rates that have been selected now
            For Each aChannel As IChannel In currentDevice.Channels

                'Check each available channel type for each channel that is enabled
                For Each selectedType In aChannel.SupportedTypes

                    ' An instance of the first supported type is created, and the channel is
                    ' classed by that type and counted once. That type needs a public
                    ' parameterless constructor.
                    Dim testChannel As IChannel = Activator.CreateInstance(aChannel.SupportedTypes.Item(0))
                    'The the first type available that we can find

                    If (GetType(IAnalogVoltage).IsAssignableFrom(testChannel.GetType)) Then
                        myAnalogVoltageChannelCount = myAnalogVoltageChannelCount + 1
                    ElseIf (GetType(IDigital).IsAssignableFrom(testChannel.GetType)) Then
                        myDigitalChannelCount = myDigitalChannelCount + 1
                    End If
                    testChannel = Nothing
                    ' Exit For ends the inner loop after its first pass, so a channel whose
                    ' SupportedTypes is empty is not counted at all.
                    Exit For
                Next
            Next aChannel

            'first disable all of the voltage channels
            For Each myThingee As Control In GroupBox1.Controls
                ' Tags are compared as integers with the analog count. With 4 analog channels,
                ' tags 0 to 3 are enabled and higher tags are disabled. Controls other than check
                ' boxes and buttons are untouched, and a Tag that cannot convert to an integer
                ' throws into the Catch.
                If (myThingee.GetType = GetType(System.Windows.Forms.CheckBox)) Or (myThingee.GetType = GetType(System.Windows.Forms.Button)) Then
                    If CInt(myThingee.Tag) < myAnalogVoltageChannelCount Then
                        myThingee.Enabled = True
                    Else
                        myThingee.Enabled = False
                    End If
                End If
            Next ' myThingee

            ' Every GroupBox2 control starts disabled and hidden. Only check boxes matching an
            ' IDigital channel number and combo boxes matching an IFrequency channel number are
            ' shown again, so other control types here stay hidden.
            For Each myThingee As Control In GroupBox2.Controls
                'first disable all of the temperature channels
                myThingee.Enabled = False
                myThingee.Visible = False

                If myThingee.GetType = GetType(System.Windows.Forms.CheckBox) Then
                    For Each AnyChannel In currentDevice.Channels
                        If TypeOf AnyChannel Is IDigital Then
                            If (CInt(myThingee.Tag) = AnyChannel.Number) Then
                                myThingee.Enabled = True
                                myThingee.Visible = True
                            Else
                                Continue For
                            End If
                        End If
                    Next AnyChannel
                End If

                If myThingee.GetType = GetType(System.Windows.Forms.ComboBox) Then
                    For Each AnyChannel In currentDevice.Channels
                        If (TypeOf AnyChannel Is IFrequency) Then
                            If (CInt(myThingee.Tag) = AnyChannel.Number) Then
                                myThingee.Enabled = True
                                myThingee.Visible = True
                                'Next set the frequency range
                                If TypeOf AnyChannel Is IFrequency Then
                                    ' The list is rebuilt with one "<maximum> Hz" entry per
                                    ' supported range, in the order the channel yields them.
                                    DirectCast(myThingee, ComboBox).Items.Clear()
                                    For Each aRange As Range(Of Double) In DirectCast(AnyChannel, IFrequency).SupportedFrequencyRanges
                                        DirectCast(myThingee, ComboBox).Items.Add(CStr(aRange.Maximum) & " Hz")
                                    Next aRange
                                End If
                            Else
                                Continue For
                            End If
                        End If
                    Next AnyChannel
                End If
            Next ' myThingee

            'First disable all of the existing channels
            For Each aDeviceChannel In currentDevice.Channels
                ' Every device channel is cleared here, while the loops below enable them by
                ' channel number.
                aDeviceChannel.Enabled = False
            Next aDeviceChannel

            ' Get the annotations
            For Each chanInfo As ChannelInfo In aHeader.ChannelInfo
                ' Annotations are joined with null characters. VB's & treats the initial Nothing
                ' as empty, and TrimEnd removes every trailing separator, so trailing empty
                ' annotations drop out of the split: "A", "", "" yields a one-element array.
                chanInfoString = chanInfoString & chanInfo.UserAnnotation & vbNullChar
            Next chanInfo
            chanInfoString = chanInfoString.TrimEnd(vbNullChar)
            aStringArray = chanInfoString.Split(vbNullChar)

            For Each myThingee As Control In GroupBox1.Controls
                If myThingee.GetType = GetType(System.Windows.Forms.CheckBox) Then
                    IsTemperatureChannel = False
                    For myIndex As Int32 = 0 To aHeader.ChannelCount - 1
                        myEnabledChannelNumber = aHeader.ChannelInfo(myIndex).ChannelNumber
                        ' Tag is compared with the channel number as text, and the same number
                        ' indexes currentDevice.Channels directly, so the collection position must
                        ' equal the channel number. Every header entry with this number is applied
                        ' in turn.
                        If myThingee.Tag = myEnabledChannelNumber.ToString Then
                            IsTemperatureChannel = True
                            'find the channel that matches this new channel(by slot number, not gain index or analog input
                            currentDevice.Channels(myEnabledChannelNumber).Enabled = True
                            Dim tRange As New Pribero.Range(Of Double)
                            tRange = aHeader.GetWDHInputRange(myIndex)
                            ' These casts need the channel to implement IIn and IWelrovanChannel.
                            ' Otherwise an InvalidCastException jumps to the Catch and leaves the
                            ' device partly updated.
                            DirectCast(currentDevice.Channels(myEnabledChannelNumber), IIn).InputRange.Maximum = tRange.Maximum
                            DirectCast(currentDevice.Channels(myEnabledChannelNumber), IIn).InputRange.Minimum = tRange.Minimum
                            CType(currentDevice.Channels(myEnabledChannelNumber), IWelrovanChannel).gGainIndex = aHeader.ChannelInfo(myIndex).GainIndex
                            CType(currentDevice.Channels(myEnabledChannelNumber), IWelrovanChannel).acquisitionMode = aHeader.ChannelInfo(myIndex).AcquisitionMode
                            For Each apair As KeyValuePair(Of Int32, String) In DirectCast(currentDevice.Channels(myEnabledChannelNumber), IIn).PossibleReportingMethods
                                ' The reporting method whose key equals the acquisition mode
                                ' becomes OversamplingMethod, and that mode is read from the
                                ' myHeader field. With no matching key the previous method stays;
                                ' with several, the last one wins.
                                If apair.Key = myHeader.ChannelInfo(myIndex).AcquisitionMode Then
                                    currentDevice.Channels(myEnabledChannelNumber).OversamplingMethod = apair
                                End If
                            Next apair

                            ' Get the sensor details
                            DirectCast(currentDevice.Channels(myEnabledChannelNumber), ISensor).SensorInputRange.Maximum = ((aHeader.ChannelInfo(myIndex).DataScaling * 8192.0) + (aHeader.ChannelInfo(myIndex).DataOffset))
                            ' The sensor range is 8192 times the scaling on either side of the
                            ' offset. A scaling of 0.001 and an offset of 2 give a maximum of
                            ' 10.192 and a minimum of -6.192.
                            DirectCast(currentDevice.Channels(myEnabledChannelNumber), ISensor).SensorInputRange.Minimum = ((aHeader.ChannelInfo(myIndex).DataScaling * -8192.0) + (aHeader.ChannelInfo(myIndex).DataOffset))
                            DirectCast(currentDevice.Channels(myEnabledChannelNumber), ISensor).SensorUnits = aHeader.ChannelInfo(myIndex).EngineeringUnits
                            currentDevice.Channels(myEnabledChannelNumber).Annotation = aHeader.ChannelInfo(myIndex).UserAnnotation
                            myEnabledChannelCount = myEnabledChannelCount + 1
                        End If
                    Next myIndex
                    ' The check box ends checked only if at least one header entry carried its
                    ' channel number, so unlisted channels show unchecked and stay disabled on the
                    ' device.
                    CType(myThingee, CheckBox).Checked = IsTemperatureChannel
                End If

            Next ' myThingee
            'Now set up the temperature checkboxes, comboboxes and the currentDevice properties

            For Each myThingee As Control In GroupBox2.Controls

                If myThingee.GetType = GetType(System.Windows.Forms.CheckBox) Then
                    IsTemperatureChannel = False
                    For myIndex As Int32 = 0 To aHeader.ChannelCount - 1
                        myEnabledChannelNumber = aHeader.ChannelInfo(myIndex).ChannelNumber
                        If myThingee.Tag = myEnabledChannelNumber.ToString Then
                            IsTemperatureChannel = True
                            ' Matched GroupBox2 check boxes only re-enable and count their
                            ' channel; no range, gain or sensor values are applied for them.
                            myEnabledChannelCount = myEnabledChannelCount + 1
                            'find the channel that matches this new channel(by slot number, not gain index or analog input
                            currentDevice.Channels(myEnabledChannelNumber).Enabled = True

                        End If
                    Next
                    CType(myThingee, CheckBox).Checked = IsTemperatureChannel
                End If

                If myThingee.GetType = GetType(System.Windows.Forms.ComboBox) Then
                    For myIndex As Int32 = 0 To aHeader.ChannelCount - 1

                        myEnabledChannelNumber = aHeader.ChannelInfo(myIndex).ChannelNumber
                        ' A combo box is refilled only when its channel implements IFrequency.
                        ' Otherwise it keeps the items loaded in the earlier pass.
                        If myThingee.Tag = myEnabledChannelNumber.ToString Then
                            'this is the one!

                            If TypeOf currentDevice.Channels(myEnabledChannelNumber) Is IFrequency Then


                                'Set the frequency range 
                                DirectCast(myThingee, ComboBox).Items.Clear()
                                For Each aRange As Range(Of Double) In DirectCast(currentDevice.Channels(myEnabledChannelNumber), IFrequency).SupportedFrequencyRanges
                                    DirectCast(myThingee, ComboBox).Items.Add(CStr(aRange.Maximum) & " Hz")
                                Next aRange


                                DirectCast(currentDevice.Channels(myEnabledChannelNumber), IWelrovanChannel).gGainIndex = aHeader.ChannelInfo(myIndex).GainIndex
                                ' The selection comes from the channel's InputRangeIndex, which is
                                ' read after gGainIndex is assigned. It must fall inside the list
                                ' just rebuilt, or setting SelectedIndex throws
                                ' ArgumentOutOfRangeException.
                                DirectCast(myThingee, ComboBox).SelectedIndex = DirectCast(currentDevice.Channels(myEnabledChannelNumber), IIn).InputRangeIndex
                            End If
                        End If
                    Next

                End If
            Next

            ' The device gets the raw interval first; the text box then shows it in one of three
            ' scalings chosen by magnitude.
            currentDevice.SetSampleInterval(aHeader.SampleInterval)

            sg = aHeader.SampleInterval
            ' Both tests are strict. 0.05 shows 50 with unit index 1, exactly 1 shows 1000 with
            ' index 1, and exactly 0.001 shows 1000 with index 2.
            If sg > 1 Then
                txtSampleRate.Text = RoundValue(sg, 16)
                cmbIntervalUnits.SelectedIndex = 0
            ElseIf sg > 0.001 Then
                txtSampleRate.Text = RoundValue(sg * 1000, 16)
                cmbIntervalUnits.SelectedIndex = 1
            Else
                txtSampleRate.Text = RoundValue(sg * 1000000, 16)
                cmbIntervalUnits.SelectedIndex = 2
            End If
            ' When myHeader's FileStorageMode is 0, the lower bound is fixed at 0.001. Otherwise
            ' it is the device minimum times the enabled channel count, so a minimum of 0.0001
            ' with 5 channels gives 0.0005.
            If myHeader.FileStorageMode = 0 Then
                myLabelText = EngineeringNotation(0.001) & " to " & EngineeringNotation(currentDevice.SampleIntervalRange.Maximum)
            Else
                myLabelText = EngineeringNotation(RoundValue((currentDevice.SampleIntervalRange.Minimum * myEnabledChannelCount), 16)) & " to " & EngineeringNotation(RoundValue(currentDevice.SampleIntervalRange.Maximum, 16))
            End If
            lblIntervalRange.Text = myLabelText
            ' The scan count is the data bytes divided by two bytes per sample and by the channel
            ' count: 8000 bytes over 4 channels gives 1000 scans.
            myScanCount = aHeader.DataSize / 2 / aHeader.ChannelCount

            DirectCast(currentDevice, IStorage).HeaderSize = aHeader.HeaderSize
            ' CircularRecordState 0 selects non-trigger mode, the only mode that lets the user
            ' change remote storage. Otherwise triggerMode 0 means circular and any other value
            ' means trigger, and in both of those remote storage is cleared and locked.
            If (aHeader.CircularRecordState = 0) Then

                rbNonTriggerMode.Checked = True
                chkRemoteStorage.Enabled = True

                If (myHeader.RemoteStorageEnabled <> 0) Then
                    chkRemoteStorage.Checked = True
                Else
                    chkRemoteStorage.Checked = False
                End If
            ElseIf (aHeader.triggerMode = 0) Then

                rbCircularMode.Checked = True
                chkRemoteStorage.Enabled = False
                chkRemoteStorage.Checked = False
            Else

                rbTriggerMode.Checked = True
                chkRemoteStorage.Enabled = False
                chkRemoteStorage.Checked = False
            End If

            'Now update the trigger values
            If (TypeOf currentDevice Is IStorage) Then
                ' Both remote storage values come from myHeader, and RemoteStorageLevel receives
                ' its StorageTriggerSlope.
                DirectCast(currentDevice, IStorage).RemoteStorageEnabled = myHeader.RemoteStorageEnabled
                DirectCast(currentDevice, IStorage).RemoteStorageLevel = myHeader.StorageTriggerSlope

            End If

            ' The trigger source is first taken as an index. The loop below then looks for an
            ' enabled channel at that position to set ChannelNumber.
            CType(currentDevice, ITrigger).ChannelIndex = aHeader.TriggerChannelSource

            CType(currentDevice, ITrigger).Enabled = aHeader.triggerMode
            CType(currentDevice, ITrigger).PreTriggerLength = CUInt(aHeader.PretriggerCount)
            CType(currentDevice, ITrigger).PostTriggerLength = CUInt(aHeader.PostTriggerCount)
            CType(currentDevice, ITrigger).HysteresisValue = aHeader.HysteresisIndex

            CType(currentDevice, ITrigger).Level = aHeader.TriggerLevel
            CType(currentDevice, ITrigger).Slope = aHeader.TriggerSlope

            Dim index As Int32 = 0

            Dim foundIt As Boolean = False

            For Each Chan In currentDevice.Channels
                If Chan.Enabled Then
                    If index = aHeader.TriggerChannelSource Then
                        CType(currentDevice, ITrigger).ChannelNumber = Chan.Number
                        foundIt = True
                    Else
                        index = index + 1
                    End If
                End If
            Next

            If foundIt Then
                ' Ok now we are good
            Else


                ' When no enabled channel was reached at that position, ChannelIndex is reset to 0
                ' and the other trigger values are written again in the same order.
                CType(currentDevice, ITrigger).ChannelIndex = 0
                CType(currentDevice, ITrigger).Enabled = aHeader.triggerMode
                CType(currentDevice, ITrigger).PreTriggerLength = CUInt(aHeader.PretriggerCount)
                CType(currentDevice, ITrigger).PostTriggerLength = CUInt(aHeader.PostTriggerCount)
                CType(currentDevice, ITrigger).HysteresisValue = aHeader.HysteresisIndex
                CType(currentDevice, ITrigger).Level = aHeader.TriggerLevel
                CType(currentDevice, ITrigger).Slope = aHeader.TriggerSlope


            End If
            ' Whatever the loop chose, ChannelNumber ends as the number in the header entry at
            ' TriggerChannelSource. A source past the end of ChannelInfo throws into the Catch.
            CType(currentDevice, ITrigger).ChannelNumber = aHeader.ChannelInfo(CInt(aHeader.TriggerChannelSource)).ChannelNumber
            CType(currentDevice, ITrigger).ReArm = aHeader.RearmAfterTrigger

            If myDigitalChannelCount > 0 Then
                Dim oldCommandEchoString As String
                ' The "endo" command is sent only when a digital channel was counted. Val reads
                ' the leading number of the reply, so a reply that does not start with digits
                ' gives an IODirection of 0.
                oldCommandEchoString = currentDevice.SendCommandWithEcho("endo", 1, 200)
                IODirection = CInt(Val(oldCommandEchoString))
            End If





            ' Only mode 1 selects the Welrovan format; any other value selects CSV.
            If aHeader.FileStorageMode = 1 Then
                rbWelrovanFormat.Checked = True
            Else
                rbCSVformat.Checked = True
            End If

            ' The timed storage box mirrors the header flag in both directions, so a previous
            ' check is always cleared when the flag is off.
            If (aHeader.TimedStorageFlag) Then
                chkTimedStorage.Checked = True
            Else
                chkTimedStorage.Checked = False
            End If

            chkRecordOnStartup.Checked = aHeader.RecordOnPowerUp


            ' Exit Function keeps the 0 assigned at the top as the result.
            Exit Function

        Catch ex As Exception
            ' The error is both shown and logged. Settings already written to the form and the
            ' device are not rolled back before -1 is returned.
            MsgBox("Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1
        End Try

    End Function

End Class
