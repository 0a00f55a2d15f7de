' Loads a data-logging device's stored setup into this form and into the device's own channel,
' trigger and storage objects. The raw header is read from the device and parsed first, because
' almost every later step reads myHeader. Next come the firmware revision and trigger state, the
' 8B module lookups and the unlock check. Each header channel entry is then applied to its
' checkbox and channel object, followed by the sample interval, recording mode and a few live
' device queries. State is shared through form-level fields such as currentDevice, myHeader,
' myByteArray, myTrigger, bstandAloneUnlocked, iInvertTriggerSlope and formLoaded. Any exception
' that reaches the outer handler is shown, logged, and closes the form.
Imports WindowsApplication1.Pribero
Imports WindowsApplication1.Pribero.Acquisition
Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Licensing
Imports WindowsApplication1.Pribero.Storage
Imports WindowsApplication1.Pribero.Trigger

Partial Public Class frmStandaloneSetup
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs when the form loads. It branches on currentDevice.Status: 0 reads and applies the full
    ''' configuration, 1 leaves only Cancel usable, and any other value returns at once.
    ''' </summary>
    Private Sub Standalone_setup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim i, iHeaderSize As Integer
        Dim myGain As Integer
        Dim myType As Type
        Dim mySampleInterval As Double
        Dim channelInfoString As String = ""
        Dim myChar() As String

        Dim iEnumeratedChannelIndex As Integer
        Dim iAnalogVCount As Integer = 0
        Dim iDigitalCount As Integer = 0
        Dim iCounter As Integer = 0
        Dim iCurrentChannel As Integer = 0
        Dim iEnabledChannelCounter As Integer = 0


        Dim iEnabledDigital As Integer = 0
        Dim iEnabledAnalog As Integer = 0
        Dim iEnabledCounter As Integer = 0
        Dim iEnabledFrequency As Integer = 0
        Dim iHysteresisIndex As Integer = 0
        Dim iVFSGain As Integer = 0
        Dim iTriggerChannel As Integer = 0
        Dim iUnipolarIndex As Integer = 0
        Dim iPrechecksum As Integer = 0
        Dim iPostchecksum As Integer = 0
        Dim iCommandStatus As Integer = 0
        Dim myString As String
        Dim iPretrigger As Integer = 0
        Dim iDevicePOSupport As Integer = 0
        Dim myResultString As String = ""
        Dim myFrequencyRange As New Range(Of Double)
        Dim iExtendedRangeFlag As Integer = 0
        Dim i8bValue As Integer
        Try
        ' formLoaded stays False while the controls are being filled. It becomes True only when
        ' the Status 0 path finishes.
        formLoaded = False
        ' Reads HeaderSize from the header object that exists before the device is queried, so
        ' myHeader must already be set. A Nothing here throws and ends in the outer Catch, which
        ' closes the form.
        iHeaderSize = myHeader.HeaderSize
        ' ReDim with an upper bound of 1536 gives 1537 elements (0 to 1536). The device read below
        ' replaces the array anyway.
        ReDim myByteArray(1536)


        Dim iEUScale As Double
        Dim iEUOffset As Double

        Dim myDisplayScaling As Double
        Dim myDisplayOffset As Double

        Dim iStorageFlag As Integer = 0
        Dim iTemp As Integer = 0
        Dim iTempChecksum As Integer
        Dim myInputModuleInputRange As New Range(Of Double)()

        ' The record-on-startup checkbox is shown, usable and reachable by Tab only when the
        ' device reports RecordOnPUSupported. Its checked state is set near the end of the method.
        chkRecordOnStartup.Visible = currentDevice.RecordOnPUSupported
        chkRecordOnStartup.Enabled = currentDevice.RecordOnPUSupported
        chkRecordOnStartup.TabStop = currentDevice.RecordOnPUSupported

        ' Status 0 is the only path that reads the device configuration.
        If currentDevice.Status = 0 Then
            Try

                ' Raw header bytes come from the device first and are parsed second. myByteArray
                ' is kept because GetTrigger parses the trigger settings from these same bytes.
                myByteArray = GetHeaderFromDevice(currentDevice)
                myHeader = Header.GetWHCHeader(myByteArray)

                ' Identity fields are taken from the live device object and written over whatever
                ' the stored header held.
                myHeader.ModelNumber = currentDevice.ModelNumber
                myHeader.SerialNumber = currentDevice.SerialNumber(0)
                myHeader.HardwareRevision = currentDevice.HardwareRev

                'this is important   otherwise we can't communicate with the device via
                'the CommTalk class!!!!!!!!!!!
                Try
                    currentDevice.Connection.Connect()

                    ' A failed connection only produces a message box, and a thrown connection
                    ' error is only logged. Neither stops the load here.
                    If Not currentDevice.Connection.IsConnected Then
                        MsgBox("WelroVan Dashboard is not able to communicate with the selected device.  Confirm device is not being used by another application.")
                    End If
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                   ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try


                If myHeader Is Nothing Then
                    CloseMe()
                End If
                ' The firmware revision comes back as hex text. Null and carriage-return
                ' characters are stripped before it is parsed. For example, a reply of "7C" gives
                ' Val("&H7C") = 124, which is stored as the revision "1.24".
                myResultString = currentDevice.SendCommandWithEcho("info 2", 2, 100)
                myResultString = myResultString.Replace(vbNullChar, "").Replace(vbCr, "")
                currentDevice.FirmwareRev = (Val("&H" & myResultString) / 100).ToString
                myHeader.FirmwareRevision = (Val("&H" & myResultString) / 100).ToString

                i = CInt(Val("&H" & myResultString))

                ' A firmware value of 124 or more sets iInvertTriggerSlope to 1. That value is
                ' later XORed into the trigger slope read from the header, so the header's slope
                ' bit is flipped on those devices.
                If CInt(Val("&H" & myResultString)) >= 124 Then
                    iInvertTriggerSlope = 1
                Else
                    iInvertTriggerSlope = 0
                End If

                ' With CircularRecordState 0, the trigger object is the device itself (when it
                ' implements ITrigger) and re-arm is turned off.
                If myHeader.CircularRecordState = 0 Then
                    If TypeOf currentDevice Is WindowsApplication1.Pribero.Trigger.ITrigger Then myTrigger = CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger)
                    myTrigger.ReArm = False
                Else
                    ' Otherwise the trigger is parsed from the header bytes and re-arm is read
                    ' from the device. Only an exact "0" reply means False; any other reply,
                    ' including an empty one, means True.
                    myTrigger = GetTrigger(myByteArray, 0)
                    myResultString = currentDevice.SendCommandWithEcho("ud_cfgrd rearm", 1, 100).Trim


                    If myResultString = "0" Then
                        myTrigger.ReArm = False
                    Else
                        myTrigger.ReArm = True
                    End If

                    ' The trigger's ChannelIndex is mapped to that channel's Number. The re-arm
                    ' choice is then copied onto the device's own ITrigger.
                    myTrigger.ChannelNumber = currentDevice.Channels(myTrigger.ChannelIndex).Number
                    If TypeOf currentDevice Is WindowsApplication1.Pribero.Trigger.ITrigger Then
                        CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).ReArm = myTrigger.ReArm
                    End If
                End If

            Catch ex As Exception

                myResultString = ex.Message
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                 ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                ' The error is logged here and then rethrown, so the outer Catch also shows it and
                ' closes the form.
                Throw
            End Try

            ' The 8B module code list is fetched only when the first channel is an I8BModule. The
            ' list is indexed by channel Number.
            If TypeOf currentDevice.Channels(0) Is WindowsApplication1.Pribero.Channels.I8BModule Then
                i8bModuleList = Get8bFromDevice(currentDevice)
            End If

            ' Resolves each 8B module's type code to a position in my8BModuleList. The position is
            ' stored on the channel as Index and is read again when the header entries are
            ' applied.
            For Each myInputModule As WindowsApplication1.Pribero.Channels.IChannel In currentDevice.Channels

                If TypeOf myInputModule Is WindowsApplication1.Pribero.Channels.I8BModule Then
                    myInputModuleInputRange = New Range(Of Double)
                    myInputModuleInputRange.Minimum = 0.0
                    myInputModuleInputRange.Maximum = 0.0

                    iEnumeratedChannelIndex = 0
                    Dim sSensorUnits As String = CType(myInputModule, WindowsApplication1.Pribero.Channels.ISensor).SensorUnits


                    iEnumeratedChannelIndex = 0
                    Try
                        ' A stored code of 0 is replaced by 902 before the lookup. The position of
                        ' the code in my8BModuleIndexList becomes the index into my8BModuleList.
                        If i8bModuleList(myInputModule.Number) = 0 Then
                            i8bModuleList(myInputModule.Number) = 902
                        End If
                        iEnumeratedChannelIndex = my8BModuleIndexList.IndexOf(i8bModuleList(myInputModule.Number))
                    Catch ex As Exception
                        ' If the lookup throws, for example because Number is outside the code
                        ' list, position 1 is used.
                        iEnumeratedChannelIndex = 1
                    End Try

                    ' IndexOf returns -1 for a code that is not in the list. That case is
                    ' reported, logged, and also falls back to position 1.
                    If iEnumeratedChannelIndex = -1 Then

                        logText = "8bModule index (" & i8bModuleList(myInputModule.Number) & ") is not supported"
                        MsgBox(logText)
                        SaveToLogFile(logFileName, logText)
                        iEnumeratedChannelIndex = 1
                    End If
                    ' myInputModuleInputRange holds the data range of the last 8B module resolved
                    ' here. It is reloaded per channel later, when the header is applied.
                    myInputModuleInputRange.Minimum = my8BModuleList(iEnumeratedChannelIndex).DataRange.Minimum
                    myInputModuleInputRange.Maximum = my8BModuleList(iEnumeratedChannelIndex).DataRange.Maximum

                    CType(myInputModule, WindowsApplication1.Pribero.Channels.I8BModule).Index = iEnumeratedChannelIndex
                    i += 1


                End If


            Next


            ' The standalone unlock flag is derived from the device key and the first serial
            ' number.
            bstandAloneUnlocked = GetStandAloneUnlockedFlag(currentDevice.Key, currentDevice.SerialNumber(0))
            ' While locked, the user may try an unlock code. Any dialog result other than Cancel
            ' shows the success message and closes this form without finishing the load, so
            ' formLoaded remains False. Choosing No or Cancel continues in locked mode with the
            ' reference-file menu items disabled.
            If bstandAloneUnlocked = False Then

                Me.Text = "Stand alone setup (Locked)"
                Dim myRet2 As MsgBoxResult
                myRet2 = MsgBox(MESSAGE_DEVICE_STANDALONE_KEY_INVALID, MsgBoxStyle.YesNo)
                If myRet2 = MsgBoxResult.Yes Then
                    frmUnlockCode.Device = currentDevice
                    Dim myDialogResult As DialogResult = frmUnlockCode.ShowDialog()
                    If myDialogResult = Windows.Forms.DialogResult.Cancel Then
                    Else
                        MsgBox(MESSAGE_DEVICE_STANDALONE_KEY_SUCCESS)
                        Me.Close()
                        Return
                    End If

                End If
                OpenReferenceFileToolStripMenuItem.Enabled = False
                SaveReferenceToolStripMenuItem.Enabled = False
                ResetToFactoryDefaultToolStripMenuItem.Visible = False

            Else
                Me.Text = "Stand alone setup (Unlocked)"
                OpenReferenceFileToolStripMenuItem.Enabled = True
                SaveReferenceToolStripMenuItem.Enabled = True

                ' The reset-to-factory item is hidden in both the locked and the unlocked state.
                ResetToFactoryDefaultToolStripMenuItem.Visible = False

            End If

            ' Counts the analog-voltage and digital channel types over every channel's
            ' SupportedTypes, summed across all channels. Each type is instantiated with
            ' Activator.CreateInstance, so it needs a public parameterless constructor. A type
            ' that is both IAnalogVoltage and IDigital counts only as analog because of the
            ' ElseIf.
            For Each myChannel As WindowsApplication1.Pribero.Channels.IChannel In currentDevice.Channels
                For Each myType In myChannel.SupportedTypes

                    Dim myAdditionChannel As WindowsApplication1.Pribero.Channels.IChannel

                    myAdditionChannel = Activator.CreateInstance(myType)

                    If GetType(WindowsApplication1.Pribero.Channels.IAnalogVoltage).IsAssignableFrom(myAdditionChannel.GetType) Then

                        iAnalogVCount += 1
                    ElseIf (GetType(WindowsApplication1.Pribero.Channels.IDigital).IsAssignableFrom(myAdditionChannel.GetType)) Then

                        iDigitalCount += 1

                    End If

                    ' The temporary instance exists only for the type test and is dropped straight
                    ' away.
                    myAdditionChannel = Nothing

                Next
            Next

            ' Every analog checkbox starts unchecked. Its Tag is a 0-based index and it is enabled
            ' only when the index is below iAnalogVCount; for example, a count of 8 enables Tags 0
            ' to 7.
            For Each myControl As Control In GroupBox1.Controls
                If myControl.GetType Is GetType(CheckBox) Then
                    CType(myControl, CheckBox).Checked = False
                    If CInt(myControl.Tag) < iAnalogVCount Then
                        myControl.Enabled = True
                    Else
                        myControl.Enabled = False
                    End If

                End If
                ' Both branches leave the analog buttons disabled. They are re-enabled later,
                ' after the header pass, one per enabled channel.
                If myControl.GetType Is GetType(Button) Then
                    If CInt(myControl.Tag) < iAnalogVCount Then
                        myControl.Enabled = False
                    Else
                        myControl.Enabled = False
                    End If
                End If


            Next

            ' All digital-group controls start hidden and disabled. Only those whose Tag matches
            ' the Number of an IDigital channel are shown, and WelroVan defaults are applied to them
            ' before the header overrides the enabled ones.
            For Each myControl As Control In GroupBox2.Controls
                myControl.Enabled = False
                myControl.Visible = False
                If myControl.GetType Is GetType(CheckBox) Then

                    CType(myControl, CheckBox).Checked = False

                    For Each myChannel As WindowsApplication1.Pribero.Channels.IChannel In currentDevice.Channels

                        If TypeOf myChannel Is WindowsApplication1.Pribero.Channels.IDigital Then
                            If CInt(myControl.Tag) = myChannel.Number Then
                                myControl.Enabled = True
                                myControl.Visible = True
                                If TypeOf myChannel Is WindowsApplication1.Pribero.IWelrovanChannel Then

                                    ' Flags the channel as changed and resets the display
                                    ' transform to the identity: slope 1 and offset 0.
                                    CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).changedFlag = True

                                    CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).windowSlope = 1.0
                                    CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).windowOFfset = 0.0

                                    If TypeOf myChannel Is WindowsApplication1.Pribero.Channels.IFrequency Then
                                        ' Frequency channels map the signed 14-bit count span onto
                                        ' 0 to Rate. For example, Rate 10000 gives slope
                                        ' 10000/16384 ≈ 0.6104 and offset 5000, so -8192 counts
                                        ' maps to 0 and +8192 maps to 10000.
                                        CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).euSlope = CType(myChannel, WindowsApplication1.Pribero.Channels.IFrequency).Rate / 16384.0
                                        CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).euOffset = CType(myChannel, WindowsApplication1.Pribero.Channels.IFrequency).Rate / 2
                                    ElseIf TypeOf myChannel Is WindowsApplication1.Pribero.Channels.ICounter Then
                                        ' Counter channels use the span of InputRange over 16384
                                        ' counts and its midpoint as the offset. For example, a
                                        ' range of -10 to 10 gives slope 20/16384 ≈ 0.00122 and
                                        ' offset 0.
                                        CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).euSlope = (CType(myChannel, WindowsApplication1.Pribero.Channels.IIn).InputRange.Maximum - _
                                            CType(myChannel, WindowsApplication1.Pribero.Channels.IIn).InputRange.Minimum) / 16384.0
                                        CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).gGainIndex = 0
                                        CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).euOffset = (CType(myChannel, WindowsApplication1.Pribero.Channels.IIn).InputRange.Maximum + _
                                            CType(myChannel, WindowsApplication1.Pribero.Channels.IIn).InputRange.Minimum) / 2.0
                                    Else
                                        ' Other digital channels get the same span-and-midpoint
                                        ' scaling as counters, with gain index 0.
                                        CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).euSlope = (CType(myChannel, WindowsApplication1.Pribero.Channels.IIn).InputRange.Maximum - _
                                            CType(myChannel, WindowsApplication1.Pribero.Channels.IIn).InputRange.Minimum) / 16384.0

                                        CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).euOffset = (CType(myChannel, WindowsApplication1.Pribero.Channels.IIn).InputRange.Maximum + _
                                            CType(myChannel, WindowsApplication1.Pribero.Channels.IIn).InputRange.Minimum) / 2.0

                                        CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).gGainIndex = 0
                                    End If

                                    CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).engineeringUnits = myChannel.Units
                                    ' Converting Number to Byte throws OverflowException for
                                    ' values above 255, and the outer Catch would then close the
                                    ' form.
                                    CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).physicalChannel = CType(myChannel.Number, Byte)
                                    CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).mvFullScale = 0
                                    ' These acquisition mode, full-scale and thermocouple values
                                    ' are defaults only. The header pass below overwrites them for
                                    ' channels listed in the header.
                                    CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).acquisitionMode = 101
                                    CType(myChannel, WindowsApplication1.Pribero.IWelrovanChannel).thermocoupleType = 0    'set to T initially, later to change
                                End If

                            End If

                        Else

                        End If
                    Next
                End If
            Next

            ' Joins the user annotations with null characters and splits them again, so myChar(n)
            ' is the annotation of header entry n. TrimEnd removes trailing empty annotations
            ' first. For example, "A", "", "" becomes a one-item array, and entries 1 and 2 later
            ' fall back to five spaces.
            If Not myHeader.ChannelInfo Is Nothing Then
                For Each myChannelInfo As ChannelInfo In myHeader.ChannelInfo
                    channelInfoString &= myChannelInfo.UserAnnotation & vbNullChar
                Next
                channelInfoString = channelInfoString.TrimEnd(vbNullChar)
                myChar = Split(channelInfoString, vbNullChar)
                ' Every channel is disabled here, so only channels named in the header entries
                ' below end up enabled.
                For i = 0 To currentDevice.Channels.Count - 1
                    currentDevice.Channels(i).Enabled = False
                Next
            End If


            ' Applies each header channel entry to the checkbox and channel object it names.
            For iCurrentChannel = 0 To myHeader.ChannelCount - 1
                Try
                    ' ChannelNumber in the header is 1-based. Subtracting 1 gives the 0-based
                    ' index used for checkbox Tags and for currentDevice.Channels; for example,
                    ' ChannelNumber 3 selects Tag "2".
                    iEnabledChannelCounter = myHeader.ChannelInfo(iCurrentChannel).ChannelNumber - 1
                Catch ex As Exception
                    i = 0
                End Try
                For Each myControl As Control In GroupBox1.Controls
                    If myControl.GetType Is GetType(CheckBox) Then

                        ' Tag is compared as text against the index string.
                        If myControl.Tag = iEnabledChannelCounter.ToString Then

                            CType(myControl, CheckBox).Checked = True
                            ' Both counters grow once per matched checkbox in either group.
                            ' iEnabledAnalog later decides the sample interval and becomes
                            ' channelsEnabled. iEnabledDigital multiplies the minimum interval
                            ' shown in the range label.
                            iEnabledDigital += 1
                            iEnabledAnalog += 1

                            currentDevice.Channels(iEnabledChannelCounter).Enabled = True

                            ' The gain index is looked up in GAIN_NEW when the entry's
                            ' extended-gain flag is set, and in GAIN otherwise. The integer result
                            ' is held in i for the range search below.
                            If myHeader.ChannelInfo(iCurrentChannel).ExtendedGainIndexFlag <> 0 Then
                                i = CInt(myConstants.GAIN_NEW(myHeader.ChannelInfo(iCurrentChannel).GainIndex))
                            Else
                                i = CInt(myConstants.GAIN(myHeader.ChannelInfo(iCurrentChannel).GainIndex))
                            End If

                            iEUScale = 0.0

                            ' iEUScale becomes the full-scale value for the entry, looked up in
                            ' V_FULL_SCALE_NEW or V_FULL_SCALE according to the extended
                            ' full-scale flag.
                            If TypeOf currentDevice.Channels(iEnabledChannelCounter) Is WindowsApplication1.Pribero.IWelrovanChannel Then
                                ' WelroVan channels take their full-scale index from the channel
                                ' object itself. Other channels take it from the header entry.
                                If myHeader.ChannelInfo(iCurrentChannel).ExtendedMVFullScaleFlag <> 0 Then
                                    iEUScale = CDbl(myConstants.V_FULL_SCALE_NEW(CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).mvFullScale))

                                Else
                                    iEUScale = CDbl(myConstants.V_FULL_SCALE(CInt(CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).mvFullScale)))

                                End If
                            Else
                                If myHeader.ChannelInfo(iCurrentChannel).ExtendedMVFullScaleFlag <> 0 Then
                                    iEUScale = CDbl(myConstants.V_FULL_SCALE_NEW(myHeader.ChannelInfo(iCurrentChannel).MVFullScale))
                                Else
                                    iEUScale = CDbl(myConstants.V_FULL_SCALE(myHeader.ChannelInfo(iCurrentChannel).MVFullScale))
                                End If

                            End If

                            Dim mycounter As Integer = 0
                            ' Finds the possible input range whose Maximum equals full scale
                            ' divided by gain; for example, full scale 10 with gain 2 matches a
                            ' range with Maximum 5. Analog voltage channels also need Minimum 0
                            ' when the unipolar flag is set, or a nonzero Minimum when it is
                            ' clear. Other channels take the first match. With no match,
                            ' iUnipolarIndex keeps its previous value, which starts at 0.
                            For mycounter = 0 To CType(currentDevice.Channels(iEnabledChannelCounter), Pribero.Channels.IIn).PossibleInputRanges.Count - 1
                                If CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).PossibleInputRanges(mycounter).Maximum = iEUScale / i Then
                                    If TypeOf currentDevice.Channels(iEnabledChannelCounter) Is WindowsApplication1.Pribero.Channels.IAnalogVoltage Then
                                        If myHeader.ChannelInfo(iCurrentChannel).UnipolarFlag <> 0 Then
                                            If CType(currentDevice.Channels(iEnabledChannelCounter), Pribero.Channels.IIn).PossibleInputRanges(mycounter).Minimum = 0 Then
                                                iUnipolarIndex = mycounter
                                                Exit For
                                            End If
                                        Else
                                            If CType(currentDevice.Channels(iEnabledChannelCounter), Pribero.Channels.IIn).PossibleInputRanges(mycounter).Minimum <> 0 Then
                                                iUnipolarIndex = mycounter
                                                Exit For
                                            End If

                                        End If
                                    Else
                                        iUnipolarIndex = mycounter
                                        Exit For

                                    End If


                                End If
                            Next

                            ' The header's unipolar flag is mirrored onto analog voltage channels
                            ' as a Boolean.
                            If TypeOf currentDevice.Channels(iEnabledChannelCounter) Is WindowsApplication1.Pribero.Channels.IAnalogVoltage Then
                                If myHeader.ChannelInfo(iCurrentChannel).UnipolarFlag = 0 Then
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IAnalogVoltage).unipolarFlag = False

                                Else
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IAnalogVoltage).unipolarFlag = True

                                End If
                            End If

                            ' IWelrovanChannel objects take their acquisition, gain, scaling,
                            ' display, thermocouple and extended-flag settings directly from the
                            ' header entry.
                            If TypeOf currentDevice.Channels(iEnabledChannelCounter) Is WindowsApplication1.Pribero.IWelrovanChannel Then

                                'need to build active device object here
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).acquisitionMode = myHeader.ChannelInfo(iCurrentChannel).AcquisitionMode
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).gGainIndex = myHeader.ChannelInfo(iCurrentChannel).GainIndex
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).physicalChannel = myHeader.ChannelInfo(iCurrentChannel).ChannelNumber
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).engineeringUnits = myHeader.ChannelInfo(iCurrentChannel).EngineeringUnits
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).euOffset = myHeader.ChannelInfo(iCurrentChannel).DataOffset
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).euSlope = myHeader.ChannelInfo(iCurrentChannel).DataScaling
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).windowOFfset = myHeader.ChannelInfo(iCurrentChannel).DisplayOffset
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).windowSlope = myHeader.ChannelInfo(iCurrentChannel).DisplayScaling
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).thermocoupleType = myHeader.ChannelInfo(iCurrentChannel).TCType
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).useNewGainFlag = myHeader.ChannelInfo(iCurrentChannel).ExtendedGainIndexFlag <> 0
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).useNewRangeFlag = myHeader.ChannelInfo(iCurrentChannel).ExtendedMVFullScaleFlag <> 0
                            End If

                            ' This branch handles bipolar entries, that is, entries whose unipolar
                            ' flag is 0.
                            If myHeader.ChannelInfo(iCurrentChannel).UnipolarFlag = 0 Then
                                If TypeOf currentDevice.Channels(iEnabledChannelCounter) Is WindowsApplication1.Pribero.Channels.IThermocouple Then
                                    ' For thermocouples, the header's TCType is used as the index
                                    ' into PossibleInputRanges, so the range list must have an
                                    ' entry for every TCType stored.
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).InputRange.Maximum = CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).PossibleInputRanges(CType(myHeader.ChannelInfo(iCurrentChannel).TCType, Integer)).Maximum
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).InputRange.Minimum = CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).PossibleInputRanges(CType(myHeader.ChannelInfo(iCurrentChannel).TCType, Integer)).Minimum

                                ElseIf TypeOf currentDevice.Channels(iEnabledChannelCounter) Is WindowsApplication1.Pribero.Channels.I8BModule Then
                                    ' 8B modules take their data range from my8BModuleList at the
                                    ' Index resolved earlier. The sensor range is DataScaling ×
                                    ' range / 4 + DataOffset; for example, scaling 2, maximum 10
                                    ' and offset 1 give 2×10/4+1 = 6.
                                    myInputModuleInputRange.Maximum = my8BModuleList(CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.I8BModule).Index).DataRange.Maximum
                                    myInputModuleInputRange.Minimum = my8BModuleList(CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.I8BModule).Index).DataRange.Minimum

                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).SensorInputRange.Maximum = myHeader.ChannelInfo(iCurrentChannel).DataScaling _
                                    * (myInputModuleInputRange.Maximum) / 4 + myHeader.ChannelInfo(iCurrentChannel).DataOffset
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).SensorInputRange.Minimum = myHeader.ChannelInfo(iCurrentChannel).DataScaling _
                                       * (myInputModuleInputRange.Minimum) / 4 + myHeader.ChannelInfo(iCurrentChannel).DataOffset
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).InputRange.Maximum = CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).PossibleInputRanges(iUnipolarIndex).Maximum
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).InputRange.Minimum = 0



                                Else

                                    ' Other bipolar channels select the matched input range by
                                    ' index and derive the sensor range from their own DataRange
                                    ' with the same /4 formula.
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).InputRangeIndex = iUnipolarIndex

                                    myInputModuleInputRange.Maximum = currentDevice.Channels(iEnabledChannelCounter).DataRange.Maximum
                                    myInputModuleInputRange.Minimum = currentDevice.Channels(iEnabledChannelCounter).DataRange.Minimum

                                    ''this needs to be validated next line
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).SensorInputRange.Maximum = myHeader.ChannelInfo(iCurrentChannel).DataScaling _
                                    * (myInputModuleInputRange.Maximum) / 4 + myHeader.ChannelInfo(iCurrentChannel).DataOffset
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).SensorInputRange.Minimum = myHeader.ChannelInfo(iCurrentChannel).DataScaling _
                                       * (myInputModuleInputRange.Minimum) / 4 + myHeader.ChannelInfo(iCurrentChannel).DataOffset
                                End If
                            Else
                                ' Unipolar entries repeat the same IWelrovanChannel field copy
                                ' that the bipolar branch gets above.
                                If TypeOf currentDevice.Channels(iEnabledChannelCounter) Is WindowsApplication1.Pribero.IWelrovanChannel Then
                                    'need to build active device object here
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).acquisitionMode = myHeader.ChannelInfo(iCurrentChannel).AcquisitionMode
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).gGainIndex = myHeader.ChannelInfo(iCurrentChannel).GainIndex
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).physicalChannel = myHeader.ChannelInfo(iCurrentChannel).ChannelNumber
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).engineeringUnits = myHeader.ChannelInfo(iCurrentChannel).EngineeringUnits
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).euOffset = myHeader.ChannelInfo(iCurrentChannel).DataOffset
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).euSlope = myHeader.ChannelInfo(iCurrentChannel).DataScaling
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).windowOFfset = myHeader.ChannelInfo(iCurrentChannel).DisplayOffset
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).windowSlope = myHeader.ChannelInfo(iCurrentChannel).DisplayScaling
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).thermocoupleType = myHeader.ChannelInfo(iCurrentChannel).TCType
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).useNewGainFlag = myHeader.ChannelInfo(iCurrentChannel).ExtendedGainIndexFlag <> 0
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).useNewRangeFlag = myHeader.ChannelInfo(iCurrentChannel).ExtendedMVFullScaleFlag <> 0
                                End If

                                ' For unipolar sensors, the sensor range spans ±8192 counts
                                ' through the header's linear scaling. For example, scaling 0.001
                                ' and offset 0 give -8.192 to 8.192.
                                If TypeOf currentDevice.Channels(iEnabledChannelCounter) Is WindowsApplication1.Pribero.Channels.ISensor Then
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).InputRange.Maximum = CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).PossibleInputRanges(iUnipolarIndex).Maximum
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).InputRange.Minimum = 0

                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).SensorInputRange.Maximum = myHeader.ChannelInfo(iCurrentChannel).DataScaling * 8192 + myHeader.ChannelInfo(iCurrentChannel).DataOffset
                                    CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).SensorInputRange.Minimum = myHeader.ChannelInfo(iCurrentChannel).DataScaling * -8192 + myHeader.ChannelInfo(iCurrentChannel).DataOffset
                                End If
                            End If

                            ' These casts run for every matched analog channel, so such channels
                            ' must implement ISensor and IIn. If one does not, the cast throws and
                            ' the outer Catch closes the form.
                            CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).SensorUnits = myHeader.ChannelInfo(iCurrentChannel).EngineeringUnits
                            currentDevice.Channels(iEnabledChannelCounter).Annotation = myHeader.ChannelInfo(iCurrentChannel).UserAnnotation

                            ' m is DataScaling divided by 4, which matches the /4 used in the 8B
                            ' sensor range formula. b is the raw DataOffset.
                            CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).m = myHeader.ChannelInfo(iCurrentChannel).DataScaling / 4
                            CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).b = myHeader.ChannelInfo(iCurrentChannel).DataOffset
                            ' The oversampling method is the reporting method whose Key equals the
                            ' entry's AcquisitionMode. If several match, the last one wins; if
                            ' none match, the method is left unchanged.
                            For Each method In CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).PossibleReportingMethods
                                If method.Key = myHeader.ChannelInfo(iCurrentChannel).AcquisitionMode Then

                                    currentDevice.Channels(iEnabledChannelCounter).OversamplingMethod = method

                                End If
                            Next

                            logText = "Input range: " & CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).InputRange.Maximum & " to " & CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).InputRange.Minimum
                            SaveToLogFile(logFileName, logText)

                            ' The cast to IWelrovanChannel for this log line means every matched
                            ' analog channel must also implement that interface.
                            logText = "TC type: " & CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).thermocoupleType
                            SaveToLogFile(logFileName, logText)

                        End If
                    End If

                    ' In locked mode, the scan of the analog group stops after the first enabled
                    ' channel. Together with the outer exit below, at most the first matching
                    ' header entry is applied.
                    If iEnabledAnalog > 0 And bstandAloneUnlocked = False Then
                        Exit For
                    End If

                Next
                ' Applies the same header entry to the digital group. It checks Tag before the
                ' control type, so any control whose Tag matches the index is looked at, but only
                ' checkboxes act on the match.
                For Each myControl As Control In GroupBox2.Controls
                    If myControl.Tag = iEnabledChannelCounter.ToString Then
                        If myControl.GetType Is GetType(CheckBox) Then

                            CType(myControl, CheckBox).Checked = True
                            iEnabledDigital += 1
                            iEnabledAnalog += 1

                            currentDevice.Channels(iEnabledChannelCounter).Enabled = True

                            If TypeOf currentDevice.Channels(iEnabledChannelCounter) Is WindowsApplication1.Pribero.Channels.IFrequency Then
                                ' Frequency gain indexes below 3 are raised to 3, because
                                ' SupportedFrequencyRanges is indexed by gain minus 3. For
                                ' example, gain 5 selects frequency range 2 and Rate becomes that
                                ' range's Maximum.
                                iVFSGain = myHeader.ChannelInfo(iCurrentChannel).GainIndex
                                If iVFSGain < 3 Then
                                    iVFSGain = 3
                                End If

                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).gGainIndex = iVFSGain
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.IWelrovanChannel).useNewGainFlag = myHeader.ChannelInfo(iCurrentChannel).ExtendedGainIndexFlag <> 0

                                ''set frequency range
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IFrequency).Rate = CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IFrequency).SupportedFrequencyRanges(iVFSGain - 3).Maximum

                                ' Searches for the input range whose Maximum equals Rate divided
                                ' by the gain index, for example Rate 1000 with gain 5 matches
                                ' Maximum 200. The loop does not exit early, so the last match
                                ' wins, and with no match the previous iUnipolarIndex stays.
                                Dim dFrequency As Double = CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IFrequency).Rate
                                For iPossibleInputRangeIndex = 0 To CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).PossibleInputRanges.Count - 1
                                    If CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).PossibleInputRanges(iPossibleInputRangeIndex).Maximum = dFrequency / iVFSGain Then
                                        iUnipolarIndex = iPossibleInputRangeIndex
                                    End If

                                Next

                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).InputRange.Maximum = CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).PossibleInputRanges(iUnipolarIndex).Maximum
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).InputRange.Minimum = CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).PossibleInputRanges(iUnipolarIndex).Minimum

                            ElseIf TypeOf currentDevice.Channels(iEnabledChannelCounter) Is WindowsApplication1.Pribero.Channels.ICounter Then
                                ' Counter and other digital channels always use their first
                                ' possible input range.
                                iUnipolarIndex = 0

                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).InputRange.Maximum = CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).PossibleInputRanges(iUnipolarIndex).Maximum
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).InputRange.Minimum = CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).PossibleInputRanges(iUnipolarIndex).Minimum

                            Else
                                iUnipolarIndex = 0
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).InputRange.Maximum = CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).PossibleInputRanges(iUnipolarIndex).Maximum
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).InputRange.Minimum = CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).PossibleInputRanges(iUnipolarIndex).Minimum

                            End If

                            ' 8B and other sensor channels in the digital group share the
                            ' ±8192-count sensor range and the m = DataScaling/4, b = DataOffset
                            ' pair.
                            If TypeOf currentDevice.Channels(iEnabledChannelCounter) Is WindowsApplication1.Pribero.Channels.I8BModule Then
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).SensorInputRange.Maximum = myHeader.ChannelInfo(iCurrentChannel).DataScaling * 8192 + myHeader.ChannelInfo(iCurrentChannel).DataOffset
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).SensorInputRange.Minimum = myHeader.ChannelInfo(iCurrentChannel).DataScaling * -8192 + myHeader.ChannelInfo(iCurrentChannel).DataOffset
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).SensorUnits = myHeader.ChannelInfo(iCurrentChannel).EngineeringUnits

                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).m = myHeader.ChannelInfo(iCurrentChannel).DataScaling / 4
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).b = myHeader.ChannelInfo(iCurrentChannel).DataOffset


                            ElseIf TypeOf currentDevice.Channels(iEnabledChannelCounter) Is WindowsApplication1.Pribero.Channels.ISensor Then
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).SensorInputRange.Maximum = myHeader.ChannelInfo(iCurrentChannel).DataScaling * 8192 + myHeader.ChannelInfo(iCurrentChannel).DataOffset
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).SensorInputRange.Minimum = myHeader.ChannelInfo(iCurrentChannel).DataScaling * -8192 + myHeader.ChannelInfo(iCurrentChannel).DataOffset
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).SensorUnits = myHeader.ChannelInfo(iCurrentChannel).EngineeringUnits
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).m = myHeader.ChannelInfo(iCurrentChannel).DataScaling / 4
                                CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.ISensor).b = myHeader.ChannelInfo(iCurrentChannel).DataOffset

                            End If
                            ' The annotation comes from the split list when this entry has one.
                            ' Otherwise it is five spaces, which covers trailing empty annotations
                            ' removed by TrimEnd.
                            If myChar.Length > iCurrentChannel Then
                                currentDevice.Channels(iEnabledChannelCounter).Annotation = myChar(iCurrentChannel)
                            Else
                                currentDevice.Channels(iEnabledChannelCounter).Annotation = Space(5)
                            End If


                            For Each method In CType(currentDevice.Channels(iEnabledChannelCounter), WindowsApplication1.Pribero.Channels.IIn).PossibleReportingMethods
                                If method.Key = myHeader.ChannelInfo(iCurrentChannel).AcquisitionMode Then
                                    currentDevice.Channels(iEnabledChannelCounter).OversamplingMethod = method
                                End If
                            Next
                        End If

                    ElseIf myControl.GetType Is GetType(ComboBox) Then

                    End If
                    If iEnabledAnalog > 0 And bstandAloneUnlocked = False Then
                        Exit For
                    End If
                Next

                ' In locked mode, the header loop ends after the first entry that enabled any
                ' checkbox.
                If iEnabledDigital > 0 And bstandAloneUnlocked = False Then
                    Exit For
                End If
            Next

            ' Fills each frequency channel's combo box with one "<max> Hz" item per supported
            ' range. Here the Tag is matched against channel Number. The item whose Maximum equals
            ' the current Rate is selected, and the box is enabled whether or not the channel is.
            For Each myControl As Control In GroupBox2.Controls

                If myControl.GetType Is GetType(ComboBox) Then
                    For Each myChannel As WindowsApplication1.Pribero.Channels.IChannel In currentDevice.Channels
                        If CInt(myControl.Tag) = myChannel.Number Then
                            If TypeOf myChannel Is WindowsApplication1.Pribero.Channels.IFrequency Then
                                If myChannel.Enabled Then
                                    myControl.Enabled = True
                                Else
                                    myControl.Enabled = True
                                End If
                                myControl.Visible = True
                                CType(myControl, ComboBox).Items.Clear()
                                For Each myFrequencyRange In CType(myChannel, WindowsApplication1.Pribero.Channels.IFrequency).SupportedFrequencyRanges
                                    CType(myControl, ComboBox).Items.Add(myFrequencyRange.Maximum & " Hz")
                                    If CType(myChannel, WindowsApplication1.Pribero.Channels.IFrequency).Rate = myFrequencyRange.Maximum Then
                                        CType(myControl, ComboBox).SelectedItem = CType(myControl, ComboBox).Items.Item(CType(myControl, ComboBox).Items.Count - 1)
                                    End If
                                Next
                            Else

                            End If


                        End If


                    Next



                End If

            Next

            If TypeOf currentDevice Is WindowsApplication1.Pribero.Trigger.ITrigger Then


                ' The header's trigger source is used only when it is a valid index into
                ' ChannelInfo. The trigger's ChannelNumber is then converted from that entry's
                ' 1-based number to a 0-based index.
                If myHeader.TriggerChannelSource < myHeader.ChannelInfo.Count Then
                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).ChannelIndex = myHeader.TriggerChannelSource
                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).Enabled = myHeader.triggerMode
                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).PreTriggerLength = CUInt(myHeader.PretriggerCount)

                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).PostTriggerLength = CUInt(myHeader.PostTriggerCount)
                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).HysteresisValue = myHeader.HysteresisIndex
                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).Level = myHeader.TriggerLevel
                    ' XOR with iInvertTriggerSlope flips the stored slope on newer firmware. For
                    ' example, a header slope of 1 becomes 0 when the revision is 124 or more.
                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).Slope = myHeader.TriggerSlope Xor iInvertTriggerSlope
                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).ChannelNumber = myHeader.ChannelInfo(myHeader.TriggerChannelSource).ChannelNumber - 1
                Else
                    ' An out-of-range trigger source disables the trigger and zeroes its settings.
                    ' The channel number still comes from header entry 0, so at least one entry
                    ' must exist.
                    MsgBox("Trigger channel doesn't exist in currently enabled channels.  Trigger will be disabled.")
                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).ChannelIndex = 0
                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).Enabled = 0
                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).PreTriggerLength = 0

                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).PostTriggerLength = 0
                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).HysteresisValue = 0
                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).Level = 0.0
                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).Slope = 0
                    CType(currentDevice, WindowsApplication1.Pribero.Trigger.ITrigger).ChannelNumber = myHeader.ChannelInfo(CType(0, Integer)).ChannelNumber - 1
                End If


            End If

            ' Remote storage settings are copied to the device only when it implements IStorage,
            ' and the checkbox is set to match.
            If TypeOf currentDevice Is WindowsApplication1.Pribero.Storage.IStorage Then
                CType(currentDevice, WindowsApplication1.Pribero.Storage.IStorage).RemoteStorageEnabled = myHeader.RemoteStorageEnabled
                CType(currentDevice, WindowsApplication1.Pribero.Storage.IStorage).RemoteStorageLevel = myHeader.StorageTriggerSlope

                chkRemoteStorage.Checked = myHeader.RemoteStorageEnabled
            End If

            ' Each analog button is enabled exactly when the channel at its Tag index is enabled,
            ' so every button Tag must be a valid channel index.
            For Each myControl As Control In GroupBox1.Controls
                If myControl.GetType Is GetType(Button) Then
                    If currentDevice.Channels(CInt(myControl.Tag)).Enabled Then
                        myControl.Enabled = True

                    Else
                        myControl.Enabled = False

                    End If
                End If
            Next
            currentDevice.SetSampleInterval(myHeader.SampleInterval)

            ' In sample-interval mode 1 with no enabled channels, 1 second is shown instead of the
            ' header interval.
            If currentDevice.sampleIntervalMode = 1 Then
                If iEnabledAnalog > 0 Then
                    mySampleInterval = myHeader.SampleInterval
                Else
                    mySampleInterval = 1.0
                End If
            Else
                mySampleInterval = myHeader.SampleInterval
            End If

            ' Chooses the display unit from the interval: above 1 s in seconds (unit 0), above 1
            ' ms in milliseconds (unit 1), otherwise in microseconds (unit 2). For example, 0.0025
            ' shows "2.5" ms, and exactly 1.0 shows "1000" ms.
            If mySampleInterval > 1.0 Then
                txtSampleRate.Text = RoundValue(mySampleInterval, 16)
                cmbIntervalUnits.SelectedIndex = 0
            ElseIf mySampleInterval > 0.001 Then
                txtSampleRate.Text = RoundValue(mySampleInterval * 1000.0, 16)
                cmbIntervalUnits.SelectedIndex = 1
            Else
                txtSampleRate.Text = RoundValue(mySampleInterval * 1000000.0, 16)
                cmbIntervalUnits.SelectedIndex = 2
            End If

            ' The rate label shows 1/interval, for example 0.0025 s gives 400. A zero interval
            ' leaves the label untouched.
            If mySampleInterval <> 0.0 Then

                Dim iSR As Double = 1.0 / mySampleInterval
                lblSR.Text = iSR.ToString("#######.#########")
            End If

            ' With file storage mode 0, intervals below 1 ms are raised to 1 ms and the range
            ' label starts at 0.001. The header's analog checkboxes are checked again here, and
            ' each one increases iEnabledDigital.
            If myHeader.FileStorageMode = 0 Then
                If currentDevice.SampleInterval < 0.001 Then

                    currentDevice.SampleInterval = 0.001
                    txtSampleRate.Text = "1"
                    cmbIntervalUnits.SelectedIndex = 1
                    For iCurrentChannel = 0 To myHeader.ChannelCount - 1
                        iEnabledChannelCounter = myHeader.ChannelInfo(iCurrentChannel).ChannelNumber - 1
                        For Each myControl As Control In GroupBox1.Controls
                            If myControl.GetType Is GetType(CheckBox) Then
                                If myControl.Tag = iEnabledChannelCounter.ToString Then
                                    CType(myControl, CheckBox).Checked = True
                                    iEnabledDigital += 1
                                End If
                            End If
                        Next
                    Next

                End If
                myString = EngineeringNotation(RoundValue(0.001, 16)) & " to " & EngineeringNotation(RoundValue(currentDevice.SampleIntervalRange.Maximum, 16))
                lblIntervalRange.Text = myString

            Else
                ' In other storage modes, the lower limit shown is the device minimum times
                ' iEnabledDigital. For example, a minimum of 0.0001 with 4 enabled checkboxes
                ' gives 0.0004.
                myString = EngineeringNotation(RoundValue(currentDevice.SampleIntervalRange.Minimum * iEnabledDigital, 16)) & " to " & EngineeringNotation(RoundValue(currentDevice.SampleIntervalRange.Maximum, 16))
                lblIntervalRange.Text = myString
            End If
            If myHeader.ChannelCount > 0 Then
                ' Samples take 2 bytes, so scans = DataSize / 2 / ChannelCount; for example, 8000
                ' bytes over 4 channels gives 1000. A zero channel count skips the division.
                myScanCount = CLng(myHeader.DataSize / 2 / myHeader.ChannelCount)
            Else
            End If

            ' This cast is not guarded by a type test, so the device must implement IStorage at
            ' this point.
            CType(currentDevice, WindowsApplication1.Pribero.Storage.IStorage).HeaderSize = myHeader.HeaderSize
            If myHeader.FileStorageMode = FileStorageMode.CSV Then
                rbCSVformat.Checked = True
            Else
                rbWelrovanFormat.Checked = True
            End If

            ' Three modes follow. CircularRecordState 0 means non-circular recording with remote
            ' storage allowed. A circular state with triggerMode 0 means circular recording.
            ' Anything else means triggered recording. The last two turn remote storage off and
            ' disable its controls.
            If myHeader.CircularRecordState = 0 Then

                CType(currentDevice, WindowsApplication1.Pribero.Storage.IStorage).RecordingMode = WindowsApplication1.Pribero.Storage.RecordingMode.NONCIRCULAR
                rbNonTriggerMode.Checked = True
                chkRemoteStorage.Enabled = True

                btnConfigureTrigger.Enabled = False

                btnConfigureTimedStorage.Enabled = True
                btnConfigRemoteStorage.Enabled = True
                chkTimedStorage.Enabled = True
                chkRemoteStorage.Enabled = True
            ElseIf myHeader.triggerMode = 0 Then
                CType(currentDevice, WindowsApplication1.Pribero.Storage.IStorage).RecordingMode = WindowsApplication1.Pribero.Storage.RecordingMode.CIRCULAR
                rbCircularMode.Enabled = True
                rbCircularMode.Checked = True
                rbTriggerMode.Enabled = True
                btnConfigureTimedStorage.Enabled = True
                btnConfigureTrigger.Enabled = True
                btnConfigRemoteStorage.Enabled = False
                chkRemoteStorage.Checked = False
                chkRemoteStorage.Enabled = False
            Else
                CType(currentDevice, WindowsApplication1.Pribero.Storage.IStorage).RecordingMode = WindowsApplication1.Pribero.Storage.RecordingMode.TRIGGERED
                rbTriggerMode.Checked = True
                rbCircularMode.Enabled = True
                rbTriggerMode.Enabled = True
                btnConfigureTrigger.Enabled = True
                btnConfigureTimedStorage.Enabled = True
                btnConfigRemoteStorage.Enabled = False
                chkRemoteStorage.Checked = False
                chkRemoteStorage.Enabled = False
            End If



            ' The "info L" reply "1" unchecks local time. "0" or any other reply checks it. The
            ' box is visible in all three cases.
            myResultString = currentDevice.SendCommandWithEcho("info L", 1, 100).Replace(vbNullChar, "").Replace(vbCr, "")
            If myResultString = "1" Then
                chkLocalTime.Checked = False
                chkLocalTime.Visible = True
            ElseIf myResultString = "0" Then
                chkLocalTime.Checked = True
                chkLocalTime.Visible = True
            Else
                chkLocalTime.Checked = True
                chkLocalTime.Visible = True
            End If

            If bShowUTC = True Then
                chkLocalTime.Visible = True

            End If
            ' The I/O direction is read only when at least one supported channel type is IDigital.
            ' The reply is converted with Val, so non-numeric text gives 0.
            If iDigitalCount > 0 Then

                myResultString = currentDevice.SendCommandWithEcho("endo", 1, 200)
                IODirection = CInt(Val(myResultString))
            End If

            formLoaded = True

        ElseIf currentDevice.Status = 1 Then
            ' Status 1 disables every top-level control and then re-enables only Cancel.
            For Each myControl As Control In Me.Controls
                myControl.Enabled = False
            Next
            btnCancel.Enabled = True
            Exit Sub
        Else
            Exit Sub
        End If

        ' Devices on a LibUSBConnection cannot start recording from this form.
        If TypeOf currentDevice.Connection Is WindowsApplication1.Pribero.Connections.LibUSBConnection Then
            btnStartRecord.Enabled = False

        End If

        If TypeOf currentDevice Is WindowsApplication1.Pribero.Storage.ITimedStorage Then

            ' CInt throws on a non-numeric reply, and the outer Catch then closes the form. A
            ' value of 1 turns timed storage on for both the device and the header, so myHeader
            ' must implement ITimedStorage.
            iStorageFlag = CInt(currentDevice.SendCommandWithEcho("ud_dtr", 1, 200))
            If Val(iStorageFlag) = 1 Then
                CType(currentDevice, WindowsApplication1.Pribero.Storage.ITimedStorage).TimedStorageFlag = True
                CType(myHeader, WindowsApplication1.Pribero.Storage.ITimedStorage).TimedStorageFlag = True


                chkTimedStorage.Checked = True
            Else
                CType(currentDevice, WindowsApplication1.Pribero.Storage.ITimedStorage).TimedStorageFlag = False
                CType(myHeader, WindowsApplication1.Pribero.Storage.ITimedStorage).TimedStorageFlag = False

                chkTimedStorage.Checked = False
            End If

            ' The start time and date are joined and parsed with Date.Parse under the current
            ' culture. A date reply containing "today" is replaced by today's short date.
            Dim mytime As String = currentDevice.SendCommandWithEcho("ud_shms", 8, 200)
            Dim myDate As String = currentDevice.SendCommandWithEcho("ud_symd", 5, 200)

            If myDate.Contains("today") Then
                myDate = Now.ToShortDateString()
                CType(currentDevice, WindowsApplication1.Pribero.Storage.ITimedStorage).StartDateTime = Date.Parse(myDate & " " & mytime)

                CType(myHeader, WindowsApplication1.Pribero.Storage.ITimedStorage).StartDateTime = Date.Parse(myDate & " " & mytime)
            Else

                CType(currentDevice, WindowsApplication1.Pribero.Storage.ITimedStorage).StartDateTime = Date.Parse(myDate & " " & mytime)
                CType(myHeader, WindowsApplication1.Pribero.Storage.ITimedStorage).StartDateTime = Date.Parse(myDate & " " & mytime)

            End If


            mytime = currentDevice.SendCommandWithEcho("ud_ehms", 8, 200)
            myDate = currentDevice.SendCommandWithEcho("ud_eymd", 5, 200)
            ' An end date containing "daily" uses today's date with the end time and sets
            ' DailyRecordFlag. Any other reply is parsed as a full date with DailyRecordFlag
            ' cleared.
            If myDate.Contains("daily") Then
                CType(currentDevice, WindowsApplication1.Pribero.Storage.ITimedStorage).endDateTime = Date.Parse(Now.ToShortDateString & " " & mytime)
                CType(myHeader, WindowsApplication1.Pribero.Storage.ITimedStorage).endDateTime = Date.Parse(Now.ToShortDateString() & " " & mytime)

                CType(currentDevice, WindowsApplication1.Pribero.Storage.ITimedStorage).DailyRecordFlag = True
                CType(myHeader, WindowsApplication1.Pribero.Storage.ITimedStorage).DailyRecordFlag = True


            Else

                CType(currentDevice, WindowsApplication1.Pribero.Storage.ITimedStorage).endDateTime = Date.Parse(myDate & " " & mytime)
                CType(myHeader, WindowsApplication1.Pribero.Storage.ITimedStorage).endDateTime = Date.Parse(myDate & " " & mytime)

                CType(currentDevice, WindowsApplication1.Pribero.Storage.ITimedStorage).DailyRecordFlag = False
                CType(myHeader, WindowsApplication1.Pribero.Storage.ITimedStorage).DailyRecordFlag = False


            End If

        Else
            chkTimedStorage.Checked = False
        End If


        myResultString = currentDevice.SendCommandWithEcho("ree quiet 0", 0, 100)

        ' Only bit value 8 of the numeric reply is kept. For example, a reply of "12" gives 12 And
        ' 8 = 8, which checks record-on-startup when it is supported.
        iTemp = CInt(CLng(Val(myResultString)) And 8L)


        If currentDevice.RecordOnPUSupported Then

            If iTemp = 8 Then
                chkRecordOnStartup.Checked = True
            Else
                chkRecordOnStartup.Checked = False
            End If
        End If

        btnConfigureDevice.Enabled = True
        btnCancel.Enabled = True
        ' channelsEnabled receives the number of checkboxes the header pass checked in both
        ' groups.
        channelsEnabled = iEnabledAnalog
        formLoaded = True

        ' cmbCh9 is usable only while chkDigital1 is checked.
        cmbCh9.Enabled = chkDigital1.Checked
        Catch ex As Exception
            ' Any unhandled error, including ones rethrown from the header read, is shown, logged,
            ' and closes the form.
            MsgBox("Error in " & ex.TargetSite.Name & vbCrLf & _
               ex.Message & vbCrLf & ex.StackTrace)
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
               ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Me.Close()
        End Try

    End Sub
End Class
