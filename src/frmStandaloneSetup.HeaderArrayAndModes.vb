' Packs the current device's settings and each enabled channel into a fixed-layout byte header,
' and reads trigger settings back from the same offsets. It also keeps the device's recording
' mode, trigger enable and related controls in step with the form's radio buttons and channel
' checkboxes. The members share several pieces of state: currentDevice, myHeader (header size,
' channel table pointer, storage flags) and iInvertTriggerSlope, which MyDeviceHeaderToArray and
' GetTrigger both XOR into the slope bit. Every catch block reports through logText and
' SaveToLogFile(logFileName, ...). A separate shared function tests a decoded key against a device
' serial number.
Imports System.Management
Imports System.Text
Imports WindowsApplication1.Pribero
Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.Pribero.Devices


Partial Public Class frmStandaloneSetup
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Writes into the caller's byteArray, which must hold at least myHeader.HeaderSize bytes
    ''' because the last write lands at HeaderSize - 2. Bytes the code never touches, such as 4-5,
    ''' keep whatever the buffer already held. The function returns 0 both on success and after an
    ''' exception; a failure shows a message box and is logged rather than reported to the caller.
    ''' </summary>
    Private Function MyDeviceHeaderToArray(ByVal aDevice As IDevice, ByVal byteArray() As Byte) As Integer
        '''''DeviceHeaderToArray code is ported from Welrovan.dll.  Header Version 48843A
        '''''Virtual DeviceHeaderToArray decodes deviceHeader to byte array


        Dim iPointer As Long = 0
        Dim j As Integer
        Dim z As Integer = 0
        Dim sampleInterval As Double
        Dim annotationLength As Integer = 0
        Dim tempAnnotationArray() As Byte
        Dim missingBytes As Integer
        Dim myStringLen As Integer
        Dim sSetupAnnotation As String = " "
        Dim myFileStoreMode As UInt16

        ' The pre-trigger value is DecimationFactor * AveragingCounter. Only its low 16 bits go to
        ' offset 2, while bits 16-23 are folded into the word at offset 0.
        Dim myPreTrigger As Long = aDevice.DecimationFactor * aDevice.AveragingCounter
        Dim iIndex As Int32
        Dim fByteSwap As Single
        Dim myAnnotation As UInt64
        Dim eu As Double
        Dim channelInfo() As Byte
        Dim tempArray() As Byte
        Dim j1 As Integer
        Dim startChannelAddr As Int32


        Try

            iPointer = 0

            j = 0
            ' z counts the enabled channels. It sizes the packed channel table and decides where
            ' the annotation block starts after it.
            For j = 0 To aDevice.Channels.Count - 1
                If aDevice.Channels(j).Enabled Then
                    z += 1
                End If
            Next

            If aDevice.sampleIntervalMode = 1 Then
                myPreTrigger = myPreTrigger
            End If

            ' Adds the enabled channel count to bits 16-23 of the pre-trigger value shifted down
            ' into bits 8-15. For example, z = 3 and myPreTrigger = &H12345 give (&H10000 >> 8) +
            ' 3 = &H103, and the first two bytes of that Long are copied to offset 0.
            iPointer = z + ((myPreTrigger And &HFF0000) >> 8)
            Array.Copy(System.BitConverter.GetBytes(iPointer), 0, byteArray, 0, 2)

            Array.Copy(System.BitConverter.GetBytes(myPreTrigger), 0, byteArray, 2, 2)


            ' Offset 6 holds the header size, offset 8 a 4-byte zero, and offset 12 the constant
            ' 8.
            iPointer = myHeader.HeaderSize
            Array.Copy(System.BitConverter.GetBytes(iPointer), 0, byteArray, 6, 2)

            iPointer = 0
            Array.Copy(System.BitConverter.GetBytes(iPointer), 0, byteArray, 8, 4)

            iPointer = 8
            Array.Copy(System.BitConverter.GetBytes(iPointer), 0, byteArray, 12, 4)

            myStringLen = 0
            sSetupAnnotation = ""

            ' Builds one string of the enabled channels' annotations, each followed by a Chr(0).
            ' myStringLen counts each annotation plus its terminator, so "T1" and "Flow" give 3 +
            ' 5 = 8.
            For Each channel As IChannel In aDevice.Channels
                If channel.Enabled Then
                    myStringLen += channel.Annotation.Length + 1
                    sSetupAnnotation = sSetupAnnotation & channel.Annotation & Chr(0)
                End If
            Next

            ' The annotation length is stored little-endian at bytes 16-17 by explicit masking, so
            ' more than 65535 characters would be truncated.
            byteArray(16) = myStringLen And &HFF
            byteArray(17) = (myStringLen And &HFF00) >> 8
            byteArray(24) = 1
            byteArray(25) = 1
            ' Assigning z to a Byte is a checked conversion, so more than 255 enabled channels
            ' would raise an overflow that the catch block handles.
            byteArray(26) = z


            sampleInterval = aDevice.SampleInterval
            If aDevice.sampleIntervalMode = 1 Then
                sampleInterval = sampleInterval
            End If


            ' The sample interval is stored as an 8-byte Double at offset 28.
            Array.Copy(System.BitConverter.GetBytes(sampleInterval), 0, byteArray, 28, 8)

            ' Byte 65 packs grid (bit 0), annotation enabled (bit 1), annotation state (from bit
            ' 2), compression (from bit 4) and recording mode (from bit 6). For example, grid 1,
            ' annotation 1, compression 0 and recording mode 1 give 1 Or 2 Or 64 = &H43.
            iPointer = (myHeader.GridEnabled) Or ((myHeader.AnnotationEnabled) << 1) _
                Or ((myHeader.AnnotationState) << 2) _
                Or ((myHeader.CompressionMode) << 4) _
                Or (CType(aDevice, Pribero.Storage.IStorage).RecordingMode << 6)

            byteArray(65) = iPointer And &HFF


            ' Bytes 68-99 get the sequence 0 to 31, and byte 100 gets 2.
            tempArray = {&H0, &H1, &H2, &H3, &H4, &H5, &H6, &H7, &H8, &H9, &HA, &HB, &HC, &HD, &HE, &HF, &H10, _
                            &H11, &H12, &H13, &H14, &H15, &H16, &H17, &H18, &H19, &H1A, &H1B, &H1C, &H1D, &H1E, &H1F}

            Array.Copy(tempArray, 0, byteArray, 68, 32)
            iPointer = &H2

            byteArray(100) = iPointer And &HFF

            ' Byte 105 holds the trigger channel index in its low 4 bits and the slope XOR
            ' iInvertTriggerSlope in bit 7. GetTrigger undoes both with the same masks.
            iPointer = ((CType(aDevice, Pribero.Trigger.ITrigger).ChannelIndex) And &HF) Or _
                ((CType(aDevice, Pribero.Trigger.ITrigger).Slope Xor iInvertTriggerSlope) << 7)          '''This slope determination is still faulty

            byteArray(105) = iPointer
            ' And binds tighter than Or, so the word at offset 106 is the level with its low 2
            ' bits cleared, Or the trigger-enabled value. GetTrigger splits it again with &HFFFC
            ' and &H1.
            iPointer = CLng(CType(aDevice, Pribero.Trigger.ITrigger).Level) And &HFFFC Or CType(currentDevice, Pribero.Trigger.ITrigger).Enabled
            Array.Copy(System.BitConverter.GetBytes(iPointer), 0, byteArray, 106, 2)


            ' Byte 109 holds the hysteresis value in its low bits, remote storage enabled at bit 5
            ' and remote storage level from bit 7. GetTrigger reads back only the low 4 bits.
            iPointer = (CType(aDevice, Pribero.Storage.IStorage).RemoteStorageLevel << 7) Or _
                (CType(aDevice, Pribero.Storage.IStorage).RemoteStorageEnabled << 5) Or _
                CLng(CType(aDevice, Pribero.Trigger.ITrigger).HysteresisValue)

            byteArray(109) = iPointer And &HFF


            iIndex = 0

            ' Only enabled channels get a slot, so the table is packed. Each slot advances
            ' startChannelAddr by 4+4+8+8+6+1+1+1+1+1+1 = 36 bytes, the same stride GetTrigger
            ' uses.
            startChannelAddr = myHeader.ChannelTablePointer

            For Each channel As IChannel In aDevice.Channels
                If channel.Enabled Then
                    If TypeOf channel Is IWelrovanChannel Then
                        If (CType(channel, IWelrovanChannel)).changedFlag Then
                            ' The window slope (1.0) and window offset (0.0) are written only for
                            ' IWelrovanChannel entries with changedFlag set. Either way the pointer
                            ' still advances 4 bytes for each.
                            fByteSwap = 1.0
                            Array.Copy(System.BitConverter.GetBytes(fByteSwap), 0, byteArray, startChannelAddr, 4)
                        End If
                    End If
                    startChannelAddr += 4
                    If TypeOf channel Is IWelrovanChannel Then
                        If CType(channel, IWelrovanChannel).changedFlag Then
                            fByteSwap = 0.0
                            Array.Copy(System.BitConverter.GetBytes(fByteSwap), 0, byteArray, startChannelAddr, 4)
                        End If
                    End If

                    startChannelAddr += 4

                    ' Frequency and counter channels use their stored euSlope. Every other type
                    ' uses 4 * input span / (data max + 1 - data min). For example, an input of
                    ' -10..10 with data 0..65535 gives 4 * 20 / 65536 ≈ 0.00122.
                    If TypeOf channel Is IFrequency Then
                        eu = CType(channel, IWelrovanChannel).euSlope
                    ElseIf TypeOf channel Is ICounter Then
                        eu = CType(channel, IWelrovanChannel).euSlope
                    ElseIf TypeOf channel Is IThermocouple Then
                        eu = 4 * (CType(channel, IIn).InputRange.Maximum - CType(channel, IIn).InputRange.Minimum) / (channel.DataRange.Maximum + 1 - channel.DataRange.Minimum)
                    Else
                        If TypeOf channel Is ISensor Then
                            eu = 4 * (CType(channel, ISensor).SensorInputRange.Maximum - CType(channel, ISensor).SensorInputRange.Minimum) / (channel.DataRange.Maximum + 1 - channel.DataRange.Minimum)
                        Else
                            eu = 4 * (CType(channel, IIn).InputRange.Maximum - CType(channel, IIn).InputRange.Minimum) / (channel.DataRange.Maximum + 1 - channel.DataRange.Minimum)
                        End If
                    End If

                    Array.Copy(System.BitConverter.GetBytes(eu), 0, byteArray, startChannelAddr, 8)
                    startChannelAddr += 8


                    ' The offset formula divides the slope just computed back out, so this block
                    ' must follow the slope block. With -10..10 and 0..65535, eu / 4 * 65536 = 20,
                    ' which gives an offset of 10 - 20 = -10.
                    If TypeOf channel Is IFrequency Then
                        eu = CType(channel, IWelrovanChannel).euOffset
                    ElseIf TypeOf channel Is ICounter Then
                        eu = CType(channel, IWelrovanChannel).euOffset
                    ElseIf TypeOf channel Is IThermocouple Then
                        eu = (CType(channel, IIn).InputRange.Maximum - eu / 4 * (channel.DataRange.Maximum + 1))
                    Else
                        If TypeOf channel Is ISensor Then
                            eu = (CType(channel, ISensor).SensorInputRange.Maximum - eu / 4 * (channel.DataRange.Maximum + 1))
                        Else
                            eu = (CType(channel, IIn).InputRange.Maximum - eu / 4 * (channel.DataRange.Maximum + 1))
                        End If
                    End If


                    Array.Copy(System.BitConverter.GetBytes(eu), 0, byteArray, startChannelAddr, 8)
                    startChannelAddr += 8


                    ' The six-byte units field at entry offset 24 is cleared first, so short unit
                    ' strings are zero-padded.
                    byteArray(startChannelAddr) = 0     '''Max array size is 5 characters + double null ending.
                    byteArray(startChannelAddr + 1) = 0     '''Need to account for these zeros
                    byteArray(startChannelAddr + 2) = 0
                    byteArray(startChannelAddr + 3) = 0     '''Old controls didn't populate these bytes
                    byteArray(startChannelAddr + 4) = 0
                    byteArray(startChannelAddr + 5) = 0     '''last byte corresponds to engineering units


                    If TypeOf channel Is ISensor Then
                        tempAnnotationArray = Encoding.ASCII.GetBytes(CType(channel, ISensor).SensorUnits)
                    Else
                        tempAnnotationArray = Encoding.ASCII.GetBytes(channel.Units)
                    End If
                    ' Up to 5 ASCII bytes are copied, but bytes 4 and 5 are zeroed again
                    ' afterwards, so "volts" is stored as "volt". Characters that ASCII cannot
                    ' encode become '?'.
                    annotationLength = tempAnnotationArray.Length
                    If annotationLength > 5 Then
                        annotationLength = 5
                    End If
                    If annotationLength > 0 Then
                        Array.ConstrainedCopy(tempAnnotationArray, 0, byteArray, startChannelAddr, annotationLength)
                    End If
                    byteArray(startChannelAddr + 4) = 0
                    byteArray(startChannelAddr + 5) = 0

                    startChannelAddr += 6
                    byteArray(startChannelAddr) = 0
                    'Garbage going into these 2 bytes causes phantom channels to random appear in Welrovan software
                    'When graphing .dq files from Dashboard.
                    startChannelAddr += 1
                    byteArray(startChannelAddr) = 0

                    startChannelAddr += 1
                    If channel.Enabled Then
                        ' The stored channel number is one-based: channel 0 is written as 1.
                        byteArray(startChannelAddr) = (channel.Number And &HFF) + 1
                    Else
                        byteArray(startChannelAddr) = 0
                    End If

                    startChannelAddr += 1

                    j = 0

                    ' The range/gain byte j is &H10 for counters and thermocouples and 0 for
                    ' digital channels. Frequency channels use mvFullScale << 4 Or gGainIndex, and
                    ' other IWelrovanChannel types also set bit 7. Any other channel leaves j at
                    ' 0.
                    If TypeOf channel Is ICounter Then
                        j = &H10
                        myAnnotation = &H8000
                        j1 = 0
                    ElseIf TypeOf channel Is IFrequency Then
                        j = (CType(channel, IWelrovanChannel).mvFullScale << 4) Or CType(channel, IWelrovanChannel).gGainIndex
                        If CType(channel, IWelrovanChannel).useNewRangeFlag Then
                            j1 = 1
                        Else
                            j1 = 0
                        End If
                        myAnnotation = &H8000
                    ElseIf TypeOf channel Is IDigital Then
                        j = &H0
                        myAnnotation = &H8000
                        j1 = 0
                    ElseIf TypeOf channel Is IThermocouple Then
                        j = &H10
                        j1 = 0
                    Else
                        If TypeOf channel Is IWelrovanChannel Then
                            If TypeOf channel Is IAnalogVoltage Then
                                ' Bit 7 carries the unipolar flag for analog voltage channels and
                                ' is always set for other IWelrovanChannel types.
                                iPointer = CType(CType(channel, IAnalogVoltage).unipolarFlag, Integer) << 7
                            Else
                                iPointer = 1 << 7
                            End If
                            ' With bit 7 set, mvFullScale 2 and gGainIndex 1, the stored byte is
                            ' &H80 Or &H20 Or &H01 = &HA1.
                            j = (iPointer) Or (CType(channel, IWelrovanChannel).mvFullScale << 4) Or CType(channel, IWelrovanChannel).gGainIndex
                        End If
                    End If


                    byteArray(startChannelAddr) = j And &HFF

                    startChannelAddr += 1

                    If TypeOf channel Is IWelrovanChannel Then
                        ' Thermocouple type fills bits 5-7, new-gain sets bit 0 and new-range sets
                        ' bit 1. This byte is written only for IWelrovanChannel entries.
                        myAnnotation = (CType(channel, IWelrovanChannel).thermocoupleType << 5) And &HE0
                        If (CType(channel, IWelrovanChannel).useNewGainFlag) Then
                            myAnnotation = (myAnnotation) Or &H1
                        End If
                        If (CType(channel, IWelrovanChannel).useNewRangeFlag) Then
                            myAnnotation = (myAnnotation) Or &H2
                        End If
                        byteArray(startChannelAddr) = myAnnotation And &HFF
                    End If
                    startChannelAddr += 1

                    ' Thermocouples OR &H90 into their acquisition mode, so mode &H05 becomes
                    ' &H95. Channels that are not IWelrovanChannel write 0.
                    If TypeOf channel Is IThermocouple Then
                        myAnnotation = (CType(channel, IWelrovanChannel).acquisitionMode)
                        myAnnotation = (myAnnotation) Or &H90
                    ElseIf TypeOf channel Is IWelrovanChannel Then
                        myAnnotation = (CType(channel, IWelrovanChannel).acquisitionMode)
                    Else
                        myAnnotation = 0
                    End If

                    byteArray(startChannelAddr) = myAnnotation And &HFF

                    startChannelAddr += 1

                End If
            Next

            ' The annotation block starts right after z entries of ChannelInfoSize bytes. It lines
            ' up with the loop above only when ChannelInfoSize equals the 36 bytes each entry
            ' advances.
            startChannelAddr = myHeader.ChannelTablePointer + (myHeader.ChannelInfoSize * z)

            myStringLen = sSetupAnnotation.Length

            ' ASCII encoding gives one byte per character, so the byte count matches myStringLen
            ' from the annotation loop.
            If (myStringLen > 0) Then
                channelInfo = Encoding.ASCII.GetBytes(sSetupAnnotation)
                Array.ConstrainedCopy(channelInfo, 0, byteArray, startChannelAddr, myStringLen)
                startChannelAddr += myStringLen
            End If

            ' The last two bytes of the header hold the file storage mode with bit 15 set; mode 3,
            ' for example, is stored as &H8003.
            missingBytes = myHeader.HeaderSize - 2
            myFileStoreMode = myHeader.FileStorageMode Or &H8000
            Array.Copy(System.BitConverter.GetBytes(myFileStoreMode), 0, byteArray, missingBytes, 2)

            ' Only a &H600-byte header carries the pre- and post-trigger lengths, at &H5F0 and
            ' &H5F4. GetTrigger reads them from the same offsets.
            If myHeader.HeaderSize = &H600 Then
                startChannelAddr = &H5F0
                iPointer = CType(aDevice, Pribero.Trigger.ITrigger).PreTriggerLength
                Array.Copy(System.BitConverter.GetBytes(iPointer), 0, byteArray, startChannelAddr, 4)

                startChannelAddr = &H5F4
                iPointer = CType(aDevice, Pribero.Trigger.ITrigger).PostTriggerLength
                Array.Copy(System.BitConverter.GetBytes(iPointer), 0, byteArray, startChannelAddr, 4)
            End If

            myFileStoreMode = myHeader.FileStorageMode Or &H8000

            ' missingBytes is HeaderSize - 2, so this repeats the write above.
            Array.Copy(System.BitConverter.GetBytes(myFileStoreMode), 0, byteArray, missingBytes, 2)

            Return 0
        Catch ex As Exception
            Dim msg As String = ex.Message
            MsgBox("Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call SaveToLogFile(logFileName, logText)
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Clearing currentDevice before Close makes the FormClosing handler skip a second Disconnect.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        currentDevice.Connection.Disconnect()
        currentDevice = Nothing
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns True only when the decoded key passes the digital-slot bit test and its characters
    ''' 8-11 equal characters 4-7 of serialNumber. The serial substring is taken outside the Try, so
    ''' a serial shorter than 8 characters throws to the caller. Any error inside the Try is logged
    ''' and leaves the result False.
    ''' </summary>
    Friend Shared Function GetStandAloneUnlockedFlag(ByVal key As String, ByVal serialNumber As String) As Boolean

        Dim unlockedFlag As Boolean = False

        Dim registerDLL As String = "teadll.dll"  '''DLL used in the decoding process
        Dim myDecode As Integer
        Dim myString As String

        myString = key

        Dim myArray(16) As Byte
        ' GetBytes replaces the 17-byte array with one sized to the key, and Decode then works on
        ' that array.
        myArray = Encoding.ASCII.GetBytes(key)

        Dim sAnalogSlot As String = 1
        Dim sDigitalSlot As String = 1

        Dim currentDay As String = Hex(DateDiff(DateInterval.Day, #1/1/2000#, DateAndTime.Today)) 'days since 1/1/2000
        Dim month456 As String = "136B8"

        Dim SN As String = serialNumber.Substring(4, 4)

        Try
            myDecode = Decode(myArray)

            ' The tests below read the decoded bytes as text. Val of the character at index 2 is
            ' ANDed with 1, so a digit such as '3' passes and '2' fails.
            myString = Encoding.ASCII.GetString(myArray)

            ''''*********************************Decode checks the length when splitting the string
            ''''by comma delimeters and thus may be unreliable as a primary source of error checking

            If ((CLng(Val(myString.Substring(2, 1))) And CLng(Val(sDigitalSlot))) = Val(sDigitalSlot)) Then
                If (myString.Substring(8, 4) = SN) Then
                    unlockedFlag = True
                End If
            End If

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite?.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call SaveToLogFile(logFileName, logText)
        End Try

        Return unlockedFlag

    End Function
    ''' <summary>
    ''' Trigger mode needs at least one enabled non-digital channel. Circular mode and any other
    ''' selection both open the circular configuration dialog with the current device.
    ''' </summary>
    Private Sub btnConfigureTrigger_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfigureTrigger.Click

        If rbTriggerMode.Checked Then
            Dim channelsEnabled As Integer = 0
            For Each iChannel As IChannel In currentDevice.Channels
                If iChannel.Enabled Then
                    If TypeOf iChannel Is IDigital Then
                    Else
                        channelsEnabled += 1
                    End If
                End If
            Next
            If channelsEnabled = 0 Then
                MsgBox("Trigger mode requires at least 1 Analog channel enabled.")
                Exit Sub
            End If
            frmConfigureTrigger.Device = currentDevice
            frmConfigureTrigger.ShowDialog()
        ElseIf rbCircularMode.Checked Then
            frmConfigureCircular.Device = currentDevice
            frmConfigureCircular.ShowDialog()
        Else
            frmConfigureCircular.Device = currentDevice
            frmConfigureCircular.ShowDialog()
        End If
    End Sub


    ''' <summary>
    ''' Reads the trigger back from the offsets MyDeviceHeaderToArray writes, and returns Nothing
    ''' after logging if any read fails, for example because the array is too short for offset
    ''' &amp;H5F4.
    ''' </summary>
    Private Function GetTrigger(ByVal myByteArray() As Byte, Optional ByVal iOffset As Integer = 0) As Pribero.Trigger.ITrigger
        Dim myTrigger As Pribero.Trigger.ITrigger
        Try
            myTrigger = New Pribero.Trigger.AcquisitionTrigger
            Dim toParse(6) As Byte
            myTrigger.ChannelIndex = myByteArray(&H69) And &HF                                                                      '105  
            myTrigger.HysteresisValue = myByteArray(&H6D) And &HF                                                                    '109 
            ' &HFFFCS is a Short literal, so the level keeps its sign and only the 2 low bits are
            ' cleared.
            myTrigger.Level = System.BitConverter.ToInt16(myByteArray, &H6A) And &HFFFCS                                              '106 107
            myTrigger.Enabled = (System.BitConverter.ToInt16(myByteArray, &H6A) And &H1)
            myTrigger.PossibleHysteresisValues.Clear()
            ' The possible hysteresis values are rebuilt from the values of
            ' myConstants.HYSTERESIS_VALUES, in the order that collection yields them.
            For Each pair As KeyValuePair(Of Integer, Integer) In myConstants.HYSTERESIS_VALUES
                myTrigger.PossibleHysteresisValues.Add(CDbl(pair.Value))
            Next
            myTrigger.PostTriggerLength = System.BitConverter.ToUInt32(myByteArray, &H5F4)                                          '1524 
            myTrigger.PreTriggerLength = System.BitConverter.ToUInt32(myByteArray, &H5F0)                                            '1520 
            myTrigger.ReArm = False                                                                                                     'm_iReArmChecked used to be stored here (dead variable)
            myTrigger.Slope = ((myByteArray(&H69) And &H80) >> 7) Xor iInvertTriggerSlope    '''This slope determination is still faulty
            ' Takes the units from the trigger channel's table entry at &H6E + 24 + ChannelIndex *
            ' 36. This is the 24-byte offset of the units within each 36-byte entry, and any
            ' trailing zero bytes become Chr(0) characters in Units.
            Array.Copy(myByteArray, (&H6E + 24 + (myTrigger.ChannelIndex * 36)), toParse, 0, 6)
            myTrigger.Units = System.Text.Encoding.ASCII.GetString(toParse)
            Return myTrigger
        Catch ex As Exception
            Dim msg As String = ex.Message
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call SaveToLogFile(logFileName, logText)
            Return Nothing
        End Try

    End Function

    Private Sub chkCircularFile_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub btnConfigDigital1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfigDigital1.Click

    End Sub

    ''' <summary>
    ''' A device already cleared, for example by Cancel, is not disconnected again.
    ''' </summary>
    Private Sub frmStandaloneSetup_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        Try
            If currentDevice Is Nothing Then
                Exit Sub
            End If
            currentDevice.Connection.Disconnect()
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    ''' <summary>
    ''' The sender checkbox's Tag matches a button in GroupBox2 and is also used as the channel
    ''' index. Checking it enables that button and channel; unchecking disables both. Afterwards the
    ''' checked boxes in both groups are recounted into the channelsEnabled field to rebuild the
    ''' sample interval text.
    ''' </summary>
    Private Sub chkDigital_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        channelsEnabled = 0
        Dim myInterval As String

        Try
            For Each c As Control In GroupBox2.Controls
                If c.GetType Is GetType(Button) Then
                    If c.Tag = TryCast(sender, CheckBox).Tag Then
                        If TryCast(sender, CheckBox).Checked Then
                            c.Enabled = True
                            currentDevice.Channels(CInt(c.Tag)).Enabled = True
                            If TypeOf (currentDevice.Channels(CInt(c.Tag))) Is IWelrovanChannel Then
                                ' Setting changedFlag makes MyDeviceHeaderToArray write the window
                                ' slope 1.0 and offset 0.0 for this channel.
                                DirectCast(currentDevice.Channels(CInt(c.Tag)), IWelrovanChannel).changedFlag = True
                                DirectCast(currentDevice.Channels(CInt(c.Tag)), IWelrovanChannel).windowSlope = 1.0
                                DirectCast(currentDevice.Channels(CInt(c.Tag)), IWelrovanChannel).windowOFfset = 0.0
                                ' Defaults for a freshly enabled channel. For example, an input of
                                ' 0..10 gives euSlope = 10 / 16384 ≈ 0.00061 and euOffset = 10 /
                                ' 2 = 5, the middle of the range.
                                DirectCast(currentDevice.Channels(CInt(c.Tag)), IWelrovanChannel).euSlope = (DirectCast(currentDevice.Channels(CInt(c.Tag)), IIn).InputRange.Maximum - DirectCast(currentDevice.Channels(CInt(c.Tag)), IIn).InputRange.Minimum) / 16384
                                DirectCast(currentDevice.Channels(CInt(c.Tag)), IWelrovanChannel).euOffset = (DirectCast(currentDevice.Channels(CInt(c.Tag)), IIn).InputRange.Maximum + DirectCast(currentDevice.Channels(CInt(c.Tag)), IIn).InputRange.Minimum) / 2
                                DirectCast(currentDevice.Channels(CInt(c.Tag)), IWelrovanChannel).engineeringUnits = "Hz"
                                DirectCast(currentDevice.Channels(CInt(c.Tag)), IWelrovanChannel).physicalChannel = CType(c.Tag, Byte)
                                DirectCast(currentDevice.Channels(CInt(c.Tag)), IWelrovanChannel).mvFullScale = 0
                                DirectCast(currentDevice.Channels(CInt(c.Tag)), IWelrovanChannel).gGainIndex = 0
                                DirectCast(currentDevice.Channels(CInt(c.Tag)), IWelrovanChannel).acquisitionMode = &H65
                                DirectCast(currentDevice.Channels(CInt(c.Tag)), IWelrovanChannel).thermocoupleType = 0
                            End If
                        Else
                            currentDevice.Channels(CInt(c.Tag)).Enabled = False
                            c.Enabled = False
                        End If
                    End If
                End If
            Next

            For Each c As Control In GroupBox1.Controls

                If c.GetType Is GetType(CheckBox) Then
                    If TryCast(c, CheckBox).Checked Then
                        channelsEnabled += 1
                    End If
                End If
            Next

            For Each c As Control In GroupBox2.Controls
                If c.GetType Is GetType(CheckBox) Then
                    If TryCast(c, CheckBox).Checked Then
                        channelsEnabled += 1
                    End If
                End If
            Next

            ' With storage mode 0 the lower bound is fixed at 1 ms. Otherwise the device minimum
            ' is multiplied by the enabled channel count, so a minimum of 0.0001 with 4 channels
            ' shows 0.0004.
            If myHeader.FileStorageMode = 0 Then
                myInterval = EngineeringNotation(1 / 1000) + " to " + EngineeringNotation(currentDevice.SampleIntervalRange.Maximum)
            Else
                myInterval = EngineeringNotation(RoundValue(currentDevice.SampleIntervalRange.Minimum * channelsEnabled, 16)) + " to " + EngineeringNotation(RoundValue((currentDevice.SampleIntervalRange.Maximum), 16))
            End If

            lblIntervalRange.Text = myInterval
        Catch ex As Exception
            Dim msg As String = ex.Message
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call SaveToLogFile(logFileName, logText)
        End Try

    End Sub

    ''' <summary>
    ''' Trigger mode also sets the CIRCULAR recording mode, but with the trigger enabled and remote
    ''' storage turned off. The formLoaded check keeps these changes from happening before the form
    ''' has finished loading.
    ''' </summary>
    Private Sub rbTriggerMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Try

            If formLoaded Then


                If TypeOf currentDevice Is Pribero.Storage.IStorage Then
                    CType(currentDevice, Pribero.Storage.IStorage).RecordingMode = Pribero.Storage.RecordingMode.CIRCULAR
                    Me.btnConfigureTrigger.Enabled = True
                    Me.chkRemoteStorage.Enabled = False
                    Me.chkRemoteStorage.Checked = False
                    Me.btnConfigRemoteStorage.Enabled = False
                    CType(currentDevice, Pribero.Trigger.ITrigger).Enabled = 1
                End If

            End If

        Catch ex As Exception

            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    ''' <summary>
    ''' Circular mode uses the same recording mode as trigger mode and differs only in leaving the
    ''' trigger disabled.
    ''' </summary>
    Private Sub rbCircularMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbCircularMode.CheckedChanged
        Try

            If formLoaded Then

                If TypeOf currentDevice Is Pribero.Storage.IStorage Then
                    CType(currentDevice, Pribero.Storage.IStorage).RecordingMode = Pribero.Storage.RecordingMode.CIRCULAR
                    Me.btnConfigureTrigger.Enabled = True
                    CType(currentDevice, Pribero.Trigger.ITrigger).Enabled = False
                    Me.chkRemoteStorage.Checked = False
                    Me.chkRemoteStorage.Enabled = False
                    Me.btnConfigRemoteStorage.Enabled = False
                End If

            End If

        Catch ex As Exception

            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call SaveToLogFile(logFileName, logText)

        End Try
    End Sub

    ''' <summary>
    ''' Unlike the two handlers above, this one has no formLoaded check. It switches to NONCIRCULAR,
    ''' disables the trigger and re-enables CSV format and the remote storage controls.
    ''' </summary>
    Private Sub rbNonTriggerMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbNonTriggerMode.CheckedChanged

        If TypeOf currentDevice Is Pribero.Storage.IStorage Then
            CType(currentDevice, Pribero.Storage.IStorage).RecordingMode = Pribero.Storage.RecordingMode.NONCIRCULAR
            Me.btnConfigureTrigger.Enabled = False
            Me.rbCSVformat.Enabled = True
            CType(currentDevice, Pribero.Trigger.ITrigger).Enabled = False
            Me.chkRemoteStorage.Enabled = True
            Me.btnConfigRemoteStorage.Enabled = True
        End If

    End Sub

End Class
