Imports System.Threading
Imports WindowsApplication1.Pribero.Devices
Imports System.Text
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.Pribero.DI
Imports System.Diagnostics
Partial Public Class frmStandaloneSetup
    Inherits System.Windows.Forms.Form

#Region "setup ch 1 - 8"

#Region "start record channel 1"

#End Region
#Region "analog Stuff"

#Region "CheckBox Stuff"
 ''' <summary>
 ''' Builds myHeader from the enabled channels and the form settings and pushes the interval,
 ''' trigger and power-up options to currentDevice. It returns 0 on success and -1 after any
 ''' rejected setting or exception. Each rejection shows a message box first.
 ''' </summary>
 Private Function PrepareHeader() As Integer
        Dim analogChannelsSelected As Integer = 0
        Dim digitalChannels As Integer = 0
        Dim sampleRateChange As Boolean
        Dim sampleInterval As Double
        Dim sampleRange As SampleIntervalRange
        Dim sampleAsString As String
        Dim triggerChanFound As Boolean = False
        Dim channelIndex As Integer = 0
        Dim bChannelWarning As Boolean = False
        Dim beenWarned As Boolean = False
        Dim minSamplesToRecord As Integer = 0
        Dim maxSamplesToRecord As Integer = 0
        Dim chanEnabeld As Integer = 0
        Dim headerSize As Integer
        Try
            'first come up with all the channels in play and add them to the channelInfo array
            myHeader.ChannelInfo.Clear()
            For Each myChannel As Pribero.Channels.IChannel In currentDevice.Channels
                If myChannel.Enabled = True Then
                    Dim myTempChannelInfo As New ChannelInfo
                    chanEnabeld = chanEnabeld + 1
                    If TypeOf myChannel Is Pribero.Channels.IDigital Then
                        digitalChannels = digitalChannels + 1
                    End If


                    ' Every enabled channel must implement IWelrovanChannel, otherwise the cast
                    ' throws and the function returns -1.
                    Dim myWelrovanChannel As Pribero.IWelrovanChannel = myChannel
                    'convert the welrovan channel to a myChanneInfo item
                    Dim myTempChannel As New ChannelInfo
                    With myTempChannel
                        .DisplayScaling = myWelrovanChannel.windowSlope
                        .DisplayOffset = myWelrovanChannel.windowOFfset

                        .DataScaling = myWelrovanChannel.euSlope
                        .DataOffset = myWelrovanChannel.euOffset

                        .EngineeringUnits = myWelrovanChannel.engineeringUnits
                        .Reserved2 = 0
                        ' A channel number above 255 throws OverflowException here.
                        .ChannelNumber = CType(myChannel.Number, Byte)
                        If TypeOf myChannel Is Pribero.Channels.IAnalogVoltage Then
                            .UnipolarFlag = CType(myChannel, Pribero.Channels.IAnalogVoltage).unipolarFlag
                        Else
                            ' Channels that are not analog voltage are always marked unipolar.
                            .UnipolarFlag = 1
                        End If
                        .MVFullScale = myWelrovanChannel.mvFullScale
                        .GainIndex = myWelrovanChannel.gGainIndex
                        .TCType = myWelrovanChannel.thermocoupleType
                        .ExtendedMVFullScaleFlag = myWelrovanChannel.useNewRangeFlag
                        .ExtendedGainIndexFlag = myWelrovanChannel.useNewGainFlag
                        If TypeOf myChannel Is Pribero.Channels.IThermocouple Then
                            .TCChannelFlag = 1
                            .NonLinearFlag = 1
                        Else
                            .TCChannelFlag = 0
                            .NonLinearFlag = 0
                        End If

                        If TypeOf myChannel Is Pribero.Channels.IDigital Then
                            .DigialChannelFlag = 1
                        Else
                            .DigialChannelFlag = 0
                        End If
                        .AcquisitionMode = myWelrovanChannel.acquisitionMode
                        .UserAnnotation = myChannel.Annotation
                    End With
                    myHeader.ChannelInfo.Add(myTempChannel)
                End If
            Next
            ' With no channel enabled, the function returns before anything is sent to the device.
            If chanEnabeld > 0 Then
                myHeader.ChannelCount = chanEnabeld
            Else
                MsgBox("No Channels Selected")
                Return -1
            End If
            'find out if the sample rate that is being asked for is possible and if it is not, set the limit to the trigger page
            sampleInterval = Math.Round(Val(txtSampleRate.Text) * (10 ^ (cmbIntervalUnits.SelectedIndex * -3)), 9)

            sampleInterval = Math.Round(Val(txtSampleRate.Text) * (10 ^ (cmbIntervalUnits.SelectedIndex * -3)), 9)
            If currentDevice.SampleIntervalRange.ContainsValue(sampleInterval) Then
                ' The interval must leave time to sample every enabled channel. For example, 4
                ' channels at a MaxThroughput of 10000 need at least 0.0004 s. A device that is
                ' not IStorage throws here and the function returns -1.
                If sampleInterval < (chanEnabeld) / (CType(currentDevice, Pribero.Storage.IStorage).MaxThroughput) Then
                    sampleAsString = "The sample interval specified is outside the allowable range. "
                    Dim response As MsgBoxResult
                    response = MsgBox(sampleAsString, 0)
                    Return -1
                Else
                    If rbCSVformat.Checked Then
                    ' In CSV storage the floor is a fixed 0.001 s instead of the device minimum.
                    If sampleInterval < 0.001 Or sampleInterval > currentDevice.SampleIntervalRange.Maximum Then
                        sampleAsString = "The sample interval specified is outside the allowable range. "
                        Dim response As MsgBoxResult
                        response = MsgBox(sampleAsString, 0)
                        Return -1
                    End If
                Else

                    If sampleInterval < currentDevice.SampleIntervalRange.Minimum Or sampleInterval > currentDevice.SampleIntervalRange.Maximum Then
                            sampleAsString = "The sample interval specified is outside the allowable range. "
                            Dim response As MsgBoxResult
                            response = MsgBox(sampleAsString, 0)
                            Return -1
                        End If
                    End If

                ' The device may round the requested interval to a value it supports. The value
                ' read back, not the typed one, goes into the header.
                currentDevice.SetSampleInterval(sampleInterval)
                Dim tmpInterval As Double
                tmpInterval = currentDevice.GetSampleInterval()
                myHeader.SampleInterval = tmpInterval
                If sampleInterval <> tmpInterval Then
                    sampleAsString = "The sample interval specified is not possible. WelroVan dashboard has set your sample interval to " + EngineeringNotation(tmpInterval) + ". Click the Cancel button to go back and change your sample interval or click OK to keep the interval at " + EngineeringNotation(tmpInterval) + "."

                    Dim response As MsgBoxResult
                    ' Style 1 is OK/Cancel. OK keeps the device's value and continues, and Cancel
                    ' returns -1.
                    response = MsgBox(sampleAsString, 1)
                    If response = MsgBoxResult.Cancel Then
                        Return -1
                    End If

                End If
            End If
            Else
                MsgBox("The sample interval specified is outside the allowable range.")
                Return -1
            End If
            'find out if we are to store data as binary or CSV
            If rbCSVformat.Checked Then
                myHeader.FileStorageMode = FileStorageModeEnum.CSV
            Else
                myHeader.FileStorageMode = FileStorageModeEnum.Binary
            End If
            'we're trying to find out in which record mode the user wants the data- circular, etc
            If rbNonTriggerMode.Checked = True Then
                'this is non trigger mode
                sampleRateChange = False
                'this is the non-trigger mode
                sampleRateChange = False
                ' Non-trigger recordings use a 1156-byte header. Trigger and circular modes both
                ' use 1536, which matches the number of bytes GetHeaderFromDevice reads back.
                headerSize = 1156
                myHeader.CircularRecordState = 0
            ElseIf rbTriggerMode.Checked Then

                'this is the trigger mode
                ' We need to calculate the Pretrigger scans number and post trigger scans number

                For Each myChannel As Pribero.Channels.IChannel In currentDevice.Channels
                    If myChannel.Enabled Then
                        If TypeOf myChannel Is Pribero.Channels.IDigital Then
                        Else
                            analogChannelsSelected = analogChannelsSelected + 1
                        End If
                        If myChannel.Number = myTrigger.ChannelNumber Then
                            triggerChanFound = True
                        End If
                    End If

                Next
                ' check to see if the number of analog channels is at least 1.  In triggered mode, we need that.
                If analogChannelsSelected = 0 Then
                    MsgBox("Trigger mode requires at least 1 Analog channel enabled.")
                    Return -1
                End If
                'if the trigger channel is not enabled, show a warning MESSAGE and return
                If triggerChanFound = False Then
                    MsgBox("Trigger channel doesn't exist in currently enabled channels. ")
                    Return -1
                End If
                headerSize = 1536
                myHeader.CircularRecordState = 1
            Else
                headerSize = 1536
                myHeader.CircularRecordState = 1
            End If
            myHeader.RecordOnPowerUp = bRecordOnPowerUp
            ' Set The HeaderSize
            myHeader.HeaderSize = headerSize And 65535
            ' The header size is stored little-endian in bytes 6 and 7. For example, 1536 (&H600)
            ' gives byte 6 = 0 and byte 7 = 6, and 1156 (&H484) gives 132 and 4. myByteArray must
            ' already hold at least 8 bytes.
            myByteArray(6) = headerSize And 255
            myByteArray(7) = (headerSize And 65280) >> 8

            sampleInterval = Math.Round(Val(txtSampleRate.Text) * (10 ^ (cmbIntervalUnits.SelectedIndex * -3)), 9)


            If currentDevice.SampleIntervalRange.ContainsValue(sampleInterval) Then
                currentDevice.SetSampleInterval(sampleInterval)
                sampleInterval = currentDevice.GetSampleInterval()
            Else
                MsgBox("Invalid sample rate")
                Return -1
            End If


            If TypeOf currentDevice Is Pribero.Trigger.ITrigger Then
                ' Initialize the Pre-Post trigger counters
                If rbTriggerMode.Checked Or rbCircularMode.Checked Then
                    For Each myChannel As IChannel In currentDevice.Channels
                        'find the AnalogVoltage object and set its input range
                        'this assumes that there is just one AnalogVoltageChannel in the list...otherwise, we would have to see if the myChannel.Number = the Analog voltage's number
                        If TypeOf myChannel Is IAnalogVoltage Then

                            If (myChannel.Enabled) Then
                                'this is the one we want to set the Anlong

                                If myChannel.Number = CType(currentDevice, Pribero.Trigger.ITrigger).ChannelNumber Then
                                    ' An Enabled value of 1 gives triggerMode 3, and 0 gives 0.
                                    myHeader.triggerMode = CType(currentDevice, Pribero.Trigger.ITrigger).Enabled * 3
                                    myHeader.PretriggerCount = CType(currentDevice, Pribero.Trigger.ITrigger).PreTriggerLength
                                    myHeader.PostTriggerCount = CType(currentDevice, Pribero.Trigger.ITrigger).PostTriggerLength
                                    myHeader.HysteresisIndex = CType(currentDevice, Pribero.Trigger.ITrigger).HysteresisValue
                                    myHeader.TriggerLevel = CType(currentDevice, Pribero.Trigger.ITrigger).Level
                                    myHeader.TriggerSlope = CType(currentDevice, Pribero.Trigger.ITrigger).Slope
                                    myHeader.RearmAfterTrigger = CType(currentDevice, Pribero.Trigger.ITrigger).ReArm
                                    ' channelIndex is the position among enabled IAnalogVoltage
                                    ' channels, not the channel number. With enabled voltage
                                    ' channels 2, 5 and 7 and the trigger on 5, the index is 1.
                                    myHeader.TriggerChannelSource = channelIndex
                                    CType(currentDevice, Pribero.Trigger.ITrigger).ChannelIndex = channelIndex
                                    'we used to know that the trigger is one of the string list of channels. No more...
                                    triggerChanFound = True
                                End If
                                ' The index advances only for enabled IAnalogVoltage channels, so
                                ' other channel types never shift the trigger position.
                                channelIndex = channelIndex + 1
                            End If
                        End If
                    Next
                    ' Check the count.
                    If (myHeader.ChannelCount * (myHeader.PretriggerCount + myHeader.PostTriggerCount)) < 1024 Then
                        MsgBox("The minimum number of Scans to record must be no less than " + Math.Ceiling(1024 / myHeader.ChannelCount).ToString + " with " + myHeader.ChannelCount.ToString + " channels enabled.")
                        Return -1
                    End If
                    ' The upper limit is 2^32 samples in total. With 4 channels that allows at
                    ' most 1073741824 scans.
                    If (myHeader.ChannelCount * (myHeader.PretriggerCount + myHeader.PostTriggerCount)) > 4294967296 Then
                        MsgBox("The maximum number of Scans to record must be no greater than " + Math.Floor(4294967296 / myHeader.ChannelCount).ToString + " with " + myHeader.ChannelCount.ToString + " channels enabled.")
                        Return -1
                    End If
                    ' In circular mode this is the only check that the trigger channel is enabled.
                    ' In trigger mode the flag may already be True from the earlier loop.
                    If triggerChanFound = True Then
                    Else
                        MsgBox("Trigger channel doesn't exist in currently enabled channels.")

                        Return -1

                    End If

                Else
                    ' Without trigger or circular mode, the device's trigger settings are zeroed
                    ' so earlier pre/post lengths and levels do not carry over.
                    CType(currentDevice, Pribero.Trigger.ITrigger).ChannelIndex = 0
                    CType(currentDevice, Pribero.Trigger.ITrigger).Enabled = 0
                    CType(currentDevice, Pribero.Trigger.ITrigger).PreTriggerLength = 0
                    CType(currentDevice, Pribero.Trigger.ITrigger).PostTriggerLength = 0
                    CType(currentDevice, Pribero.Trigger.ITrigger).HysteresisValue = 0
                    CType(currentDevice, Pribero.Trigger.ITrigger).Level = 0
                    CType(currentDevice, Pribero.Trigger.ITrigger).Slope = 0
                End If
            Else

            End If
            ' These commands are reached only after every check above has passed. An early return
            ' of -1 leaves the stored power-up and DTR options unchanged, although the sample
            ' interval may already have been sent to the device.
            If bRecordOnPowerUp Then
                sampleAsString = currentDevice.SendCommandWithEcho("ud_pwronrecord 1", 1, 100) '=true
            Else
                sampleAsString = currentDevice.SendCommandWithEcho("ud_pwronrecord 0", 1, 100) '=false
            End If
            If chkTimedStorage.Checked Then
                sampleAsString = currentDevice.SendCommandWithEcho("ud_dtr 1", 0, 100) '=1 to disable DTR from goign low. when data is transmitted
            Else
                sampleAsString = currentDevice.SendCommandWithEcho("ud_dtr 0", 1, 100) '=0 to enable DTR from goign low. when data is transmitted
            End If

            Return 0
        Catch ex As Exception

            sampleAsString = ex.Message
            logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace 'UPDATE ERROR LOG
            SaveToLogFile(logFileName, logText) 'SAVE ERROR LOG
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Reads the 1536-byte header one byte per ud_cfgrd request. Only LibUSB and UDP connections
    ''' are read. For any other connection the array is returned all zero. An exception is logged
    ''' and passed on to the caller, and Disconnect is skipped.
    ''' </summary>
    Private Function GetHeaderFromDevice(ByVal myTempDevice As IDevice) As Byte()
        Dim myByteArray(20) As Byte
        Dim result(512) As Byte

        Dim myFullByteArray(1535) As Byte
        Dim sampleAsString As String
        Dim headerSize As Integer = 1536
        Dim i As Integer
        Dim myByte As Byte

        Try
            If TypeOf myTempDevice.Connection Is LibUSBConnection Then
                myTempDevice.Connection.Connect()
                For i = 0 To headerSize - 1
                    myFullByteArray(i) = ReadHeaderByte(myTempDevice.Connection, i)
                Next
            ElseIf TypeOf myTempDevice.Connection Is UsbConnection Then
            ElseIf TypeOf myTempDevice.Connection Is UDPConnection Then
                myTempDevice.Connection.Connect()
                For i = 0 To headerSize - 1
                    myFullByteArray(i) = ReadHeaderByte(myTempDevice.Connection, i, True)
                Next
            Else
                'nothing
            End If
            myTempDevice.Connection.Disconnect()
            Return myFullByteArray
        Catch ex As Exception
            sampleAsString = ex.Message

            logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace 'UPDATE ERROR LOG
            SaveToLogFile(logFileName, logText) 'SAVE ERROR LOG
            Throw
        End Try
    End Function
    Private Function ReadHeaderByte(ByVal myConnection As UDPConnection, ByVal Offset As Integer, ByVal bLeaveConnected As Boolean) As Byte
        ' this commnad doesn't seem to work when the device hasn't yet been opened with an ROSET command. 2/5/14
        Dim command As String = "ud_cfgrd " & Offset & ControlChars.Cr
        Dim sampleAsString As String
        Dim result(20) As Byte
        Dim myOneReturnedByte As Byte
        Dim resultBytes(512) As Byte
        Dim bytesRead As Integer
        Dim cmdStartIndex As Integer
        Dim subString As String
        Dim start0 As Integer
        Dim bContinue As Boolean = True
        Dim nTimesTried As Integer = 0
        Try
            ' All I/O goes through currentDevice.Connection. The myConnection argument only
            ' chooses which overload runs.
            If TypeOf currentDevice.Connection Is IConnectionIO Then
                result = System.Text.Encoding.ASCII.GetBytes(command)
                ' The loop ends when a read returns at least one byte. After three silent
                ' attempts the read fails with a TimeoutException.
                While bContinue
                    CType(currentDevice.Connection, IConnectionIO).Write(result, 0, command.Length)
                    ' The size of 13 is not a limit: Read returns the whole reply datagram, so a
                    ' reply to a three- or four-digit offset is parsed whole.
                    bytesRead = CType(currentDevice.Connection, IConnectionIO).Read(resultBytes, 0, 13) 'len("ud_cfgrd 2000 152")
                    If bytesRead > 0 Then
                        bContinue = False
                    End If
                    nTimesTried = nTimesTried + 1
                    If bContinue And nTimesTried >= 3 Then Throw New TimeoutException("The device did not answer " & command.Trim)
                End While

                sampleAsString = Encoding.ASCII.GetString(resultBytes, 0, bytesRead)
                ' The space search starts 10 characters past the start of "ud_cfgrd ", which is
                ' one character beyond the space after the command word, so it lands on the space
                ' after the offset. If no such space exists, IndexOf gives -1 and Substring
                ' throws, and the Catch passes the failure on.
                cmdStartIndex = sampleAsString.IndexOf(" ", sampleAsString.IndexOf("ud_cfgrd ") + 10)
                subString = sampleAsString.Substring(cmdStartIndex)
                ' CByte throws on any value above 255. The exception lands in the Catch, which
                ' logs it and passes it on, so a bad reply fails the header read.
                myOneReturnedByte = CByte(Val(subString))

            Else
                'nothing
            End If

            Return myOneReturnedByte

        Catch ex As Exception
            sampleAsString = ex.Message
            myOneReturnedByte = 0
            logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace 'UPDATE ERROR LOG
            SaveToLogFile(logFileName, logText) 'SAVE ERROR LOG
            Throw
        End Try
    End Function

#Region "low level comm functions"

    Private Function ReadHeaderByte(ByVal myConnection As LibUSBConnection, ByVal Offset As Integer) As Byte
        ' this commnad doesn't seem to work when the device hasn't yet been opened with an ROSET command. 2/5/14
        Dim command As String = "ud_cfgrd " & Offset & ControlChars.Cr
        Dim sampleAsString As String
        Dim result(20) As Byte
        Dim myOneReturnedByte As Byte
        Dim resultBytes(512) As Byte
        Dim bytesRead As Integer
        Dim cmdStartIndex As Integer
        Dim subString As String
        Dim start0 As Integer

        Try
            If TypeOf currentDevice.Connection Is IConnectionIO Then
                result = System.Text.Encoding.ASCII.GetBytes(command)
                
                CType(currentDevice.Connection, IConnectionIO).Write(result, 0, command.Length)
                
                bytesRead = CType(currentDevice.Connection, IConnectionIO).Read(resultBytes, 0, 13) 'len("ud_cfgrd 2000 152")
                

                sampleAsString = Encoding.ASCII.GetString(resultBytes, 0, bytesRead)
                ' Same parsing as the UDP overload. A reply without the expected spaces throws,
                ' and the Catch passes the failure on.
                cmdStartIndex = sampleAsString.IndexOf(" ", sampleAsString.IndexOf("ud_cfgrd ") + 10)
                subString = sampleAsString.Substring(cmdStartIndex)
                myOneReturnedByte = CByte(Val(subString))

            Else
                'nothing
            End If

            Return myOneReturnedByte

        Catch ex As Exception
            sampleAsString = ex.Message
            logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace 'UPDATE ERROR LOG
            SaveToLogFile(logFileName, logText) 'SAVE ERROR LOG
            myOneReturnedByte = 0
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Sends "ud_cfgwr &lt;offset&gt; &lt;byte&gt;" followed by CR. For example, offset 6 with
    ''' value 0 sends "ud_cfgwr 6 0".
    ''' </summary>
    Private Function WriteHeaderByte(ByVal myConnection As IConnection, ByVal Offset As Integer, ByVal ByteToWrite As Byte) As Integer
        Dim sampleAsString As String
        Dim command As String = "ud_cfgwr " + Offset.ToString + " " + ByteToWrite.ToString + ControlChars.Cr
        Dim result(20) As Byte
        Dim myOneReturnedByte As Byte
        Dim resultBytes(512) As Byte
        Dim bytesWriteen As Integer = 0
        Dim bytesRead As Integer = 0
        Dim cmdIndex As Integer
        Dim subString As String
        Dim bRetVal As Integer = 0
        Dim nTimesWarned As Integer = 0

        Try
            If TypeOf currentDevice.Connection Is IConnectionIO Then


                result = System.Text.Encoding.ASCII.GetBytes(command)

                bytesWriteen = CType(currentDevice.Connection, IConnectionIO).Write(result, 0, command.Length)
                ' For this offset only, the reply is read after a 200 ms wait. DoEvents lets other
                ' form events, including clicks, run during the wait.
                If Offset = myConstants.CODASPAR_OFFSET Then
                    Thread.Sleep(200)
                    System.Windows.Forms.Application.DoEvents()
                    bytesRead = CType(currentDevice.Connection, IConnectionIO).Read(resultBytes, 0, 13) 'len("ud_cfgrd 2000 152")
                ElseIf Offset = myConstants.COMMIT_HEADER_INDEX Then

                    Dim myStopWatch As New Stopwatch
                    myStopWatch.Start()
                    ' For the commit offset the wait is 500 ms before the reply is read.
                    Thread.Sleep(500)
                    System.Windows.Forms.Application.DoEvents()
                    
                    bytesRead = CType(currentDevice.Connection, IConnectionIO).Read(resultBytes, 0, 13) 'len("ud_cfgrd 2000 152")
                    myStopWatch.Stop()
                    Dim elapsedTime As Integer = myStopWatch.ElapsedMilliseconds
                    
                Else
                    bytesRead = CType(currentDevice.Connection, IConnectionIO).Read(resultBytes, 0, 13) 'len("ud_cfgrd 2000 152")
                End If

                ' A reply shorter than 13 bytes makes the function return 0 even though the write
                ' went out. A full reply returns the bytes written, and an exception returns -1.
                If bytesRead < 13 Then
                    sampleAsString = bytesRead 'if command sent is less than 11 bytes, WDH auto appends CR to the end 

                Else
                    sampleAsString = Encoding.ASCII.GetString(resultBytes, 0, bytesRead)
                    cmdIndex = sampleAsString.IndexOf(" ", sampleAsString.IndexOf("ud_cfgwr ") + 10)
                    subString = sampleAsString.Substring(cmdIndex)
                    bRetVal = bytesWriteen
                End If

            Else
                'nothing
            End If


        Catch ex As Exception
            sampleAsString = ex.Message
            logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace 'UPDATE ERROR LOG
            SaveToLogFile(logFileName, logText) 'SAVE ERROR LOG
            bRetVal = -1
        End Try
        Return bRetVal
    End Function
#End Region

#End Region
#End Region
#End Region
#Region "setup ch 9 - 16"


#Region "setup ch 17 - 24"


#End Region
#End Region
   
    ''' <summary>
    ''' Keeps each channel's Enabled flag in step with its check box and refreshes the
    ''' interval-range label.
    ''' </summary>
    Private Sub chkAnalog_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim vSampleRange As String
        Try
            channelsEnabled = 0
            'found the code in internet

            For Each ctl As Control In GroupBox1.Controls
                ' Only buttons in GroupBox1 are matched by Tag. Tag is also the index into
                ' currentDevice.Channels.
                If ctl.GetType = GetType(Button) Then
                    If ctl.Tag = CType(sender, CheckBox).Tag Then
                        If CType(sender, CheckBox).Checked Then
                            ctl.Enabled = True
                            ' Checking a box always resets the input range to the first possible
                            ' range, replacing any earlier choice.
                            CType(currentDevice.Channels(ctl.Tag), Pribero.Channels.IIn).InputRange = CType(currentDevice.Channels(ctl.Tag), Pribero.Channels.IIn).PossibleInputRanges(0)

                            ' This is to set default configuration for channel if not already set
                            ' This is a good place to set default configuration settings for 
                            ' channels now since we will set up the hardware now and the Windows application later

                            currentDevice.Channels(ctl.Tag).Initialize()

                            currentDevice.Channels(ctl.Tag).Enabled = True
                        Else
                            ' Unchecking disables the channel and its button but leaves its other
                            ' settings as they were.
                            currentDevice.Channels(ctl.Tag).Enabled = False
                            ctl.Enabled = False
                        End If
                    End If
                End If
            Next
            For Each ctl As Control In GroupBox1.Controls
                If ctl.GetType = GetType(CheckBox) Then

                    If CType(ctl, CheckBox).Checked = True Then
                        channelsEnabled = channelsEnabled + 1
                    End If
                End If
            Next


            ' The count covers check boxes in both group boxes, so the label range uses every
            ' checked channel.
            For Each ctl As Control In GroupBox2.Controls
                If ctl.GetType = GetType(CheckBox) Then
                    If CType(ctl, CheckBox).Checked = True Then
                        channelsEnabled = channelsEnabled + 1
                    End If
                End If
            Next

            ' The label follows the storage mode held in myHeader, which changes only when
            ' PrepareHeader runs.
            If myHeader.FileStorageMode = FileStorageModeEnum.CSV Then
                vSampleRange = EngineeringNotation(0.001) + " to " + EngineeringNotation(
                                              currentDevice.SampleIntervalRange.Maximum)
            Else
                ' In binary mode the shortest interval grows with the channel count. For example,
                ' a 0.0001 s device minimum with 4 channels shows 0.0004 s.
                vSampleRange = EngineeringNotation(RoundValue(currentDevice.SampleIntervalRange.Minimum *
                                              channelsEnabled, 16)) + " to " + EngineeringNotation(
                        RoundValue(currentDevice.SampleIntervalRange.Maximum, 16))

            End If
            Me.lblIntervalRange.Text = vSampleRange
        Catch ex As Exception
            Dim sampleAsString As String
            sampleAsString = ex.Message
            logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace 'UPDATE ERROR LOG
            SaveToLogFile(logFileName, logText) 'SAVE ERROR LOG
        End Try
    End Sub

End Class
