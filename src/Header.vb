' Converts instrument file headers between in-memory objects and the fixed byte layout stored at
' the start of a recording file. It also reads the size words needed to find a header's blocks on
' disk. The ToArray functions write each property at a set offset, pack several small fields into
' one byte with shifts and Or, and append a table of fixed-size channel records that starts at
' ChannelTablePointer. The Get functions undo the same packing with masks and right shifts.
' ReadHeaderBytes calls the four length readers first and then gathers the header and annotation
' bytes for the file-based readers. Several functions read or change the shared Module1.myHeader,
' so their results depend on that object's state.
Imports System.IO
Imports System.Xml.Serialization

Module Header
    ''' <summary>
    ''' Converts the header object into a byte array
    ''' </summary>
    Public Function WDHHeaderToArray(myWDHHeader As Header.WDHHeader) As Byte()
        Try

            Dim iHeaderSize As Integer = myWDHHeader.HeaderSize
            ' An upper bound of HeaderSize - 1 gives exactly HeaderSize bytes, all zero, so any
            ' offset not written below stays 0.
            Dim myByteArray(iHeaderSize - 1) As Byte
            Dim myRegisterArray() As Byte
            Dim iChannelInfoSize As Integer = myWDHHeader.ChannelInfoSize
            Dim iChannelTableIndex As Integer = myWDHHeader.ChannelTablePointer
            Dim iChannelTableCount As Integer = (iHeaderSize - iChannelTableIndex) / iChannelInfoSize
            Dim iIndex As Integer
            Dim tempShort As UInt16

            ' Bytes 0-1 hold ChannelCount together with bits 8-11 of OverSamplingFactor, which are
            ' moved up to bits 12-15. Example: 8 channels and a factor of 0x0305 give 0x0305 And
            ' 0xF00 = 0x300, shifted left by 4 to 0x3000. The word is then 0x3008, stored as bytes
            ' 08 30. GetWDHHeader(String) masks the count back out with 0xFFF and recovers the
            ' factor bits from the top nibble of byte 1.
            tempShort = myWDHHeader.ChannelCount Or ((myWDHHeader.OverSamplingFactor And &HF00S) << 4)
            'Calculate the channelCount along with the oversample factor upper bits
            Array.Copy(BitConverter.GetBytes(tempShort), 0, myByteArray, 0, 2)
            ' Bytes 2-3 keep the low 16 bits of the factor. In the example above they are 05 03.
            ' The reader Ors the top-nibble bits back into this word, which here gives 0x0305
            ' unchanged.
            tempShort = (myWDHHeader.OverSamplingFactor And &HFFFF)
            Array.Copy(BitConverter.GetBytes(tempShort), 0, myByteArray, 2, 2)
            ' A single-byte field takes only the first byte of the BitConverter output. On a
            ' little-endian machine that is the low byte of the value, so anything above 255 is
            ' cut off.
            Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelTablePointer), 0, myByteArray, 4, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfoSize), 0, myByteArray, 5, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.HeaderSize), 0, myByteArray, 6, 2)
            ' The size words at offsets 8, 12 and 16 are what GetWDHDataLength,
            ' GetWDHTrailerLength and GetWDHAnnotationLength read straight from a file. They must
            ' therefore match the block lengths actually written after the header, or
            ' ReadHeaderBytes will seek to the wrong place.
            Array.Copy(BitConverter.GetBytes(myWDHHeader.DataSize), 0, myByteArray, 8, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.TrailerSize), 0, myByteArray, 12, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.UserAnnotationSize), 0, myByteArray, 16, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.GraphicsHeight), 0, myByteArray, 18, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.GraphicsWidth), 0, myByteArray, 20, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.CursorPosition), 0, myByteArray, 22, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.MaxOverlappingWaveforms), 0, myByteArray, 24, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.MaxHorizontalWindows), 0, myByteArray, 25, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.MaxVertialWindows), 0, myByteArray, 26, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.Reserved1), 0, myByteArray, 27, 1)
            ' SampleInterval takes 8 bytes at offsets 28-35 as a Double. It is the only 8-byte
            ' value among the fixed fields.
            Array.Copy(BitConverter.GetBytes(myWDHHeader.SampleInterval), 0, myByteArray, 28, 8)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.FileOpenTime), 0, myByteArray, 36, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.TrailerOpenTime), 0, myByteArray, 40, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.Compression), 0, myByteArray, 44, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.DataIndex), 0, myByteArray, 48, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.TimeMarkerIndex), 0, myByteArray, 52, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.PretriggerCount), 0, myByteArray, 56, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.PostTriggerCount), 0, myByteArray, 58, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.LeftLimitPosition), 0, myByteArray, 60, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.RightLimitPosition), 0, myByteArray, 62, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.PlaybackState), 0, myByteArray, 64, 1)

            ' A fresh 10-byte scratch buffer. Only element 0 is used for each packed byte, and
            ' only one byte is copied out, so the other elements never reach the output.
            ReDim myRegisterArray(9)
            ' Byte 65 packs five fields: bits 7-6 CircularRecordState, bits 5-4 CompressionMode,
            ' bits 3-2 AnnotationState, bit 1 AnnotationEnabled and bit 0 GridEnabled. Example: 1,
            ' 1, 2, 1 and 1 give 0x40 + 0x10 + 0x08 + 0x02 + 0x01 = 0x5B. The inputs are not
            ' masked, so each value must fit its slot or it sets bits that belong to its
            ' neighbours.
            myRegisterArray(0) = myWDHHeader.CircularRecordState << 6 Or myWDHHeader.CompressionMode << 4 Or myWDHHeader.AnnotationState << 2 Or myWDHHeader.AnnotationEnabled << 1 Or myWDHHeader.GridEnabled
            Array.Copy(myRegisterArray, 0, myByteArray, 65, 1)


            ' Byte 66 is copied whole from DisplayChannelIndexing, with no packing.
            Array.Copy(BitConverter.GetBytes(myWDHHeader.DisplayChannelIndexing), 0, myByteArray, 66, 1)

            ReDim myRegisterArray(9)
            ' Byte 67: bit 7 ScrollOrientation, bit 6 ScrollDirection, bits 5-4 FileDisplayState,
            ' bits 3-0 PaletteState. These match the masks 0x80, 0x40, 0x30 and 0x0F that the
            ' readers apply.
            myRegisterArray(0) = myWDHHeader.ScrollOrientation << 7 Or myWDHHeader.ScrollDirection << 6 Or myWDHHeader.FileDisplayState << 4 Or myWDHHeader.PaletteState
            Array.Copy(myRegisterArray, 0, myByteArray, 67, 1)

            ' Offsets 68-99 take exactly 32 bytes of WaveformAssignment. A shorter array makes
            ' Array.Copy throw, which ends in the empty-array return.
            Array.Copy(myWDHHeader.WaveformAssignment, 0, myByteArray, 68, 32)


            ReDim myRegisterArray(9)
            ' Byte 100: bits 7-4 TriggerChannel, bits 3-2 ThermocoupleType, bit 1 HiResFlag, bit 0
            ' FreeRunFlag. Example: trigger channel 3, type 2, HiRes 1 and FreeRun 1 give 0x30 +
            ' 0x08 + 0x02 + 0x01 = 0x3B.
            myRegisterArray(0) = myWDHHeader.TriggerChannel << 4 Or myWDHHeader.ThermocoupleType << 2 Or myWDHHeader.HiResFlag << 1 Or myWDHHeader.FreeRunFlag
            Array.Copy(myRegisterArray, 0, myByteArray, 100, 1)

            ReDim myRegisterArray(9)
            ' Byte 101: bit 7 FFTMode, bit 6 PackedFlag, bits 5-4 F4Key, bits 3-2 F3Key, bit 1
            ' PhysicalChannelIndexing. Bit 0 is left clear in this function.
            myRegisterArray(0) = myWDHHeader.FFTMode << 7 Or myWDHHeader.PackedFlag << 6 Or myWDHHeader.F4Key << 4 Or myWDHHeader.F3Key << 2 Or myWDHHeader.PhysicalChannelIndexing << 1
            Array.Copy(myRegisterArray, 0, myByteArray, 101, 1)

            Dim tempShort1 As Int16
            ' The FFT word at offsets 102-103 holds the window type in bits 15-14, the FFT type in
            ' bit 13 and the frequency in bits 12-0. CUShort keeps the shifts in 16-bit unsigned
            ' range. Example: window 2, type 1 and frequency 1000 give 0x8000 Or 0x2000 Or 0x03E8
            ' = 0xA3E8, stored as E8 A3. The readers' masks 0xC000, 0x2000 and 0x1FFF return 2, 1
            ' and 1000.
            tempShort = CUShort(myWDHHeader.FFTWindowType) << 14 Or CUShort(myWDHHeader.FFTType) << 13 Or myWDHHeader.FFTFrequency
            ' GetBytes on a UInt16 returns a new 2-byte array, so myRegisterArray now has two
            ' elements. That is still enough for the single-byte writes below, which reuse element
            ' 0.
            myRegisterArray = BitConverter.GetBytes(tempShort)
            Array.Copy(myRegisterArray, 0, myByteArray, 102, 2)

            ' Byte 104 holds the moving-average factor in the high nibble and the magnification in
            ' the low nibble. The readers keep only bits 5-4 of the high nibble.
            myRegisterArray(0) = myWDHHeader.FFTMovingAverageFactor << 4 Or myWDHHeader.FFTMagnification
            Array.Copy(myRegisterArray, 0, myByteArray, 104, 1)

            ' Byte 105: bit 7 TriggerSlope, bits 6-5 DisplayMode, bit 4 EraseBarFlag, bits 3-0
            ' TriggerChannelSource.
            myRegisterArray(0) = myWDHHeader.TriggerSlope << 7 Or myWDHHeader.DisplayMode << 5 Or myWDHHeader.EraseBarFlag << 4 Or myWDHHeader.TriggerChannelSource
            Array.Copy(myRegisterArray, 0, myByteArray, 105, 1)

            ' The trigger word at offsets 106-107 is the level with bit 0 cleared by the 0xFFFE
            ' mask, Or the mode in bit 0. Example: level 100 (0x64) and mode 1 give 0x0065, stored
            ' as 65 00.
            tempShort1 = myWDHHeader.TriggerLevel And &HFFFES Or myWDHHeader.triggerMode
            myRegisterArray = BitConverter.GetBytes(tempShort1)
            Array.Copy(myRegisterArray, 0, myByteArray, 106, 2)

            ' Byte 108 holds XYCursor in bits 7-6 and the stripe count in the low bits. The
            ' readers keep bits 4-0 of the count.
            myRegisterArray(0) = myWDHHeader.XYCursor << 6 Or myWDHHeader.XYStripesCount
            Array.Copy(myRegisterArray, 0, myByteArray, 108, 1)

            ' Byte 109: bit 7 storage trigger slope, bit 6 event trigger slope, bit 5 remote
            ' storage, bit 4 remote events, bits 3-0 HysteresisIndex. The 4-bit index covers 0-15,
            ' the same keys as Constants.HYSTERESIS_VALUES.
            myRegisterArray(0) = myWDHHeader.StorageTriggerSlope << 7 Or myWDHHeader.EventTriggerSlope << 6 Or myWDHHeader.RemoteStorageEnabled << 5 Or myWDHHeader.RemoteEventsEnabled << 4 Or myWDHHeader.HysteresisIndex
            Array.Copy(myRegisterArray, 0, myByteArray, 109, 1)

            ' Writes one record per channel at ChannelTablePointer + index * ChannelInfoSize; with
            ' the defaults, channel 2 starts at 110 + 2 * 36 = 182. The record offsets used run
            ' from 0 to 35, so ChannelInfoSize must be at least 36 or records overlap. Only
            ' ChannelCount records are written, so unused table slots keep their zeros.
            ' ChannelInfo must hold at least ChannelCount entries.
            For iIndex = 0 To myWDHHeader.ChannelCount - 1
                ' DisplayScaling and DisplayOffset fill record bytes 0-7 as 4-byte Singles.
                ' DataScaling and DataOffset fill bytes 8-23 as 8-byte Doubles. Each GetBytes
                ' length equals the count copied, so every field fills its slot exactly.
                Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DisplayScaling), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize), 4)
                Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DisplayOffset), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 4), 4)
                Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DataScaling), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 8), 8)
                Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DataOffset), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 16), 8)
                ' EngineeringUnits must encode to at least six ASCII bytes. Only the first six are
                ' copied, into record bytes 24-29. A shorter string makes Array.Copy throw, and
                ' the whole call returns an empty array.
                Array.Copy(System.Text.Encoding.ASCII.GetBytes(myWDHHeader.ChannelInfo(iIndex).EngineeringUnits), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 24), 6)
                ' Record bytes 30-32 hold single bytes: Reserved2, ChannelSRDivisor and
                ' ChannelNumber. Only the low byte of each value is kept.
                Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).Reserved2), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 30), 1)
                Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).ChannelSRDivisor), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 31), 1)
                Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).ChannelNumber), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 32), 1)
                ' Record byte 33: bit 7 UnipolarFlag, bits 6-4 MVFullScale, bits 3-0 GainIndex.
                ' The 3-bit and 4-bit widths give indexes 0-7 and 0-15, the key ranges of
                ' Constants.V_FULL_SCALE and Constants.GAIN.
                myRegisterArray(0) = myWDHHeader.ChannelInfo(iIndex).UnipolarFlag << 7 Or myWDHHeader.ChannelInfo(iIndex).MVFullScale << 4 Or myWDHHeader.ChannelInfo(iIndex).GainIndex
                Array.Copy(myRegisterArray, 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 33), 1)

                ' In this function record byte 34 carries only TCType, in bits 7-5. The WHCHeader
                ' overload below also fills bits 1 and 0 with the extended flags.
                myRegisterArray(0) = myWDHHeader.ChannelInfo(iIndex).TCType << 5
                Array.Copy(myRegisterArray, 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 34), 1)


                ' Record byte 35: bit 7 TCChannelFlag, bit 6 DifferentialFlag, bit 5
                ' DigialChannelFlag, bit 4 NonLinearFlag, bit 3 LastPointMode and bits 2-0
                ' AcquisitionMode.
                myRegisterArray(0) = myWDHHeader.ChannelInfo(iIndex).TCChannelFlag << 7 _
                Or myWDHHeader.ChannelInfo(iIndex).DifferentialFlag << 6 _
                Or myWDHHeader.ChannelInfo(iIndex).DigialChannelFlag << 5 _
                Or myWDHHeader.ChannelInfo(iIndex).NonLinearFlag << 4 _
                Or myWDHHeader.ChannelInfo(iIndex).LastPointMode << 3 _
                Or myWDHHeader.ChannelInfo(iIndex).AcquisitionMode
                Array.Copy(myRegisterArray, 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 35), 1)

            Next
            ' Element 1 exists because myRegisterArray was last replaced by the 2-byte GetBytes
            ' result for the trigger word. This two-element write therefore needs no ReDim.
            myRegisterArray(0) = myWDHHeader.FileStorageMode
            myRegisterArray(1) = 128
            ' The mode byte and a fixed 0x80 byte go at HeaderSize - 2, where every reader takes
            ' the mode. With a 1156-byte header this is also straight after the last table slot:
            ' 110 + 29 * 36 = 1154.
            Array.Copy(myRegisterArray, 0, myByteArray, iHeaderSize - 2, 2)

            Return myByteArray

        Catch ex As Exception
            ' The exception text is captured but neither logged nor rethrown. Callers see a
            ' failure only as the empty array below.
            Dim message As String = ex.Message
        End Try

        Return New Byte() {}

    End Function

    ''' <summary>
    ''' Builds a complete file image rather than just the header: HeaderSize header bytes, then
    ''' DataSize zero bytes, TrailerSize event-mark bytes and the annotation bytes. Header fields
    ''' come from the parameter. Every size used for layout, and the event marks, come from the
    ''' shared Module1.myHeader, which this call may change. Example: a 1536-byte header where
    ''' myHeader has 4 channels, DataSize 0 and both other sizes 0. Annotation size becomes 4 and
    ''' trailer size 8, giving an array of 1536 + 0 + 4 + 8 = 1548 bytes.
    ''' </summary>
    Public Function WDHHeaderToArray(myWDHHeader As WHCHeader) As Byte()
        Dim uAnnotations As String = Nothing
        Try

            Dim iHeaderSize As Integer = myWDHHeader.HeaderSize
            Dim iArrayIndex As Integer
            Dim myByteArray() As Byte
            Dim myRegisterArray() As Byte
            Dim iChannelInfoSize As Integer = myWDHHeader.ChannelInfoSize
            Dim iChannelTableIndex As Integer = myWDHHeader.ChannelTablePointer
            Dim iChannelTableCount As Integer = (iHeaderSize - iChannelTableIndex) / iChannelInfoSize
            Dim iIndex As Integer
            Dim tempShort As UInt16
            ' A zero annotation size is replaced on Module1.myHeader by one byte per channel, and
            ' the annotation text becomes that many NUL characters.
            If (Module1.myHeader.UserAnnotationSize = 0) Then
                Module1.myHeader.UserAnnotationSize = Module1.myHeader.ChannelCount
                uAnnotations = New String(ControlChars.NullChar, Module1.myHeader.ChannelCount)
            End If
            ' A zero trailer size becomes 8. Both adjustments run before the size words at offsets
            ' 12 and 16 are written. So when the parameter is the same object as Module1.myHeader,
            ' the adjusted sizes are the ones stored in the header.
            If (Module1.myHeader.TrailerSize = 0) Then
                Module1.myHeader.TrailerSize = 8
            End If
            ' The upper bound is the total length minus one, so the array holds exactly the
            ' header, data, annotation and trailer bytes. All of them start at zero.
            ReDim myByteArray(iHeaderSize - 1 + Module1.myHeader.DataSize + Module1.myHeader.UserAnnotationSize + Module1.myHeader.TrailerSize)
            iArrayIndex = 0
            tempShort = myWDHHeader.ChannelCount Or ((myWDHHeader.OverSamplingFactor And &HF00S) << 4)
            'Calculate the channelCount along with the oversample factor upper bits
            Array.Copy(BitConverter.GetBytes(tempShort), 0, myByteArray, 0, 2)
            tempShort = (myWDHHeader.OverSamplingFactor And &HFFFF)
            Array.Copy(BitConverter.GetBytes(tempShort), 0, myByteArray, 2, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelTablePointer), 0, myByteArray, 4, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfoSize), 0, myByteArray, 5, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.HeaderSize), 0, myByteArray, 6, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.DataSize), 0, myByteArray, 8, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.TrailerSize), 0, myByteArray, 12, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.UserAnnotationSize), 0, myByteArray, 16, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.GraphicsHeight), 0, myByteArray, 18, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.GraphicsWidth), 0, myByteArray, 20, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.CursorPosition), 0, myByteArray, 22, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.MaxOverlappingWaveforms), 0, myByteArray, 24, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.MaxHorizontalWindows), 0, myByteArray, 25, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.MaxVertialWindows), 0, myByteArray, 26, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.Reserved1), 0, myByteArray, 27, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.SampleInterval), 0, myByteArray, 28, 8)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.FileOpenTime), 0, myByteArray, 36, 4)
            ' This function stores NextDataLocation at offsets 40-43, where
            ' WDHHeaderToArray(Header.WDHHeader) stores TrailerOpenTime.
            Array.Copy(BitConverter.GetBytes(myWDHHeader.NextDataLocation), 0, myByteArray, 40, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.Compression), 0, myByteArray, 44, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.DataIndex), 0, myByteArray, 48, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.TimeMarkerIndex), 0, myByteArray, 52, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.PretriggerCount), 0, myByteArray, 56, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.PostTriggerCount), 0, myByteArray, 58, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.LeftLimitPosition), 0, myByteArray, 60, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.RightLimitPosition), 0, myByteArray, 62, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.PlaybackState), 0, myByteArray, 64, 1)

            ReDim myRegisterArray(9)
            myRegisterArray(0) = myWDHHeader.CircularRecordState << 6 Or myWDHHeader.CompressionMode << 4 Or myWDHHeader.AnnotationState << 2 Or myWDHHeader.AnnotationEnabled << 1 Or myWDHHeader.GridEnabled
            Array.Copy(myRegisterArray, 0, myByteArray, 65, 1)


            ' Byte 66 takes DisplayChannelAdjustment whole; it is the field the WHCHeader readers
            ' fill from the same offset.
            Array.Copy(BitConverter.GetBytes(myWDHHeader.DisplayChannelAdjustment), 0, myByteArray, 66, 1)

            ReDim myRegisterArray(9)
            myRegisterArray(0) = myWDHHeader.ScrollOrientation << 7 Or myWDHHeader.ScrollDirection << 6 Or myWDHHeader.FileDisplayState << 4 Or myWDHHeader.PaletteState
            Array.Copy(myRegisterArray, 0, myByteArray, 67, 1)

            Array.Copy(myWDHHeader.WaveformAssignment, 0, myByteArray, 68, 32)


            ReDim myRegisterArray(9)
            ' Bytes 101 and 100 are written in the opposite order from
            ' WDHHeaderToArray(Header.WDHHeader). Each is a separate single byte, so the order has
            ' no effect on the result.
            myRegisterArray(0) = myWDHHeader.FFTMode << 7 Or myWDHHeader.PackedFlag << 6 Or myWDHHeader.F4Key << 4 Or myWDHHeader.F3Key << 2 Or myWDHHeader.PhysicalChannelIndexing << 1
            Array.Copy(myRegisterArray, 0, myByteArray, 101, 1)

            ReDim myRegisterArray(9)
            myRegisterArray(0) = myWDHHeader.TriggerChannel << 4 Or myWDHHeader.ThermocoupleType << 2 Or myWDHHeader.HiResFlag << 1 Or myWDHHeader.FreeRunFlag
            Array.Copy(myRegisterArray, 0, myByteArray, 100, 1)


            Dim tempShort1 As Int16
            ' Same FFT word packing as above. CUShort on each part keeps the left shifts in 16-bit
            ' unsigned arithmetic before the Or with the frequency.
            tempShort = CUShort(myWDHHeader.FFTWindowType) << 14 Or CUShort(myWDHHeader.FFTType) << 13 Or myWDHHeader.FFTFrequency
            myRegisterArray = BitConverter.GetBytes(tempShort)
            Array.Copy(myRegisterArray, 0, myByteArray, 102, 2)

            myRegisterArray(0) = myWDHHeader.FFTMovingAverageFactor << 4 Or myWDHHeader.FFTMagnification
            Array.Copy(myRegisterArray, 0, myByteArray, 104, 1)

            myRegisterArray(0) = myWDHHeader.TriggerSlope << 7 Or myWDHHeader.DisplayMode << 5 Or myWDHHeader.EraseBarFlag << 4 Or myWDHHeader.TriggerChannelSource
            Array.Copy(myRegisterArray, 0, myByteArray, 105, 1)

            ' Here the level mask is 0xFFFC, the same mask the readers apply. Bits 1-0 of
            ' TriggerLevel are dropped, and bit 0 then carries the mode. Example: level 101 (0x65)
            ' and mode 1 give 0x64 Or 1 = 0x65. Read back, that is level 100 and mode 1.
            tempShort1 = myWDHHeader.TriggerLevel And &HFFFCS Or myWDHHeader.triggerMode
            myRegisterArray = BitConverter.GetBytes(tempShort1)
            Array.Copy(myRegisterArray, 0, myByteArray, 106, 2)

            myRegisterArray(0) = myWDHHeader.XYCursor << 6 Or myWDHHeader.XYStripesCount
            Array.Copy(myRegisterArray, 0, myByteArray, 108, 1)

            myRegisterArray(0) = myWDHHeader.StorageTriggerSlope << 7 Or myWDHHeader.EventTriggerSlope << 6 Or myWDHHeader.RemoteStorageEnabled << 5 Or myWDHHeader.RemoteEventsEnabled << 4 Or myWDHHeader.HysteresisIndex
            Array.Copy(myRegisterArray, 0, myByteArray, 109, 1)

            ' Only ChannelCount records are written. Slots past the last channel keep their zeros,
            ' while WHCHeaderToArray and WHCHeaderToFileArray walk and clear every slot.
            For iIndex = 0 To myWDHHeader.ChannelCount - 1
                Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DisplayScaling), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize), 4)
                Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DisplayOffset), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 4), 4)
                Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DataScaling), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 8), 8)
                Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DataOffset), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 16), 8)
                Array.Copy(System.Text.Encoding.ASCII.GetBytes(myWDHHeader.ChannelInfo(iIndex).EngineeringUnits), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 24), 6)
                Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).Reserved2), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 30), 1)
                Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).ChannelSRDivisor), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 31), 1)
                Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).ChannelNumber), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 32), 1)
                myRegisterArray(0) = myWDHHeader.ChannelInfo(iIndex).UnipolarFlag << 7 Or myWDHHeader.ChannelInfo(iIndex).MVFullScale << 4 Or myWDHHeader.ChannelInfo(iIndex).GainIndex
                Array.Copy(myRegisterArray, 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 33), 1)

                ' Record byte 34 also carries ExtendedMVFullScaleFlag in bit 1 and
                ' ExtendedGainIndexFlag in bit 0. GetWHCHeader reads these two bits back with
                ' masks 0x2 and 0x1.
                myRegisterArray(0) = myWDHHeader.ChannelInfo(iIndex).TCType << 5 Or myWDHHeader.ChannelInfo(iIndex).ExtendedMVFullScaleFlag << 1 Or myWDHHeader.ChannelInfo(iIndex).ExtendedGainIndexFlag
                Array.Copy(myRegisterArray, 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 34), 1)


                myRegisterArray(0) = myWDHHeader.ChannelInfo(iIndex).TCChannelFlag << 7 _
                Or myWDHHeader.ChannelInfo(iIndex).DifferentialFlag << 6 _
                Or myWDHHeader.ChannelInfo(iIndex).DigialChannelFlag << 5 _
                Or myWDHHeader.ChannelInfo(iIndex).NonLinearFlag << 4 _
                Or myWDHHeader.ChannelInfo(iIndex).LastPointMode << 3 _
                Or myWDHHeader.ChannelInfo(iIndex).AcquisitionMode


                Array.Copy(myRegisterArray, 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 35), 1)

            Next
            myRegisterArray(0) = myWDHHeader.FileStorageMode
            myRegisterArray(1) = 128
            ' The word goes at HeaderSize - 2, where every reader takes the mode. After it
            ' iArrayIndex is HeaderSize, so the data block starts exactly there.
            iArrayIndex = iHeaderSize - 2
            Array.Copy(myRegisterArray, 0, myByteArray, iArrayIndex, 2)
            iArrayIndex = iArrayIndex + 2
            ' Fills the data block with zeros one byte at a time. The array already starts at
            ' zero, so what the loop does is move iArrayIndex past DataSize bytes to where the
            ' trailer begins.
            For iIndex = 0 To Module1.myHeader.DataSize - 1
                myByteArray(iArrayIndex) = 0
                iArrayIndex += 1
            Next


            ' Missing event marks become TrailerSize NUL characters on Module1.myHeader, so the
            ' loop below has one character per trailer byte. Asc of a NUL is 0, so such a trailer
            ' is all zero bytes.
            If (Module1.myHeader.EventMarks Is Nothing) Then
                Module1.myHeader.EventMarks = New String(ControlChars.NullChar, Module1.myHeader.TrailerSize)
                iIndex = Module1.myHeader.EventMarks.Length
            End If
            For iIndex = 0 To Module1.myHeader.TrailerSize - 1
                ' EventMarks must have at least TrailerSize characters. A shorter string makes the
                ' index fail here, and the whole call returns an empty array.
                myByteArray(iArrayIndex) = Asc(Module1.myHeader.EventMarks(iIndex))
                iArrayIndex += 1
            Next

            ' uAnnotations is still Nothing only when the annotation size was nonzero on entry. It
            ' is then set to ChannelCount NULs, and the size is reset to ChannelCount. In both
            ' paths the annotation block written is ChannelCount zero bytes.
            If (uAnnotations Is Nothing) Then
                uAnnotations = New String(ControlChars.NullChar, Module1.myHeader.ChannelCount)
                Module1.myHeader.UserAnnotationSize = Module1.myHeader.ChannelCount
                iIndex = uAnnotations.Length
            End If
            For iIndex = 0 To Module1.myHeader.UserAnnotationSize - 1
                myByteArray(iArrayIndex) = Asc(uAnnotations(iIndex))
                iArrayIndex += 1
            Next

            Return myByteArray

        Catch ex As Exception
            ' Failures here are not logged. The empty array below is the only sign of one.
            Dim message As String = ex.Message
        End Try

        Return New Byte() {}

    End Function

    ''' <summary>
    ''' Returns an array sized for the header, data, annotation and trailer blocks, but fills only
    ''' the header part; every byte after HeaderSize stays zero. Unlike the WDH writers, it puts
    ''' bits 16-23 of OverSamplingFactor in byte 1 and FileCloseTime at offset 40, and a 4-byte
    ''' NextDataLocation at 56. It writes every channel-table slot, zero-filling the unused ones.
    ''' Errors are logged through SaveToLogFile and give an empty array.
    ''' </summary>
    Public Function WHCHeaderToArray(ByVal myWDHHeader As WHCHeader) As Byte()
        Try

            Dim iHeaderSize As Integer = myWDHHeader.HeaderSize

            ' Sized from the parameter's own size fields rather than from Module1.myHeader.
            Dim myByteArray(iHeaderSize - 1 + myWDHHeader.DataSize + myWDHHeader.UserAnnotationSize + myWDHHeader.TrailerSize) As Byte

            Dim myRegisterArray() As Byte
            Dim iChannelInfoSize As Integer = myWDHHeader.ChannelInfoSize
            Dim iChannelTableIndex As Integer = myWDHHeader.ChannelTablePointer
            ' The number of table slots between the table pointer and the end of the header. The
            ' division is floating point, and assigning the result to an Integer rounds it. For
            ' the 1156-byte header, (1156 - 110) / 36 is about 29.06, giving 29 slots. For 1536
            ' bytes, 1426 / 36 is about 39.6, giving 40.
            Dim iChannelTableCount As Integer = (iHeaderSize - iChannelTableIndex) / iChannelInfoSize
            Dim iIndex As Integer
            Dim tempInt As Integer

            'Calculate the channelCount along with the oversample factor upper bits
            tempInt = (myWDHHeader.OverSamplingFactor And &HFF0000) >> 8
            ' Byte 1 receives bits 16-23 of OverSamplingFactor: masking with 0xFF0000 and shifting
            ' right by 8 moves them to bits 8-15 of the word. Example: a factor of 0x020010 with 4
            ' channels gives 0x0200 Or 4 = 0x0204, stored as 04 02.
            tempInt = myWDHHeader.ChannelCount Or ((myWDHHeader.OverSamplingFactor And &HFF0000) >> 8)
            Array.Copy(BitConverter.GetBytes(tempInt), 0, myByteArray, 0, 2)
            tempInt = CShort(myWDHHeader.OverSamplingFactor And &HFFFF)
            ' Bytes 2-3 take the low 16 bits of the factor. For 0x020010 they are 10 00.
            Array.Copy(BitConverter.GetBytes(tempInt), 0, myByteArray, 2, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelTablePointer), 0, myByteArray, 4, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfoSize), 0, myByteArray, 5, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.HeaderSize), 0, myByteArray, 6, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.DataSize), 0, myByteArray, 8, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.TrailerSize), 0, myByteArray, 12, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.UserAnnotationSize), 0, myByteArray, 16, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.GraphicsHeight), 0, myByteArray, 18, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.GraphicsWidth), 0, myByteArray, 20, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.CursorPosition), 0, myByteArray, 22, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.MaxOverlappingWaveforms), 0, myByteArray, 24, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.MaxHorizontalWindows), 0, myByteArray, 25, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.MaxVertialWindows), 0, myByteArray, 26, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.Reserved1), 0, myByteArray, 27, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.SampleInterval), 0, myByteArray, 28, 8)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.FileOpenTime), 0, myByteArray, 36, 4)
            ' Offset 40 holds FileCloseTime in this layout.
            Array.Copy(BitConverter.GetBytes(myWDHHeader.FileCloseTime), 0, myByteArray, 40, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.Compression), 0, myByteArray, 44, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.DataIndex), 0, myByteArray, 48, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.TimeMarkerIndex), 0, myByteArray, 52, 4)
            ' Offsets 56-59 take a 4-byte NextDataLocation. The trigger counts are moved to the
            ' end of a 1536-byte header instead, as 32-bit values.
            Array.Copy(BitConverter.GetBytes(myWDHHeader.NextDataLocation), 0, myByteArray, 56, 4) 'This word is reserved
            Array.Copy(BitConverter.GetBytes(myWDHHeader.LeftLimitPosition), 0, myByteArray, 60, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.RightLimitPosition), 0, myByteArray, 62, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.PlaybackState), 0, myByteArray, 64, 1)

            ReDim myRegisterArray(9)
            myRegisterArray(0) = myWDHHeader.CircularRecordState << 6 Or myWDHHeader.CompressionMode << 4 Or myWDHHeader.AnnotationState << 2 Or myWDHHeader.AnnotationEnabled << 1 Or myWDHHeader.GridEnabled
            Array.Copy(myRegisterArray, 0, myByteArray, 65, 1)


            ' Byte 66 is filled whole from DisplayChannelAdjustment.
            Array.Copy(BitConverter.GetBytes(myWDHHeader.DisplayChannelAdjustment), 0, myByteArray, 66, 1)

            ReDim myRegisterArray(9)
            myRegisterArray(0) = myWDHHeader.ScrollOrientation << 7 Or myWDHHeader.ScrollDirection << 6 Or myWDHHeader.FileDisplayState << 4 Or myWDHHeader.PaletteState
            Array.Copy(myRegisterArray, 0, myByteArray, 67, 1)

            Array.Copy(myWDHHeader.WaveformAssignment, 0, myByteArray, 68, 32)


            ReDim myRegisterArray(9)
            myRegisterArray(0) = myWDHHeader.FFTMode << 7 Or myWDHHeader.PackedFlag << 6 Or myWDHHeader.F4Key << 4 Or myWDHHeader.F3Key << 2 Or myWDHHeader.PhysicalChannelIndexing << 1
            Array.Copy(myRegisterArray, 0, myByteArray, 101, 1)

            ReDim myRegisterArray(9)
            myRegisterArray(0) = myWDHHeader.TriggerChannel << 4 Or myWDHHeader.ThermocoupleType << 2 Or myWDHHeader.HiResFlag << 1 Or myWDHHeader.FreeRunFlag
            Array.Copy(myRegisterArray, 0, myByteArray, 100, 1)


            Dim tempShort1 As Int16
            tempInt = CInt(myWDHHeader.FFTWindowType) << 14 Or CInt(myWDHHeader.FFTType) << 13 Or myWDHHeader.FFTFrequency
            ' CUShort narrows the combined Integer before GetBytes, so exactly two bytes come back
            ' for offsets 102-103.
            myRegisterArray = BitConverter.GetBytes(CUShort(tempInt))
            Array.Copy(myRegisterArray, 0, myByteArray, 102, 2)

            myRegisterArray(0) = myWDHHeader.FFTMovingAverageFactor << 4 Or myWDHHeader.FFTMagnification
            Array.Copy(myRegisterArray, 0, myByteArray, 104, 1)

            myRegisterArray(0) = myWDHHeader.TriggerSlope << 7 Or myWDHHeader.DisplayMode << 5 Or myWDHHeader.EraseBarFlag << 4 Or myWDHHeader.TriggerChannelSource
            Array.Copy(myRegisterArray, 0, myByteArray, 105, 1)

            ' The 0xFFFC mask clears bits 1-0 of the level before the mode goes into bit 0. This
            ' is the same split the readers use.
            tempShort1 = myWDHHeader.TriggerLevel And &HFFFCS Or myWDHHeader.triggerMode
            myRegisterArray = BitConverter.GetBytes(tempShort1)
            Array.Copy(myRegisterArray, 0, myByteArray, 106, 2)

            myRegisterArray(0) = myWDHHeader.XYCursor << 6 Or myWDHHeader.XYStripesCount
            Array.Copy(myRegisterArray, 0, myByteArray, 108, 1)

            myRegisterArray(0) = myWDHHeader.StorageTriggerSlope << 7 Or myWDHHeader.EventTriggerSlope << 6 Or myWDHHeader.RemoteStorageEnabled << 5 Or myWDHHeader.RemoteEventsEnabled << 4 Or myWDHHeader.HysteresisIndex
            Array.Copy(myRegisterArray, 0, myByteArray, 109, 1)

            ' Every slot up to iChannelTableCount is visited. Used channels get their record, and
            ' slots past ChannelCount are overwritten with ChannelInfoSize zero bytes.
            For iIndex = 0 To iChannelTableCount - 1
                If iIndex < myWDHHeader.ChannelCount Then
                    Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DisplayScaling), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize), 4)
                    Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DisplayOffset), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 4), 4)
                    Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DataScaling), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 8), 8)
                    Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DataOffset), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 16), 8)
                    Array.Copy(System.Text.Encoding.ASCII.GetBytes(myWDHHeader.ChannelInfo(iIndex).EngineeringUnits), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 24), 6)
                    Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).Reserved2), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 30), 1)
                    Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).ChannelSRDivisor), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 31), 1)
                    Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).ChannelNumber), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 32), 1)
                    ' Packed as in the WDH writers. The field widths limit MVFullScale to 0-7 and
                    ' GainIndex to 0-15.
                    myRegisterArray(0) = myWDHHeader.ChannelInfo(iIndex).UnipolarFlag << 7 Or myWDHHeader.ChannelInfo(iIndex).MVFullScale << 4 Or myWDHHeader.ChannelInfo(iIndex).GainIndex
                    Array.Copy(myRegisterArray, 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 33), 1)

                    ' Only TCType is written to record byte 34 here, so the extended flags in bits
                    ' 1-0 read back as 0 from this image.
                    myRegisterArray(0) = myWDHHeader.ChannelInfo(iIndex).TCType << 5
                    Array.Copy(myRegisterArray, 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 34), 1)


                    myRegisterArray(0) = myWDHHeader.ChannelInfo(iIndex).TCChannelFlag << 7 _
                    Or myWDHHeader.ChannelInfo(iIndex).DifferentialFlag << 6 _
                    Or myWDHHeader.ChannelInfo(iIndex).DigialChannelFlag << 5 _
                    Or myWDHHeader.ChannelInfo(iIndex).NonLinearFlag << 4 _
                    Or myWDHHeader.ChannelInfo(iIndex).LastPointMode << 3 _
                    Or myWDHHeader.ChannelInfo(iIndex).AcquisitionMode

                    Array.Copy(myRegisterArray, 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 35), 1)
                Else
                    ' A fresh zero array one record long. After the loop, myRegisterArray is
                    ' either this buffer or the 2-byte trigger-word buffer, so elements 0 and 1
                    ' exist for the storage word below.
                    ReDim myRegisterArray(iChannelInfoSize - 1)
                    Array.Copy(myRegisterArray, 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize), iChannelInfoSize)
                End If
            Next
            myRegisterArray(0) = myWDHHeader.FileStorageMode
            myRegisterArray(1) = 128
            ' The word goes at HeaderSize - 2, where every reader takes the mode.
            Array.Copy(myRegisterArray, 0, myByteArray, iHeaderSize - 2, 2)

            ' In a 1536-byte header, offsets 1520-1535 hold two 32-bit trigger counts, a 32-bit
            ' event index, then the storage mode and 0x80 at HeaderSize - 2.
            If myByteArray.Length >= (1536) Then
                ' These writes run after the table loop and after the storage word, so they
                ' replace whatever the zero-filled padding slots put there. With 40 slots, the
                ' last one starts at 110 + 39 * 36 = 1514 and runs past offset 1520.
                Array.Copy(BitConverter.GetBytes(myWDHHeader.PretriggerCount), 0, myByteArray, 1520, 4)
                Array.Copy(BitConverter.GetBytes(myWDHHeader.PostTriggerCount), 0, myByteArray, 1524, 4)
                Array.Copy(BitConverter.GetBytes(myWDHHeader.EventIndex), 0, myByteArray, 1528, 4)
                myRegisterArray(0) = myWDHHeader.FileStorageMode
                myRegisterArray(1) = 128
                ' The storage byte and 0x80 are written again at 1534-1535. For a 1536-byte header
                ' this is the same HeaderSize - 2 position as before, so this write restores it
                ' after the padding slots.
                Array.Copy(myRegisterArray, 0, myByteArray, 1534, 2) 'This word is reserved
            End If


            Return myByteArray

        Catch ex As Exception
            ' The log entry joins the name of the method that threw, the message and the stack
            ' trace with CR LF, and is passed to SaveToLogFile with logFileName.
            logText = "Error in " & ex.TargetSite.Name & vbCr & vbLf & ex.Message & vbCr & vbLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try

        Return New Byte() {}

    End Function

    ''' <summary>
    ''' Get the header in byte array form to write to a file.  repaces fileStorageMode adds annotations
    ''' </summary>
    Public Function WHCHeaderToFileArray(ByVal myWDHHeader As WHCHeader) As Byte()
        ' Builds the header image that goes into a file. It works like WHCHeaderToArray, with four
        ' differences: it first sets DataSize to two bytes per channel and TrailerSize to 8, it
        ' packs FreeRunFlag into byte 101, and it copies the per-channel annotations from
        ' Module1.myHeader into the header right after the used channel records. Example: 4
        ' channels give a DataSize of 8 and an array of HeaderSize + 8 + UserAnnotationSize + 8
        ' bytes. Errors are logged and give an empty array.
        Try
            Dim iHeaderSize As Integer = myWDHHeader.HeaderSize
            ' DataSize and TrailerSize are set on the parameter before the array is sized and
            ' before offsets 8 and 12 are written. Both the array length and the stored words
            ' therefore use the new values.
            myWDHHeader.DataSize = myWDHHeader.ChannelCount * 2
            myWDHHeader.TrailerSize = 8 'changed event index to 4 bytes and eventframes to 4 bytes - NEW command EVENTREF.H
            ' Sized from the DataSize and TrailerSize just set, plus the parameter's
            ' UserAnnotationSize. The annotation text itself is placed inside the header below,
            ' not in that extra space.
            Dim myByteArray(iHeaderSize - 1 + myWDHHeader.DataSize + myWDHHeader.UserAnnotationSize + myWDHHeader.TrailerSize) As Byte 'until everything else in the file is correct
            Dim myRegisterArray() As Byte
            Dim iChannelInfoSize As Integer = myWDHHeader.ChannelInfoSize
            Dim iChannelTableIndex As Integer = myWDHHeader.ChannelTablePointer
            Dim iChannelTableCount As Integer = (iHeaderSize - iChannelTableIndex) / iChannelInfoSize
            Dim iIndex As Integer
            Dim tempInt As Integer
            'Calculate the channelCount along with the oversample factor upper bits
            tempInt = (myWDHHeader.OverSamplingFactor And &HFF0000) >> 8
            ' Same packing as WHCHeaderToArray: bits 16-23 of OverSamplingFactor go to byte 1,
            ' above the 8-bit channel count.
            tempInt = myWDHHeader.ChannelCount Or ((myWDHHeader.OverSamplingFactor And &HFF0000) >> 8)
            Array.Copy(BitConverter.GetBytes(tempInt), 0, myByteArray, 0, 2)
            tempInt = CShort(myWDHHeader.OverSamplingFactor And &HFFFF)
            Array.Copy(BitConverter.GetBytes(tempInt), 0, myByteArray, 2, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelTablePointer), 0, myByteArray, 4, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfoSize), 0, myByteArray, 5, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.HeaderSize), 0, myByteArray, 6, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.DataSize), 0, myByteArray, 8, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.TrailerSize), 0, myByteArray, 12, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.UserAnnotationSize), 0, myByteArray, 16, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.GraphicsHeight), 0, myByteArray, 18, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.GraphicsWidth), 0, myByteArray, 20, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.CursorPosition), 0, myByteArray, 22, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.MaxOverlappingWaveforms), 0, myByteArray, 24, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.MaxHorizontalWindows), 0, myByteArray, 25, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.MaxVertialWindows), 0, myByteArray, 26, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.Reserved1), 0, myByteArray, 27, 1)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.SampleInterval), 0, myByteArray, 28, 8)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.FileOpenTime), 0, myByteArray, 36, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.FileCloseTime), 0, myByteArray, 40, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.Compression), 0, myByteArray, 44, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.DataIndex), 0, myByteArray, 48, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.TimeMarkerIndex), 0, myByteArray, 52, 4)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.NextDataLocation), 0, myByteArray, 56, 4) 'This word is reserved
            Array.Copy(BitConverter.GetBytes(myWDHHeader.LeftLimitPosition), 0, myByteArray, 60, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.RightLimitPosition), 0, myByteArray, 62, 2)
            Array.Copy(BitConverter.GetBytes(myWDHHeader.PlaybackState), 0, myByteArray, 64, 1)

            ReDim myRegisterArray(9)
            myRegisterArray(0) = myWDHHeader.CircularRecordState << 6 Or myWDHHeader.CompressionMode << 4 Or myWDHHeader.AnnotationState << 2 Or myWDHHeader.AnnotationEnabled << 1 Or myWDHHeader.GridEnabled
            Array.Copy(myRegisterArray, 0, myByteArray, 65, 1)


            Array.Copy(BitConverter.GetBytes(myWDHHeader.DisplayChannelAdjustment), 0, myByteArray, 66, 1)

            ReDim myRegisterArray(9)
            myRegisterArray(0) = myWDHHeader.ScrollOrientation << 7 Or myWDHHeader.ScrollDirection << 6 Or myWDHHeader.FileDisplayState << 4 Or myWDHHeader.PaletteState
            Array.Copy(myRegisterArray, 0, myByteArray, 67, 1)

            Array.Copy(myWDHHeader.WaveformAssignment, 0, myByteArray, 68, 32)


            ReDim myRegisterArray(9)
            ' FreeRunFlag goes to bit 0 of byte 101 here, beside PhysicalChannelIndexing in bit 1.
            ' GetWHCHeader(Byte()) reads it back from this same bit.
            myRegisterArray(0) = (myWDHHeader.FFTMode << 7) Or (myWDHHeader.PackedFlag << 6) Or (myWDHHeader.F4Key << 4) Or (myWDHHeader.F3Key << 2) Or (myWDHHeader.FreeRunFlag) Or (myWDHHeader.PhysicalChannelIndexing << 1)
            Array.Copy(myRegisterArray, 0, myByteArray, 101, 1)

            ReDim myRegisterArray(9)
            ' Byte 100 holds only TriggerChannel, ThermocoupleType and HiResFlag, in bits 7-1. Bit
            ' 0 stays clear.
            myRegisterArray(0) = (myWDHHeader.TriggerChannel << 4) Or (myWDHHeader.ThermocoupleType << 2) Or (myWDHHeader.HiResFlag << 1)
            Array.Copy(myRegisterArray, 0, myByteArray, 100, 1)


            Dim tempShort1 As Int16
            tempInt = (CInt(myWDHHeader.FFTWindowType) << 14) Or (CInt(myWDHHeader.FFTType) << 13) Or myWDHHeader.FFTFrequency
            myRegisterArray = BitConverter.GetBytes(CUShort(tempInt))
            Array.Copy(myRegisterArray, 0, myByteArray, 102, 2)

            myRegisterArray(0) = (myWDHHeader.FFTMovingAverageFactor << 4) Or myWDHHeader.FFTMagnification
            Array.Copy(myRegisterArray, 0, myByteArray, 104, 1)

            myRegisterArray(0) = (myWDHHeader.TriggerSlope << 7) Or (myWDHHeader.DisplayMode << 5) Or (myWDHHeader.EraseBarFlag << 4) Or myWDHHeader.TriggerChannelSource
            Array.Copy(myRegisterArray, 0, myByteArray, 105, 1)

            tempShort1 = (myWDHHeader.TriggerLevel And &HFFFCS) Or (myWDHHeader.triggerMode)
            myRegisterArray = BitConverter.GetBytes(tempShort1)
            Array.Copy(myRegisterArray, 0, myByteArray, 106, 2)

            myRegisterArray(0) = (myWDHHeader.XYCursor << 6) Or myWDHHeader.XYStripesCount
            Array.Copy(myRegisterArray, 0, myByteArray, 108, 1)

            myRegisterArray(0) = (myWDHHeader.StorageTriggerSlope << 7) Or (myWDHHeader.EventTriggerSlope << 6) Or (myWDHHeader.RemoteStorageEnabled << 5) Or (myWDHHeader.RemoteEventsEnabled << 4) Or myWDHHeader.HysteresisIndex
            Array.Copy(myRegisterArray, 0, myByteArray, 109, 1)

            ' Same slot walk as in WHCHeaderToArray. The annotation copy below then overwrites the
            ' start of the first unused slots.
            For iIndex = 0 To iChannelTableCount - 1
                If iIndex < myWDHHeader.ChannelCount Then
                    Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DisplayScaling), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize), 4)
                    Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DisplayOffset), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 4), 4)
                    Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DataScaling), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 8), 8)
                    Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).DataOffset), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 16), 8)
                    Array.Copy(System.Text.Encoding.ASCII.GetBytes(myWDHHeader.ChannelInfo(iIndex).EngineeringUnits), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 24), 6)
                    Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).Reserved2), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 30), 1)
                    Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).ChannelSRDivisor), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 31), 1)
                    Array.Copy(BitConverter.GetBytes(myWDHHeader.ChannelInfo(iIndex).ChannelNumber), 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 32), 1)
                    myRegisterArray(0) = myWDHHeader.ChannelInfo(iIndex).UnipolarFlag << 7 Or myWDHHeader.ChannelInfo(iIndex).MVFullScale << 4 Or myWDHHeader.ChannelInfo(iIndex).GainIndex
                    Array.Copy(myRegisterArray, 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 33), 1)

                    myRegisterArray(0) = (myWDHHeader.ChannelInfo(iIndex).TCType << 5)
                    Array.Copy(myRegisterArray, 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 34), 1)


                    myRegisterArray(0) = myWDHHeader.ChannelInfo(iIndex).TCChannelFlag << 7 _
                    Or myWDHHeader.ChannelInfo(iIndex).DifferentialFlag << 6 _
                    Or myWDHHeader.ChannelInfo(iIndex).DigialChannelFlag << 5 _
                    Or myWDHHeader.ChannelInfo(iIndex).NonLinearFlag << 4 _
                    Or myWDHHeader.ChannelInfo(iIndex).LastPointMode << 3 _
                    Or myWDHHeader.ChannelInfo(iIndex).AcquisitionMode

                    Array.Copy(myRegisterArray, 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize + 35), 1)
                Else
                    ReDim myRegisterArray(iChannelInfoSize - 1)
                    Array.Copy(myRegisterArray, 0, myByteArray, iChannelTableIndex + (iIndex * iChannelInfoSize), iChannelInfoSize)
                End If
            Next
            myRegisterArray(0) = myWDHHeader.FileStorageMode
            myRegisterArray(1) = 128
            ' Written before the annotations, so a long enough annotation block would cover it.
            ' With a 1536-byte header, 4 channels and the 110 pointer, the block starts at 254 and
            ' has 1280 bytes before HeaderSize - 2, and 1266 before offset 1520.
            Array.Copy(myRegisterArray, 0, myByteArray, iHeaderSize - 2, 2)
            Dim myAnnotations As String = ""
            Dim myAnnotationsArray As Byte()
            Dim annotationsIndex As Integer 'index to the array containing the channel names
            ' The annotations are taken from Module1.myHeader.ChannelInfo, not from the parameter.
            ' Empty ones are replaced in that list by a single space, so every channel adds at
            ' least two characters (text and NUL) and the list itself is changed by this call.
            For Each chInfo In Module1.myHeader.ChannelInfo
                If (chInfo.UserAnnotation = "") Then chInfo.UserAnnotation = " "
                ' Each annotation is followed by a NUL character. GetWHCHeader(Byte())
                ' splits its annotation block on NUL characters when decoding.
                myAnnotations += chInfo.UserAnnotation & ControlChars.NullChar
            Next
            ' ASCII encoding turns each character into one byte, so the byte count equals the
            ' string length. Characters outside ASCII come out as question marks.
            myAnnotationsArray = System.Text.Encoding.ASCII.GetBytes(myAnnotations)
            ' The block starts right after the used channel records. It uses the pointer and
            ' record size of Module1.myHeader but the channel count of the parameter. Example:
            ' pointer 110, record size 36 and 4 channels give 110 + 4 * 36 = 254.
            ' GetWHCHeader(Byte()) computes the same start from the header it decodes.
            annotationsIndex = Module1.myHeader.ChannelTablePointer + (myWDHHeader.ChannelCount * Module1.myHeader.ChannelInfoSize)
            ' If the block would run past the end of the array, Array.Copy throws, and the call
            ' logs the error and returns an empty array.
            Array.Copy(myAnnotationsArray, 0, myByteArray, annotationsIndex, myAnnotationsArray.Count)

            ' Only an exact 1536-byte header receives the 32-bit trigger counts and the event
            ' index at offsets 1520-1531. This runs after the annotation copy, so these values win
            ' over any annotation bytes that reach that far.
            If iHeaderSize = 1536 Then
                Array.Copy(BitConverter.GetBytes(myWDHHeader.PretriggerCount), 0, myByteArray, 1520, 4)
                Array.Copy(BitConverter.GetBytes(myWDHHeader.PostTriggerCount), 0, myByteArray, 1524, 4)
                Array.Copy(BitConverter.GetBytes(myWDHHeader.EventIndex), 0, myByteArray, 1528, 4)
            End If


            Return myByteArray

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCr & vbLf & ex.Message & vbCr & vbLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try

        Return New Byte() {}

    End Function

    ''' <summary>
    ''' Reads the header bytes from a file through ReadHeaderBytes, starting at iOffset, and decodes
    ''' them with the same offsets and masks as WDHHeaderToArray(Header.WDHHeader). The channel
    ''' table is read for the 12-bit channel count from bytes 0-1, and that count is narrowed
    ''' afterwards by header size. On any exception the error is logged and a default WDHHeader is
    ''' returned. A failed read therefore looks like a header holding the default values.
    ''' </summary>
    Public Function GetWDHHeader(ByVal sFilename As String, Optional ByVal iOffset As Integer = 0) As WDHHeader
        Dim myWDHHeader As New WDHHeader
        Try

            Dim iIndex As Integer
            ' ReadHeaderBytes returns an empty array on failure. The first BitConverter call below
            ' then throws, which lands in the Catch.
            Dim myReadBytes() As Byte = ReadHeaderBytes(sFilename, iOffset)

            ' Bits 12-15 of the first word belong to OverSamplingFactor, so only the low 12 bits
            ' are the count. Example: bytes 28 30 give 0x3028, and 0x3028 And 0xFFF = 40. The
            ' factor line below adds the top nibble of byte 1, shifted left by 4, to the word at
            ' offset 2.
            myWDHHeader.ChannelCount = BitConverter.ToInt16(myReadBytes, 0) And &HFFF
            'Calculate the channelCount along with the oversample factor upper bits
            myWDHHeader.OverSamplingFactor = BitConverter.ToInt16(myReadBytes, 2) Or ((myReadBytes(1) And &HF0) << 4)
            myWDHHeader.ChannelTablePointer = myReadBytes(4)
            myWDHHeader.ChannelInfoSize = myReadBytes(5)
            myWDHHeader.HeaderSize = BitConverter.ToUInt16(myReadBytes, 6)
            myWDHHeader.DataSize = BitConverter.ToUInt32(myReadBytes, 8)
            myWDHHeader.TrailerSize = BitConverter.ToUInt32(myReadBytes, 12)
            myWDHHeader.UserAnnotationSize = BitConverter.ToUInt16(myReadBytes, 16)
            myWDHHeader.GraphicsHeight = BitConverter.ToUInt16(myReadBytes, 18)
            myWDHHeader.GraphicsWidth = BitConverter.ToUInt16(myReadBytes, 20)
            myWDHHeader.CursorPosition = BitConverter.ToInt16(myReadBytes, 22)
            myWDHHeader.MaxOverlappingWaveforms = myReadBytes(24)
            myWDHHeader.MaxHorizontalWindows = myReadBytes(25)
            myWDHHeader.MaxVertialWindows = myReadBytes(26)
            myWDHHeader.Reserved1 = myReadBytes(27)
            myWDHHeader.SampleInterval = BitConverter.ToDouble(myReadBytes, 28)
            myWDHHeader.FileOpenTime = BitConverter.ToInt32(myReadBytes, 36)
            myWDHHeader.TrailerOpenTime = BitConverter.ToInt32(myReadBytes, 40)
            myWDHHeader.Compression = BitConverter.ToInt32(myReadBytes, 44)
            myWDHHeader.DataIndex = BitConverter.ToInt32(myReadBytes, 48)
            myWDHHeader.TimeMarkerIndex = BitConverter.ToInt32(myReadBytes, 52)
            myWDHHeader.PretriggerCount = BitConverter.ToInt16(myReadBytes, 56)
            myWDHHeader.PostTriggerCount = BitConverter.ToInt16(myReadBytes, 58)
            myWDHHeader.LeftLimitPosition = BitConverter.ToInt16(myReadBytes, 60)
            myWDHHeader.RightLimitPosition = BitConverter.ToInt16(myReadBytes, 62)
            myWDHHeader.PlaybackState = myReadBytes(64)
            ' Byte 65 is unpacked with masks 0xC0, 0x30, 0x0C, 0x02 and 0x01 and the matching
            ' shifts. For example, 0x5B gives CircularRecordState 1, CompressionMode 1,
            ' AnnotationState 2, AnnotationEnabled 1 and GridEnabled 1.
            myWDHHeader.CircularRecordState = (myReadBytes(65) And &HC0S) >> 6
            myWDHHeader.CompressionMode = (myReadBytes(65) And &H30S) >> 4
            myWDHHeader.AnnotationState = (myReadBytes(65) And &HCS) >> 2
            myWDHHeader.AnnotationEnabled = (myReadBytes(65) And &H2S) >> 1
            myWDHHeader.GridEnabled = (myReadBytes(65) And &H1S)
            myWDHHeader.DisplayChannelIndexing = myReadBytes(66)
            myWDHHeader.ScrollOrientation = (myReadBytes(67) And &H80S) >> 7
            myWDHHeader.ScrollDirection = (myReadBytes(67) And &H40S) >> 6
            myWDHHeader.FileDisplayState = (myReadBytes(67) And &H30S) >> 4
            myWDHHeader.PaletteState = (myReadBytes(67) And &HFS)
            ' The 32 window bytes are copied into the array WaveformAssignment already holds, so
            ' that array must have at least 32 elements. The WDHHeader default has exactly 32.
            Array.Copy(myReadBytes, 68, myWDHHeader.WaveformAssignment, 0, 32)
            ' In this layout FreeRunFlag is bit 0 of byte 100, matching
            ' WDHHeaderToArray(Header.WDHHeader).
            myWDHHeader.FreeRunFlag = myReadBytes(100) And &H1S
            myWDHHeader.TriggerChannel = (myReadBytes(100) And &HF0S) >> 4
            myWDHHeader.ThermocoupleType = (myReadBytes(100) And &HCS) >> 2
            myWDHHeader.HiResFlag = (myReadBytes(100) And &H2S) >> 1
            myWDHHeader.FFTMode = (myReadBytes(101) And &H80S) >> 7
            myWDHHeader.PackedFlag = (myReadBytes(101) And &H40S) >> 6
            myWDHHeader.F4Key = (myReadBytes(101) And &H30S) >> 4
            myWDHHeader.F3Key = (myReadBytes(101) And &HCS) >> 2
            myWDHHeader.PhysicalChannelIndexing = (myReadBytes(101) And &H2S) >> 1
            ' The FFT word is read as a signed Int16, so 0xA3E8 arrives as -23576. Widened and
            ' Anded with 0xC000 it is still 0x8000, and shifting right by 14 gives window type 2.
            myWDHHeader.FFTWindowType = (BitConverter.ToInt16(myReadBytes, 102) And &HC000) >> 14
            myWDHHeader.FFTType = (BitConverter.ToInt16(myReadBytes, 102) And &H2000S) >> 13
            myWDHHeader.FFTFrequency = BitConverter.ToInt16(myReadBytes, 102) And &H1FFFS
            myWDHHeader.FFTMovingAverageFactor = (myReadBytes(104) And &H30S) >> 4
            myWDHHeader.FFTMagnification = (myReadBytes(104) And &HFS)
            myWDHHeader.TriggerSlope = (myReadBytes(105) And &H80S) >> 7
            myWDHHeader.DisplayMode = (myReadBytes(105) And &H60S) >> 5
            myWDHHeader.EraseBarFlag = (myReadBytes(105) And &H10S) >> 4
            myWDHHeader.TriggerChannelSource = (myReadBytes(105) And &HFS)
            ' The level keeps every bit except bits 1-0, and the mode takes bit 0 only. For
            ' example, 0x0065 gives level 100 and mode 1.
            myWDHHeader.TriggerLevel = BitConverter.ToInt16(myReadBytes, 106) And &HFFFCS
            myWDHHeader.triggerMode = (BitConverter.ToInt16(myReadBytes, 106) And &H1S)

            myWDHHeader.XYCursor = (myReadBytes(108) And &HC0S) >> 6
            myWDHHeader.XYStripesCount = (myReadBytes(108) And &H1FS)
            myWDHHeader.StorageTriggerSlope = (myReadBytes(109) And &H80S) >> 7
            myWDHHeader.EventTriggerSlope = (myReadBytes(109) And &H40S) >> 6
            myWDHHeader.RemoteStorageEnabled = (myReadBytes(109) And &H20S) >> 5
            myWDHHeader.RemoteEventsEnabled = (myReadBytes(109) And &H10S) >> 4
            myWDHHeader.HysteresisIndex = (myReadBytes(109) And &HFS)
            Dim iChannelTableCount As Integer = ((myWDHHeader.HeaderSize - myWDHHeader.ChannelTablePointer) >> 1) / myWDHHeader.ChannelInfoSize
            Dim iChannelInfoSize As Integer = myWDHHeader.ChannelInfoSize
            Dim iChannelInfoBaseIndex As Integer = myWDHHeader.ChannelTablePointer
            myWDHHeader.ChannelInfo = New List(Of ChannelInfo)
            iIndex = 0
            ' One ChannelInfo is decoded per channel. Record i starts at ChannelTablePointer + i *
            ' ChannelInfoSize, and the byte positions inside it mirror the writers. Reserved2 is
            ' set to 0 rather than read from the file.
            While (iIndex < myWDHHeader.ChannelCount)
                Dim myRxChannelInfo As New ChannelInfo
                myRxChannelInfo.DisplayScaling = BitConverter.ToSingle(myReadBytes, iChannelInfoBaseIndex + (iIndex * iChannelInfoSize))
                myRxChannelInfo.DisplayOffset = BitConverter.ToSingle(myReadBytes, iChannelInfoBaseIndex + (4 + iIndex * iChannelInfoSize))
                myRxChannelInfo.DataScaling = BitConverter.ToDouble(myReadBytes, iChannelInfoBaseIndex + (8 + iIndex * iChannelInfoSize))
                myRxChannelInfo.DataOffset = BitConverter.ToDouble(myReadBytes, iChannelInfoBaseIndex + (16 + iIndex * iChannelInfoSize))
                ' The six unit bytes are decoded as ASCII exactly as stored, so trailing NULs stay
                ' in the string. GetWHCHeader(Byte()) is the reader that turns them into spaces.
                myRxChannelInfo.EngineeringUnits = System.Text.Encoding.ASCII.GetString(myReadBytes, iChannelInfoBaseIndex + (24 + iIndex * iChannelInfoSize), 6)
                myRxChannelInfo.Reserved2 = 0
                myRxChannelInfo.ChannelSRDivisor = myReadBytes(iChannelInfoBaseIndex + (31 + iIndex * iChannelInfoSize))
                myRxChannelInfo.ChannelNumber = myReadBytes(iChannelInfoBaseIndex + (32 + iIndex * iChannelInfoSize))
                myRxChannelInfo.UnipolarFlag = (myReadBytes(iChannelInfoBaseIndex + (33 + iIndex * iChannelInfoSize)) And &H80S) >> 7
                myRxChannelInfo.MVFullScale = (myReadBytes(iChannelInfoBaseIndex + (33 + iIndex * iChannelInfoSize)) And &H70S) >> 4
                ' GainIndex is the low nibble of record byte 33, explicitly converted to Byte.
                myRxChannelInfo.GainIndex = CType(myReadBytes(iChannelInfoBaseIndex + (33 + iIndex * iChannelInfoSize)) And &HFS, Byte)
                ' TCType is bits 7-5 of record byte 34. This reader does not decode the extended
                ' flags in bits 1-0.
                myRxChannelInfo.TCType = (myReadBytes(iChannelInfoBaseIndex + (34 + iIndex * iChannelInfoSize)) And &HE0S) >> 5
                myRxChannelInfo.TCChannelFlag = (myReadBytes(iChannelInfoBaseIndex + (35 + iIndex * iChannelInfoSize)) And &H80S) >> 7
                myRxChannelInfo.DifferentialFlag = (myReadBytes(iChannelInfoBaseIndex + (35 + iIndex * iChannelInfoSize)) And &H40S) >> 6
                myRxChannelInfo.DigialChannelFlag = (myReadBytes(iChannelInfoBaseIndex + (35 + iIndex * iChannelInfoSize)) And &H20S) >> 5
                myRxChannelInfo.NonLinearFlag = (myReadBytes(iChannelInfoBaseIndex + (35 + iIndex * iChannelInfoSize)) And &H10S) >> 4
                myRxChannelInfo.LastPointMode = (myReadBytes(iChannelInfoBaseIndex + (35 + iIndex * iChannelInfoSize)) And &H8S) >> 3
                myRxChannelInfo.AcquisitionMode = ((myReadBytes(iChannelInfoBaseIndex + (35 + iIndex * iChannelInfoSize)) And &H7S))
                myWDHHeader.ChannelInfo.Add(myRxChannelInfo)
                iIndex += 1
            End While
            iIndex = 0

            myWDHHeader.FileStorageMode = myReadBytes(myWDHHeader.HeaderSize - 2)
            ' A 1156-byte header keeps only 5 count bits (0-31); any other size keeps 8 bits
            ' (0-255). Example: a 12-bit count of 40 becomes 8 for 1156 bytes and stays 40 for
            ' 1536. This runs after the loop above, so the ChannelInfo list keeps one entry per
            ' channel of the 12-bit count.
            If (myWDHHeader.HeaderSize = Constants.WDH_HEADER_SIZE) Then
                myWDHHeader.ChannelCount = myWDHHeader.ChannelCount And &H1FS
            Else
                myWDHHeader.ChannelCount = myWDHHeader.ChannelCount And &HFFS

            End If
            Dim myConstants As New Constants
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCr & vbLf & ex.Message & vbCr & vbLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            myWDHHeader = New WDHHeader()
            Return myWDHHeader
        End Try

        Return myWDHHeader
    End Function

    ''' <summary>
    ''' Decodes a WDHHeader from bytes already in memory. All offsets are taken from index 0 of the
    ''' array, so the header must start there. Unlike the file reader, this one takes the low 8 bits
    ''' of the first word as the channel count. Errors leave a default WDHHeader as the result, and
    ''' nothing is logged.
    ''' </summary>
    Public Function GetWDHHeader(ByVal myByteArray() As Byte, Optional ByVal iOffset As Integer = 0) As WDHHeader
        ' Starts as a default WDHHeader. On an exception the Catch builds another default, which
        ' replaces any fields already filled.
        Dim myWDHHeader As New WDHHeader
        Try


            Dim iIndex As Integer


            ' Only the low byte is the count here, against 12 bits in GetWDHHeader(String).
            myWDHHeader.ChannelCount = BitConverter.ToInt16(myByteArray, 0) And &HFFS
            'Calculate the channelCount along with the oversample factor upper bits
            myWDHHeader.OverSamplingFactor = BitConverter.ToInt16(myByteArray, 2) Or (myByteArray(1) << 8)
            myWDHHeader.ChannelTablePointer = myByteArray(4)
            myWDHHeader.ChannelInfoSize = myByteArray(5)
            myWDHHeader.HeaderSize = BitConverter.ToUInt16(myByteArray, 6)
            myWDHHeader.DataSize = BitConverter.ToUInt32(myByteArray, 8)
            myWDHHeader.TrailerSize = BitConverter.ToUInt32(myByteArray, 12)
            myWDHHeader.UserAnnotationSize = BitConverter.ToUInt16(myByteArray, 16)
            myWDHHeader.GraphicsHeight = BitConverter.ToUInt16(myByteArray, 18)
            myWDHHeader.GraphicsWidth = BitConverter.ToUInt16(myByteArray, 20)
            myWDHHeader.CursorPosition = BitConverter.ToInt16(myByteArray, 22)
            myWDHHeader.MaxOverlappingWaveforms = myByteArray(24)
            myWDHHeader.MaxHorizontalWindows = myByteArray(25)
            myWDHHeader.MaxVertialWindows = myByteArray(26)
            myWDHHeader.Reserved1 = myByteArray(27)
            myWDHHeader.SampleInterval = BitConverter.ToDouble(myByteArray, 28)
            myWDHHeader.FileOpenTime = BitConverter.ToInt32(myByteArray, 36)
            myWDHHeader.TrailerOpenTime = BitConverter.ToInt32(myByteArray, 40)
            myWDHHeader.Compression = BitConverter.ToInt32(myByteArray, 44)
            myWDHHeader.DataIndex = BitConverter.ToInt32(myByteArray, 48)
            myWDHHeader.TimeMarkerIndex = BitConverter.ToInt32(myByteArray, 52)
            myWDHHeader.PretriggerCount = BitConverter.ToInt16(myByteArray, 56)
            myWDHHeader.PostTriggerCount = BitConverter.ToInt16(myByteArray, 58)
            myWDHHeader.LeftLimitPosition = BitConverter.ToInt16(myByteArray, 60)
            myWDHHeader.RightLimitPosition = BitConverter.ToInt16(myByteArray, 62)
            myWDHHeader.PlaybackState = myByteArray(64)
            myWDHHeader.CircularRecordState = (myByteArray(65) And &HC0S) >> 6
            myWDHHeader.CompressionMode = (myByteArray(65) And &H30S) >> 4
            myWDHHeader.AnnotationState = (myByteArray(65) And &HCS) >> 2
            myWDHHeader.AnnotationEnabled = (myByteArray(65) And &H2S) >> 1
            myWDHHeader.GridEnabled = (myByteArray(65) And &H1S)
            myWDHHeader.DisplayChannelIndexing = myByteArray(66)
            myWDHHeader.ScrollOrientation = (myByteArray(67) And &H80S) >> 7
            myWDHHeader.ScrollDirection = (myByteArray(67) And &H40S) >> 6
            myWDHHeader.FileDisplayState = (myByteArray(67) And &H30S) >> 4
            myWDHHeader.PaletteState = (myByteArray(67) And &HFS)
            Array.Copy(myByteArray, 68, myWDHHeader.WaveformAssignment, 0, 32)
            myWDHHeader.FreeRunFlag = myByteArray(100) And &H1S
            myWDHHeader.TriggerChannel = (myByteArray(100) And &HF0S) >> 4
            myWDHHeader.ThermocoupleType = (myByteArray(100) And &HCS) >> 2
            myWDHHeader.HiResFlag = (myByteArray(100) And &H2S) >> 1
            myWDHHeader.FFTMode = (myByteArray(101) And &H80S) >> 7
            myWDHHeader.PackedFlag = (myByteArray(101) And &H40S) >> 6
            myWDHHeader.F4Key = (myByteArray(101) And &H30S) >> 4
            myWDHHeader.F3Key = (myByteArray(101) And &HCS) >> 2
            myWDHHeader.PhysicalChannelIndexing = (myByteArray(101) And &H2S) >> 1
            myWDHHeader.FFTWindowType = (BitConverter.ToInt16(myByteArray, 102) And &HC000) >> 14
            myWDHHeader.FFTType = (BitConverter.ToInt16(myByteArray, 102) And &H2000S) >> 13
            myWDHHeader.FFTFrequency = BitConverter.ToInt16(myByteArray, 102) And &H1FFFS
            myWDHHeader.FFTMovingAverageFactor = (myByteArray(104) And &H30S) >> 4
            myWDHHeader.FFTMagnification = (myByteArray(104) And &HFS)
            myWDHHeader.TriggerSlope = (myByteArray(105) And &H80S) >> 7
            myWDHHeader.DisplayMode = (myByteArray(105) And &H60S) >> 5
            myWDHHeader.EraseBarFlag = (myByteArray(105) And &H10S) >> 4
            myWDHHeader.TriggerChannelSource = (myByteArray(105) And &HFS)
            myWDHHeader.TriggerLevel = BitConverter.ToInt16(myByteArray, 106) And &HFFFCS
            myWDHHeader.triggerMode = (BitConverter.ToInt16(myByteArray, 106) And &H1S)

            myWDHHeader.XYCursor = (myByteArray(108) And &HC0S) >> 6
            myWDHHeader.XYStripesCount = (myByteArray(108) And &H1FS)
            myWDHHeader.StorageTriggerSlope = (myByteArray(109) And &H80S) >> 7
            myWDHHeader.EventTriggerSlope = (myByteArray(109) And &H40S) >> 6
            myWDHHeader.RemoteStorageEnabled = (myByteArray(109) And &H20S) >> 5
            myWDHHeader.RemoteEventsEnabled = (myByteArray(109) And &H10S) >> 4
            myWDHHeader.HysteresisIndex = (myByteArray(109) And &HFS)
            Dim iChannelTableCount As Integer = ((myWDHHeader.HeaderSize - myWDHHeader.ChannelTablePointer) >> 1) / myWDHHeader.ChannelInfoSize
            Dim iChannelInfoSize As Integer = myWDHHeader.ChannelInfoSize
            Dim iChannelInfoBaseIndex As Integer = myWDHHeader.ChannelTablePointer
            ' Records are read from the array itself, so it must reach ChannelTablePointer +
            ' ChannelCount * ChannelInfoSize bytes or a BitConverter call throws.
            myWDHHeader.ChannelInfo = New List(Of ChannelInfo)
            iIndex = 0
            While (iIndex < myWDHHeader.ChannelCount)
                Dim myRxChannelInfo As New ChannelInfo
                myRxChannelInfo.DisplayScaling = BitConverter.ToSingle(myByteArray, iChannelInfoBaseIndex + (iIndex * iChannelInfoSize))
                myRxChannelInfo.DisplayOffset = BitConverter.ToSingle(myByteArray, iChannelInfoBaseIndex + (4 + iIndex * iChannelInfoSize))
                myRxChannelInfo.DataScaling = BitConverter.ToDouble(myByteArray, iChannelInfoBaseIndex + (8 + iIndex * iChannelInfoSize))
                myRxChannelInfo.DataOffset = BitConverter.ToDouble(myByteArray, iChannelInfoBaseIndex + (16 + iIndex * iChannelInfoSize))
                myRxChannelInfo.EngineeringUnits = System.Text.Encoding.ASCII.GetString(myByteArray, iChannelInfoBaseIndex + (24 + iIndex * iChannelInfoSize), 6)
                myRxChannelInfo.Reserved2 = 0
                myRxChannelInfo.ChannelSRDivisor = myByteArray(iChannelInfoBaseIndex + (31 + iIndex * iChannelInfoSize))
                myRxChannelInfo.ChannelNumber = myByteArray(iChannelInfoBaseIndex + (32 + iIndex * iChannelInfoSize))
                myRxChannelInfo.UnipolarFlag = (myByteArray(iChannelInfoBaseIndex + (33 + iIndex * iChannelInfoSize)) And &H80S) >> 7
                myRxChannelInfo.MVFullScale = (myByteArray(iChannelInfoBaseIndex + (33 + iIndex * iChannelInfoSize)) And &H70S) >> 4
                myRxChannelInfo.GainIndex = CType(myByteArray(iChannelInfoBaseIndex + (33 + iIndex * iChannelInfoSize)) And &HFS, Byte)
                myRxChannelInfo.TCType = (myByteArray(iChannelInfoBaseIndex + (34 + iIndex * iChannelInfoSize)) And &HE0S) >> 5
                myRxChannelInfo.TCChannelFlag = (myByteArray(iChannelInfoBaseIndex + (35 + iIndex * iChannelInfoSize)) And &H80S) >> 7
                myRxChannelInfo.DifferentialFlag = (myByteArray(iChannelInfoBaseIndex + (35 + iIndex * iChannelInfoSize)) And &H40S) >> 6
                myRxChannelInfo.DigialChannelFlag = (myByteArray(iChannelInfoBaseIndex + (35 + iIndex * iChannelInfoSize)) And &H20S) >> 5
                myRxChannelInfo.NonLinearFlag = (myByteArray(iChannelInfoBaseIndex + (35 + iIndex * iChannelInfoSize)) And &H10S) >> 4
                myRxChannelInfo.LastPointMode = (myByteArray(iChannelInfoBaseIndex + (35 + iIndex * iChannelInfoSize)) And &H8S) >> 3
                myRxChannelInfo.AcquisitionMode = ((myByteArray(iChannelInfoBaseIndex + (35 + iIndex * iChannelInfoSize)) And &H7S))
                myWDHHeader.ChannelInfo.Add(myRxChannelInfo)
                iIndex += 1
            End While
            If (myHeader.UserAnnotationSize > 0) Then
                Dim iCount As Integer = myHeader.UserAnnotationSize
                Dim uAnnotationIndex As Integer = iIndex
                Dim uAnnotationBytes(iCount - 1) As Byte
                Dim uAnnotation As String
                Array.Copy(myByteArray, uAnnotationIndex, uAnnotationBytes, 0, iCount)
                uAnnotation = System.Text.Encoding.ASCII.GetString(myByteArray)
            End If

            myWDHHeader.FileStorageMode = myByteArray(myWDHHeader.HeaderSize - 2)
            ' The same final narrowing of the count as in the file reader. Here the loop above
            ' used the 8-bit count taken at the top of the method.
            If (myWDHHeader.HeaderSize = Constants.WDH_HEADER_SIZE) Then
                myWDHHeader.ChannelCount = myWDHHeader.ChannelCount And &H1FS
            Else
                myWDHHeader.ChannelCount = myWDHHeader.ChannelCount And &HFFS

            End If
            Dim myConstants As New Constants        'makes visible the constant variables
        Catch ex As Exception
            Dim message As String = ex.Message
            myWDHHeader = New WDHHeader()

            Return myWDHHeader
        End Try


        Return myWDHHeader
    End Function


    ''' <summary>
    ''' Reads header bytes through ReadHeaderBytes and decodes them into a WHCHeader. Beyond the WDH
    ''' reader, it adds the extended-flag bits of record byte 34, the per-channel annotations taken
    ''' from just after the used channel records, and, for a 1536-byte header, the 32-bit trigger
    ''' counts at offsets 1520 and 1524. Errors are logged and a default WHCHeader is returned.
    ''' </summary>
    Public Function GetWHCHeader(ByVal sFilename As String, Optional ByVal iOffset As Integer = 0) As WHCHeader
        Dim myWDHHeader As New WHCHeader
        Try

            Dim myReadBytes() As Byte = ReadHeaderBytes(sFilename, iOffset)


            ' The low 8 bits of the first word are the count. In the WHC layout byte 1 belongs to
            ' the oversampling factor.
            myWDHHeader.ChannelCount = BitConverter.ToInt16(myReadBytes, 0) And &HFFS
            'Calculate the channelCount along with the oversample factor upper bits
            myWDHHeader.OverSamplingFactor = BitConverter.ToInt16(myReadBytes, 2) Or (myReadBytes(1) << 8)
            myWDHHeader.ChannelTablePointer = myReadBytes(4)
            myWDHHeader.ChannelInfoSize = myReadBytes(5)
            myWDHHeader.HeaderSize = BitConverter.ToUInt16(myReadBytes, 6)
            myWDHHeader.DataSize = BitConverter.ToUInt32(myReadBytes, 8)
            myWDHHeader.TrailerSize = BitConverter.ToUInt32(myReadBytes, 12)
            myWDHHeader.UserAnnotationSize = BitConverter.ToUInt16(myReadBytes, 16)
            myWDHHeader.GraphicsHeight = BitConverter.ToUInt16(myReadBytes, 18)
            myWDHHeader.GraphicsWidth = BitConverter.ToUInt16(myReadBytes, 20)
            myWDHHeader.CursorPosition = BitConverter.ToInt16(myReadBytes, 22)
            myWDHHeader.MaxOverlappingWaveforms = myReadBytes(24)
            myWDHHeader.MaxHorizontalWindows = myReadBytes(25)
            myWDHHeader.MaxVertialWindows = myReadBytes(26)
            myWDHHeader.Reserved1 = myReadBytes(27)
            myWDHHeader.SampleInterval = BitConverter.ToDouble(myReadBytes, 28)
            myWDHHeader.FileOpenTime = BitConverter.ToInt32(myReadBytes, 36)
            myWDHHeader.FileCloseTime = BitConverter.ToInt32(myReadBytes, 40)
            myWDHHeader.Compression = BitConverter.ToInt32(myReadBytes, 44)
            myWDHHeader.DataIndex = BitConverter.ToInt32(myReadBytes, 48)
            myWDHHeader.TimeMarkerIndex = BitConverter.ToInt32(myReadBytes, 52)
            myWDHHeader.NextDataLocation = BitConverter.ToInt16(myReadBytes, 56)
            myWDHHeader.LeftLimitPosition = BitConverter.ToInt16(myReadBytes, 60)
            myWDHHeader.RightLimitPosition = BitConverter.ToInt16(myReadBytes, 62)
            myWDHHeader.PlaybackState = myReadBytes(64)
            myWDHHeader.CircularRecordState = (myReadBytes(65) And &HC0S) >> 6
            myWDHHeader.CompressionMode = (myReadBytes(65) And &H30S) >> 4
            myWDHHeader.AnnotationState = (myReadBytes(65) And &HCS) >> 2
            myWDHHeader.AnnotationEnabled = (myReadBytes(65) And &H2S) >> 1
            myWDHHeader.GridEnabled = (myReadBytes(65) And &H1S)
            ' In the WHCHeader layout, byte 66 is DisplayChannelAdjustment, the name its writers
            ' use.
            myWDHHeader.DisplayChannelAdjustment = myReadBytes(66)
            myWDHHeader.ScrollOrientation = (myReadBytes(67) And &H80S) >> 7
            myWDHHeader.ScrollDirection = (myReadBytes(67) And &H40S) >> 6
            myWDHHeader.FileDisplayState = (myReadBytes(67) And &H30S) >> 4
            myWDHHeader.PaletteState = (myReadBytes(67) And &HFS)
            Array.Copy(myReadBytes, 68, myWDHHeader.WaveformAssignment, 0, 32)
            ' This reader takes FreeRunFlag from bit 0 of byte 100.
            myWDHHeader.FreeRunFlag = myReadBytes(100) And &H1S
            myWDHHeader.TriggerChannel = (myReadBytes(100) And &HF0S) >> 4
            myWDHHeader.ThermocoupleType = (myReadBytes(100) And &HCS) >> 2
            myWDHHeader.HiResFlag = (myReadBytes(100) And &H2S) >> 1
            myWDHHeader.FFTMode = (myReadBytes(101) And &H80S) >> 7
            myWDHHeader.PackedFlag = (myReadBytes(101) And &H40S) >> 6
            myWDHHeader.F4Key = (myReadBytes(101) And &H30S) >> 4
            myWDHHeader.F3Key = (myReadBytes(101) And &HCS) >> 2
            myWDHHeader.PhysicalChannelIndexing = (myReadBytes(101) And &H2S) >> 1
            myWDHHeader.FFTWindowType = (BitConverter.ToInt16(myReadBytes, 102) And &HC000) >> 14
            myWDHHeader.FFTType = (BitConverter.ToInt16(myReadBytes, 102) And &H2000S) >> 13
            myWDHHeader.FFTFrequency = BitConverter.ToInt16(myReadBytes, 102) And &H1FFFS
            myWDHHeader.FFTMovingAverageFactor = (myReadBytes(104) And &H30S) >> 4
            myWDHHeader.FFTMagnification = (myReadBytes(104) And &HFS)
            myWDHHeader.TriggerSlope = (myReadBytes(105) And &H80S) >> 7
            myWDHHeader.DisplayMode = (myReadBytes(105) And &H60S) >> 5
            myWDHHeader.EraseBarFlag = (myReadBytes(105) And &H10S) >> 4
            myWDHHeader.TriggerChannelSource = (myReadBytes(105) And &HFS)
            myWDHHeader.TriggerLevel = BitConverter.ToInt16(myReadBytes, 106) And &HFFFCS
            myWDHHeader.triggerMode = (BitConverter.ToInt16(myReadBytes, 106) And &H1S)

            myWDHHeader.XYCursor = (myReadBytes(108) And &HC0S) >> 6
            myWDHHeader.XYStripesCount = (myReadBytes(108) And &H1FS)
            myWDHHeader.StorageTriggerSlope = (myReadBytes(109) And &H80S) >> 7
            myWDHHeader.EventTriggerSlope = (myReadBytes(109) And &H40S) >> 6
            myWDHHeader.RemoteStorageEnabled = (myReadBytes(109) And &H20S) >> 5
            myWDHHeader.RemoteEventsEnabled = (myReadBytes(109) And &H10S) >> 4
            myWDHHeader.HysteresisIndex = (myReadBytes(109) And &HFS)
            Dim iChannelTableCount As Integer = ((myWDHHeader.HeaderSize - myWDHHeader.ChannelTablePointer) >> 1) / myWDHHeader.ChannelInfoSize
            Dim iChannelInfoSize As Integer = myWDHHeader.ChannelInfoSize
            Dim iChannelInfoBaseIndex As Integer = myWDHHeader.ChannelTablePointer
            ' A new list replaces whatever the object started with, and one entry is added per
            ' channel.
            myWDHHeader.ChannelInfo = New List(Of ChannelInfo)
            Dim i As Integer = 0
            While (i < myWDHHeader.ChannelCount)
                Dim myRxChannelInfo As New ChannelInfo
                myRxChannelInfo.DisplayScaling = BitConverter.ToSingle(myReadBytes, iChannelInfoBaseIndex + (i * iChannelInfoSize))
                myRxChannelInfo.DisplayOffset = BitConverter.ToSingle(myReadBytes, iChannelInfoBaseIndex + (4 + i * iChannelInfoSize))
                myRxChannelInfo.DataScaling = BitConverter.ToDouble(myReadBytes, iChannelInfoBaseIndex + (8 + i * iChannelInfoSize))
                myRxChannelInfo.DataOffset = BitConverter.ToDouble(myReadBytes, iChannelInfoBaseIndex + (16 + i * iChannelInfoSize))
                myRxChannelInfo.EngineeringUnits = System.Text.Encoding.ASCII.GetString(myReadBytes, iChannelInfoBaseIndex + (24 + i * iChannelInfoSize), 6)
                myRxChannelInfo.Reserved2 = 0
                myRxChannelInfo.ChannelSRDivisor = myReadBytes(iChannelInfoBaseIndex + (31 + i * iChannelInfoSize))
                myRxChannelInfo.ChannelNumber = myReadBytes(iChannelInfoBaseIndex + (32 + i * iChannelInfoSize))
                myRxChannelInfo.UnipolarFlag = (myReadBytes(iChannelInfoBaseIndex + (33 + i * iChannelInfoSize)) And &H80S) >> 7
                myRxChannelInfo.MVFullScale = (myReadBytes(iChannelInfoBaseIndex + (33 + i * iChannelInfoSize)) And &H70S) >> 4
                myRxChannelInfo.GainIndex = CType(myReadBytes(iChannelInfoBaseIndex + (33 + i * iChannelInfoSize)) And &HFS, Byte)
                myRxChannelInfo.TCType = (myReadBytes(iChannelInfoBaseIndex + (34 + i * iChannelInfoSize)) And &HE0S) >> 5
                ' Bits 1 and 0 of record byte 34 hold the extended full-scale and extended gain
                ' flags, as packed by WDHHeaderToArray(WHCHeader).
                myRxChannelInfo.ExtendedMVFullScaleFlag = (myReadBytes(iChannelInfoBaseIndex + (34 + i * iChannelInfoSize)) And &H2S) >> 1
                myRxChannelInfo.ExtendedGainIndexFlag = (myReadBytes(iChannelInfoBaseIndex + (34 + i * iChannelInfoSize)) And &H1S)
                myRxChannelInfo.TCChannelFlag = (myReadBytes(iChannelInfoBaseIndex + (35 + i * iChannelInfoSize)) And &H80S) >> 7
                myRxChannelInfo.DifferentialFlag = (myReadBytes(iChannelInfoBaseIndex + (35 + i * iChannelInfoSize)) And &H40S) >> 6
                myRxChannelInfo.DigialChannelFlag = (myReadBytes(iChannelInfoBaseIndex + (35 + i * iChannelInfoSize)) And &H20S) >> 5
                myRxChannelInfo.NonLinearFlag = (myReadBytes(iChannelInfoBaseIndex + (35 + i * iChannelInfoSize)) And &H10S) >> 4
                myRxChannelInfo.LastPointMode = (myReadBytes(iChannelInfoBaseIndex + (35 + i * iChannelInfoSize)) And &H8S) >> 3
                myRxChannelInfo.AcquisitionMode = ((myReadBytes(iChannelInfoBaseIndex + (35 + i * iChannelInfoSize)) And &H7S))
                myWDHHeader.ChannelInfo.Add(myRxChannelInfo)
                i += 1
            End While
            ' The annotation block is read from the header image at ChannelTablePointer +
            ' ChannelCount * ChannelInfoSize, the start WHCHeaderToFileArray uses.
            ' UserAnnotationSize bytes are taken from there.
            If (myWDHHeader.UserAnnotationSize > 0) Then
                ' i has just stopped at ChannelCount, so this turns it into the byte offset of the
                ' block. For example, 110 + 4 * 36 = 254.
                i = (iChannelInfoBaseIndex + (i * iChannelInfoSize))
                Dim iCount As Integer = myWDHHeader.UserAnnotationSize
                Dim uAnnotationIndex As Integer = i
                ' A buffer of exactly UserAnnotationSize bytes. The copy throws if the header
                ' image ends before the block does, which lands in the logged Catch.
                Dim uAnnotationBytes(iCount - 1) As Byte
                Dim uAnnotation As String
                Array.Copy(myReadBytes, uAnnotationIndex, uAnnotationBytes, 0, iCount)
                uAnnotation = System.Text.Encoding.ASCII.GetString(uAnnotationBytes)
                Dim userAnnotationArray() As String
                ' Splitting on NUL gives one entry per annotation, plus an empty entry after the
                ' last terminator. Only the first Math.Min(parts, channels) channels are updated.
                ' Extra parts are ignored, and channels beyond the parts keep whatever annotation
                ' they had.
                userAnnotationArray = uAnnotation.Split(ControlChars.NullChar)
                For k As Integer = 0 To Math.Min(userAnnotationArray.Length, myWDHHeader.ChannelInfo.Count) - 1
                    ' The item is read, changed and stored back. This updates the list whether
                    ' ChannelInfo is a value type or a reference type.
                    Dim chInfo As ChannelInfo = myWDHHeader.ChannelInfo(k)
                    chInfo.UserAnnotation = userAnnotationArray(k)
                    myWDHHeader.ChannelInfo(k) = chInfo
                Next

            End If
            ' Only an exact 1536-byte header holds the 32-bit trigger counts at offsets 1520 and
            ' 1524. Any other size leaves them at the object's defaults in this reader.
            If (myWDHHeader.HeaderSize = 1536) Then
                myWDHHeader.PretriggerCount = BitConverter.ToInt32(myReadBytes, 1520)
                myWDHHeader.PostTriggerCount = BitConverter.ToInt32(myReadBytes, 1524)
            End If
            myWDHHeader.FileStorageMode = myReadBytes(myWDHHeader.HeaderSize - 2)
            ' The literal 1156 equals Constants.WDH_HEADER_SIZE, so the same 5-bit and 8-bit count
            ' rules apply.
            If (myWDHHeader.HeaderSize = 1156) Then
                myWDHHeader.ChannelCount = myWDHHeader.ChannelCount And &H1FS
            Else
                myWDHHeader.ChannelCount = myWDHHeader.ChannelCount And &HFFS

            End If
            i = myReadBytes(myWDHHeader.HeaderSize - 2)
            myWDHHeader.FileStorageMode = i
            Dim myConstants As New Constants        'makes visible the constant variables
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCr & vbLf & ex.Message & vbCr & vbLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            myWDHHeader = New WHCHeader()

            Return myWDHHeader
        End Try


        Return myWDHHeader
    End Function


    ''' <summary>
    ''' Decodes a WHCHeader from an in-memory image, such as one from WHCHeaderToFileArray, starting
    ''' at index 0. It reads the annotation block first so each channel can take its annotation as
    ''' its record is decoded. It sets the trigger counts to 0 for any header size except 1536. A
    ''' ChannelInfoSize below 1 makes it log, show a message box and return Nothing. Other errors
    ''' are logged and give a default WHCHeader, so callers must handle both results.
    ''' </summary>
    Public Function GetWHCHeader(ByVal myByteArray() As Byte) As WHCHeader
        Dim myWDHHeader As New WHCHeader
        Dim userAnnotations As String = ""
        Try

            myWDHHeader.ChannelCount = BitConverter.ToInt16(myByteArray, 0) And &HFFS
            'Calculate the channelCount along with the oversample factor upper bits
            myWDHHeader.OverSamplingFactor = BitConverter.ToInt16(myByteArray, 2) Or (myByteArray(1) << 8)
            myWDHHeader.ChannelTablePointer = myByteArray(4)
            myWDHHeader.ChannelInfoSize = myByteArray(5)
            myWDHHeader.HeaderSize = BitConverter.ToUInt16(myByteArray, 6)
            myWDHHeader.DataSize = BitConverter.ToUInt32(myByteArray, 8)
            myWDHHeader.TrailerSize = BitConverter.ToUInt32(myByteArray, 12)
            myWDHHeader.UserAnnotationSize = BitConverter.ToUInt16(myByteArray, 16)
            myWDHHeader.GraphicsHeight = BitConverter.ToUInt16(myByteArray, 18)
            myWDHHeader.GraphicsWidth = BitConverter.ToUInt16(myByteArray, 20)
            myWDHHeader.CursorPosition = BitConverter.ToInt16(myByteArray, 22)
            myWDHHeader.MaxOverlappingWaveforms = myByteArray(24)
            myWDHHeader.MaxHorizontalWindows = myByteArray(25)
            myWDHHeader.MaxVertialWindows = myByteArray(26)
            myWDHHeader.Reserved1 = myByteArray(27)
            myWDHHeader.SampleInterval = BitConverter.ToDouble(myByteArray, 28)
            myWDHHeader.FileOpenTime = BitConverter.ToInt32(myByteArray, 36)
            myWDHHeader.FileCloseTime = BitConverter.ToInt32(myByteArray, 40)
            myWDHHeader.Compression = BitConverter.ToInt32(myByteArray, 44)
            myWDHHeader.DataIndex = BitConverter.ToInt32(myByteArray, 48)
            myWDHHeader.TimeMarkerIndex = BitConverter.ToInt32(myByteArray, 52)
            myWDHHeader.NextDataLocation = BitConverter.ToInt16(myByteArray, 56)
            myWDHHeader.LeftLimitPosition = BitConverter.ToInt16(myByteArray, 60)
            myWDHHeader.RightLimitPosition = BitConverter.ToInt16(myByteArray, 62)
            myWDHHeader.PlaybackState = myByteArray(64)
            myWDHHeader.CircularRecordState = (myByteArray(65) And &HC0S) >> 6
            myWDHHeader.CompressionMode = (myByteArray(65) And &H30S) >> 4
            myWDHHeader.AnnotationState = (myByteArray(65) And &HCS) >> 2
            myWDHHeader.AnnotationEnabled = (myByteArray(65) And &H2S) >> 1
            myWDHHeader.GridEnabled = (myByteArray(65) And &H1S)
            myWDHHeader.DisplayChannelAdjustment = myByteArray(66)
            myWDHHeader.ScrollOrientation = (myByteArray(67) And &H80S) >> 7
            myWDHHeader.ScrollDirection = (myByteArray(67) And &H40S) >> 6
            myWDHHeader.FileDisplayState = (myByteArray(67) And &H30S) >> 4
            myWDHHeader.PaletteState = (myByteArray(67) And &HFS)
            Array.Copy(myByteArray, 68, myWDHHeader.WaveformAssignment, 0, 32)
            myWDHHeader.FFTMode = (myByteArray(101) And &H80S) >> 7
            myWDHHeader.PackedFlag = (myByteArray(101) And &H40S) >> 6
            myWDHHeader.F4Key = (myByteArray(101) And &H30S) >> 4
            myWDHHeader.F3Key = (myByteArray(101) And &HCS) >> 2
            myWDHHeader.PhysicalChannelIndexing = (myByteArray(101) And &H2S) >> 1
            ' FreeRunFlag is read from bit 0 of byte 101, where WHCHeaderToFileArray puts it.
            myWDHHeader.FreeRunFlag = myByteArray(101) And &H1S
            myWDHHeader.TriggerChannel = (myByteArray(100) And &HF0S) >> 4
            myWDHHeader.ThermocoupleType = (myByteArray(100) And &HCS) >> 2
            myWDHHeader.HiResFlag = (myByteArray(100) And &H2S) >> 1

            myWDHHeader.FFTWindowType = (BitConverter.ToInt16(myByteArray, 102) And &HC000) >> 14
            myWDHHeader.FFTType = (BitConverter.ToInt16(myByteArray, 102) And &H2000S) >> 13
            myWDHHeader.FFTFrequency = BitConverter.ToInt16(myByteArray, 102) And &H1FFFS
            myWDHHeader.FFTMovingAverageFactor = (myByteArray(104) And &H30S) >> 4
            myWDHHeader.FFTMagnification = (myByteArray(104) And &HFS)
            myWDHHeader.TriggerSlope = (myByteArray(105) And &H80S) >> 7
            myWDHHeader.DisplayMode = (myByteArray(105) And &H60S) >> 5
            myWDHHeader.EraseBarFlag = (myByteArray(105) And &H10S) >> 4
            myWDHHeader.TriggerChannelSource = (myByteArray(105) And &HFS)
            myWDHHeader.TriggerLevel = BitConverter.ToInt16(myByteArray, 106) And &HFFFCS
            myWDHHeader.triggerMode = (BitConverter.ToInt16(myByteArray, 106) And &H1S)

            myWDHHeader.XYCursor = (myByteArray(108) And &HC0S) >> 6
            myWDHHeader.XYStripesCount = (myByteArray(108) And &H1FS)
            myWDHHeader.StorageTriggerSlope = (myByteArray(109) And &H80S) >> 7
            myWDHHeader.EventTriggerSlope = (myByteArray(109) And &H40S) >> 6
            myWDHHeader.RemoteStorageEnabled = (myByteArray(109) And &H20S) >> 5
            myWDHHeader.RemoteEventsEnabled = (myByteArray(109) And &H10S) >> 4
            myWDHHeader.HysteresisIndex = (myByteArray(109) And &HFS)
            ' This guard runs before the division by ChannelInfoSize below. A zero size would make
            ' that division infinite, and converting infinity to Integer throws.
            If myWDHHeader.ChannelInfoSize < 1 Then
                logText = "Invalid value at offset 5 of header."
                SaveToLogFile(logFileName, logText)
                MsgBox(logText)
                Return Nothing
            End If
            Dim iChannelTableCount As Integer = ((myWDHHeader.HeaderSize - myWDHHeader.ChannelTablePointer) >> 1) / myWDHHeader.ChannelInfoSize
            Dim iChannelInfoSize As Integer = myWDHHeader.ChannelInfoSize
            Dim iChannelInfoBaseIndex As Integer = myWDHHeader.ChannelTablePointer
            myWDHHeader.ChannelInfo = New List(Of ChannelInfo)
            Dim x As Integer = 0
            Dim uAnnotationArray() As String
            'retrieving the annotations first and adding them to the channel items next
            x = iChannelInfoBaseIndex + (iChannelInfoSize * myWDHHeader.ChannelCount)
            ' The block starts right after the used channel records, the same place
            ' WHCHeaderToFileArray copies it to.
            If myWDHHeader.UserAnnotationSize > 0 Then 'user annotations are breaking the code, not sure why.
                Dim iCount As Integer = myWDHHeader.UserAnnotationSize - 1
                Dim uAnnotationIndex As Integer = x
                ' The buffer is UserAnnotationSize bytes long, but only UserAnnotationSize - 1
                ' bytes are copied, and Substring then drops one more character. Example: size 6
                ' over A NUL B NUL space NUL copies A NUL B NUL space, and the split gives A, B
                ' and a single space, with no empty final entry.
                Dim uAnnotationBytes(iCount) As Byte
                Dim uAnnotation As String
                Array.Copy(myByteArray, uAnnotationIndex, uAnnotationBytes, 0, iCount)
                uAnnotation = System.Text.Encoding.ASCII.GetString(uAnnotationBytes).Substring(0, uAnnotationBytes.Count - 1)
                uAnnotationArray = uAnnotation.Split(ControlChars.NullChar)
            Else
                ' With no annotations, the empty string still splits into one empty entry. Channel
                ' 0 then gets an empty annotation, and each later channel goes through the Catch
                ' below.
                uAnnotationArray = userAnnotations.Split(ControlChars.NullChar)
            End If
            ' x is reused: it held the annotation offset and now counts channels.
            x = 0
            'Discovered the userannotations are all concatenated together in one string.  The curren thinking is they are also in the channel info.
            While (x < myWDHHeader.ChannelCount)
                Dim myRxChannelInfo As New ChannelInfo
                myRxChannelInfo.DisplayScaling = BitConverter.ToSingle(myByteArray, iChannelInfoBaseIndex + (x * iChannelInfoSize))
                myRxChannelInfo.DisplayOffset = BitConverter.ToSingle(myByteArray, iChannelInfoBaseIndex + (4 + x * iChannelInfoSize))
                myRxChannelInfo.DataScaling = BitConverter.ToDouble(myByteArray, iChannelInfoBaseIndex + (8 + x * iChannelInfoSize))
                myRxChannelInfo.DataOffset = BitConverter.ToDouble(myByteArray, iChannelInfoBaseIndex + (16 + x * iChannelInfoSize))
                ' Unit bytes are decoded as ASCII and NULs become spaces. The result is always six
                ' characters, with any padding shown as spaces.
                Dim u As String = System.Text.Encoding.ASCII.GetString(myByteArray, iChannelInfoBaseIndex + (24 + x * iChannelInfoSize), 6).Replace(vbNullChar, " ")
                myRxChannelInfo.EngineeringUnits = u
                myRxChannelInfo.Reserved2 = 0
                myRxChannelInfo.ChannelSRDivisor = myByteArray(iChannelInfoBaseIndex + (31 + x * iChannelInfoSize))
                myRxChannelInfo.ChannelNumber = myByteArray(iChannelInfoBaseIndex + (32 + x * iChannelInfoSize))
                myRxChannelInfo.UnipolarFlag = (myByteArray(iChannelInfoBaseIndex + (33 + x * iChannelInfoSize)) And &H80S) >> 7
                myRxChannelInfo.MVFullScale = (myByteArray(iChannelInfoBaseIndex + (33 + x * iChannelInfoSize)) And &H70S) >> 4
                myRxChannelInfo.GainIndex = CType(myByteArray(iChannelInfoBaseIndex + (33 + x * iChannelInfoSize)) And &HFS, Byte)
                myRxChannelInfo.TCType = (myByteArray(iChannelInfoBaseIndex + (34 + x * iChannelInfoSize)) And &HE0S) >> 5
                myRxChannelInfo.ExtendedMVFullScaleFlag = (myByteArray(iChannelInfoBaseIndex + (34 + x * iChannelInfoSize)) And &H2S) >> 1
                myRxChannelInfo.ExtendedGainIndexFlag = (myByteArray(iChannelInfoBaseIndex + (34 + x * iChannelInfoSize)) And &H1S)
                myRxChannelInfo.TCChannelFlag = (myByteArray(iChannelInfoBaseIndex + (35 + x * iChannelInfoSize)) And &H80S) >> 7
                myRxChannelInfo.DifferentialFlag = (myByteArray(iChannelInfoBaseIndex + (35 + x * iChannelInfoSize)) And &H40S) >> 6
                myRxChannelInfo.DigialChannelFlag = (myByteArray(iChannelInfoBaseIndex + (35 + x * iChannelInfoSize)) And &H20S) >> 5
                myRxChannelInfo.NonLinearFlag = (myByteArray(iChannelInfoBaseIndex + (35 + x * iChannelInfoSize)) And &H10S) >> 4
                myRxChannelInfo.LastPointMode = (myByteArray(iChannelInfoBaseIndex + (35 + x * iChannelInfoSize)) And &H8S) >> 3
                myRxChannelInfo.AcquisitionMode = ((myByteArray(iChannelInfoBaseIndex + (35 + x * iChannelInfoSize)) And &HFS))
                ' An annotation index past the end of the split array throws here. The inner Catch
                ' gives that channel a single space and logs the error, the array length and x,
                ' then decoding continues with the next channel.
                Try
                    If Not uAnnotationArray Is Nothing Then
                        myRxChannelInfo.UserAnnotation = uAnnotationArray(x)
                    End If
                Catch ex As Exception
                    myRxChannelInfo.UserAnnotation = " "
                    logText = "Error with userAnnotation(x) " & ex.TargetSite.Name & vbCr & vbLf & ex.Message & vbCr & vbLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    logText = "userAnnotatoinArray.count =  " & uAnnotationArray.Count.ToString
                    SaveToLogFile(logFileName, logText)
                    logText = "x =  " & x.ToString
                    SaveToLogFile(logFileName, logText)

                End Try


                ' Each channel is added even if its annotation failed, so on normal completion the
                ' list has ChannelCount entries.
                myWDHHeader.ChannelInfo.Add(myRxChannelInfo)
                x += 1
            End While
            ' Any header size other than 1536 has both trigger counts reset to 0 rather than left
            ' at the object's defaults.
            If (myWDHHeader.HeaderSize = 1536) Then
                myWDHHeader.PretriggerCount = BitConverter.ToInt32(myByteArray, 1520)
                myWDHHeader.PostTriggerCount = BitConverter.ToInt32(myByteArray, 1524)
            Else
                myWDHHeader.PretriggerCount = 0
                myWDHHeader.PostTriggerCount = 0

            End If
            myWDHHeader.FileStorageMode = myByteArray(myWDHHeader.HeaderSize - 2)
            ' The count loop above already ran with the 8-bit value. This narrowing changes only
            ' the stored ChannelCount.
            If (myWDHHeader.HeaderSize = 1156) Then
                myWDHHeader.ChannelCount = myWDHHeader.ChannelCount And &H1FS
            Else
                myWDHHeader.ChannelCount = myWDHHeader.ChannelCount And &HFFS

            End If
            x = myByteArray(myWDHHeader.HeaderSize - 2)
            Dim myConstants As New Constants        'makes visible the constant variables
        Catch ex As Exception
            Dim message As String = ex.Message
            logText = "Error in " & ex.TargetSite.Name & vbCr & vbLf & ex.Message & vbCr & vbLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            myWDHHeader = New WHCHeader()

            Return myWDHHeader
        End Try


        Return myWDHHeader
    End Function


    ''' <summary>
    ''' Opens the file, reads the 16-bit HeaderSize word at offset 6 past iOffset, and closes the
    ''' file again. Any failure, such as a missing file, returns -1. The FileStream(path,
    ''' FileMode.Open) constructor asks for read and write access, so a file that cannot be opened
    ''' for writing also gives -1.
    ''' </summary>
    Public Function GetWDHHeaderLength(ByVal sFilename As String, Optional ByVal iOffset As Integer = 0) As Integer
        Dim iLen As Integer = 0
        Try
            Dim myReadBytes(9) As Byte
            Dim fileStream As IO.FileStream
            Dim iIndex As Integer
            fileStream = New IO.FileStream(sFilename, IO.FileMode.Open)
            fileStream.Position = 6 + iOffset
            iIndex = 0
            ' A single Read may return fewer than 2 bytes. The rest of the 10-byte buffer is zero,
            ' so a file that ends before offset 8 yields a smaller or zero length.
            iIndex = fileStream.Read(myReadBytes, 0, 2)
            fileStream.Close()
            Dim len As Int16
            ' The 2 bytes are decoded as a signed 16-bit value and widened. For example, 00 06
            ' comes back as 1536.
            len = BitConverter.ToInt16(myReadBytes, 0)
            iLen = len
        Catch ex As Exception
            iLen = -1
            Dim message As String = ex.Message

        End Try

        Return iLen
    End Function
    ''' <summary>
    ''' Returns the trailer size stored in the header file, this value has no bearing on the actual length
    ''' </summary>
    Public Function GetWDHTrailerLength(ByVal sFilename As String, Optional ByVal iOffset As Integer = 0) As Integer
        ' Reads the trailer-size field at offset 12 past iOffset, with the same open, read and
        ' close steps as GetWDHHeaderLength, and returns -1 on failure.
        Dim iLen As Integer = 0
        Try
            Dim myReadBytes(9) As Byte
            Dim fileStream As IO.FileStream
            Dim iIndex As Integer
            fileStream = New IO.FileStream(sFilename, IO.FileMode.Open)
            fileStream.Position = 12 + iOffset
            iIndex = 0
            iIndex = fileStream.Read(myReadBytes, 0, 4)
            fileStream.Close()
            Dim len As Int16
            len = BitConverter.ToInt16(myReadBytes, 0)
            iLen = len
        Catch ex As Exception
            iLen = -1
            Dim message As String = ex.Message

        End Try

        Return iLen
    End Function

    ''' <summary>
    ''' Reads the 16-bit UserAnnotationSize at offset 16 past iOffset. A result of -1 means the file
    ''' could not be opened or read.
    ''' </summary>
    Public Function GetWDHAnnotationLength(ByVal sFilename As String, Optional ByVal iOffset As Integer = 0) As Integer
        Dim iLen As Integer = 0
        Try
            Dim myReadBytes(9) As Byte
            Dim fileStream As IO.FileStream
            Dim iIndex As Integer
            fileStream = New IO.FileStream(sFilename, IO.FileMode.Open)
            fileStream.Position = 16 + iOffset
            iIndex = 0
            iIndex = fileStream.Read(myReadBytes, 0, 2)
            fileStream.Close()
            Dim len As Int16
            len = BitConverter.ToInt16(myReadBytes, 0)
            iLen = len
        Catch ex As Exception
            iLen = -1
            Dim message As String = ex.Message

        End Try

        Return iLen
    End Function

    ''' <summary>
    ''' Reads the unsigned 32-bit DataSize at offset 8 past iOffset. ReadHeaderBytes uses it only to
    ''' skip the data block when seeking to the annotations.
    ''' </summary>
    Public Function GetWDHDataLength(ByVal sFilename As String, Optional ByVal iOffset As Integer = 0) As UInt32
        Dim iLen As Integer = 0
        Try
            Dim myReadBytes(9) As Byte
            Dim fileStream As IO.FileStream
            Dim iIndex As Integer
            fileStream = New IO.FileStream(sFilename, IO.FileMode.Open)
            fileStream.Position = 8 + iOffset
            iIndex = 0
            iIndex = fileStream.Read(myReadBytes, 0, 4)
            fileStream.Close()
            Dim len As UInt32
            len = BitConverter.ToUInt32(myReadBytes, 0)
            iLen = CInt(len)
        Catch ex As Exception
            iLen = -1
            Dim message As String = ex.Message

        End Try

        Return iLen
    End Function

    ''' <summary>
    ''' Collects the bytes the file readers decode: the header from iOffset, then the annotation
    ''' block, reached by skipping the data and trailer blocks in the file. The buffer holds header
    ''' + trailer + annotation bytes. The header fills the start, the trailer-sized span after it
    ''' stays zero, and the annotations follow. Example: header 1536, data 8, trailer 8 and
    ''' annotations 6 give a 1550-byte buffer, with the annotations read from file offset 1552 into
    ''' buffer bytes 1544-1549. On error it returns an empty array.
    ''' </summary>
    Public Function ReadHeaderBytes(ByVal sFilename As String, iOffset As Integer) As Byte()
        ' Each size helper opens and closes the file itself, so one header read opens the file
        ' five times.
        Dim iHeaderLen As Integer = GetWDHHeaderLength(sFilename, iOffset)
        Dim iTrailerSize As Integer = GetWDHTrailerLength(sFilename, iOffset)
        Dim iAnnotationLen As Integer = GetWDHAnnotationLength(sFilename, iOffset)
        Dim iDataLen As UInt32 = GetWDHDataLength(sFilename, iOffset)
        Dim iBytesRead As Integer = 0
        ' CompletionSize is the last valid index, so the ReDim below makes a buffer of header +
        ' trailer + annotation bytes.
        Dim CompletionSize As Integer = iHeaderLen + iTrailerSize + iAnnotationLen - 1
        Dim iIndex As Integer = 0
        Try
            Dim myBuffer As Byte()

            ReDim myBuffer(CompletionSize)

            Dim fileStream As IO.FileStream
            fileStream = New IO.FileStream(sFilename, IO.FileMode.Open)
            fileStream.Position = iOffset
            iBytesRead = 0
            ' Keeps reading until the whole header is in or the end of the file is reached. A file
            ' shorter than the header leaves the rest of the buffer zero.
            While ((iBytesRead <> iHeaderLen) And (fileStream.Position < fileStream.Length))
                iBytesRead += fileStream.Read(myBuffer, iBytesRead, iHeaderLen - iBytesRead)
            End While
            ' In the file, the annotation block sits after the header, data and trailer. That is
            ' the order WDHHeaderToArray(WHCHeader) writes them.
            fileStream.Position = iOffset + iHeaderLen + iDataLen + iTrailerSize
            iIndex = iBytesRead + iTrailerSize
            iBytesRead = 0
            ' Stops once the declared annotation size has been read or the file ends, so a
            ' truncated file leaves trailing zeros.
            While ((iBytesRead < iAnnotationLen) And (fileStream.Position < fileStream.Length))
                iBytesRead += fileStream.Read(myBuffer, iIndex, iAnnotationLen - iBytesRead)
                iIndex += iBytesRead
            End While

            fileStream.Close()
            Return myBuffer
        Catch ex As Exception
            Dim message As String = ex.Message
        End Try
        Return New Byte() {}

    End Function

    ''' <summary>
    ''' FileStorageMode values of the header (0 = CSV, 1 = binary WelroVan format, as
    ''' Constants.FileStorageFormat). StorageMode and StorageModes name the 0 that the devices compare.
    ''' </summary>
    Public Enum FileStorageModeEnum
        CSV = 0
        Binary = 1
    End Enum
    Public Enum StorageMode
        FILE_STORAGE = 0
    End Enum
    Public Enum StorageModes
        HighThroughput = 0
    End Enum
    ''' <summary>
    ''' Holds lookup tables for decoding the packed channel fields. V_FULL_SCALE maps the 3-bit
    ''' MVFullScale index to a full-scale value, and MV_FULL_SCALE_KEY maps that value in
    ''' thousandths back to the index: 2048 gives 3, and 3 gives 2.048. GAIN and GAIN_KEY do the
    ''' same for the 4-bit GainIndex, with 50 giving 4 and 4 giving 50. Only the two sizes and the
    ''' annotation limit are Const. The rest are instance fields, so reading them needs a New
    ''' Constants.
    ''' </summary>
    Public Class Constants
        Public Enum FileStorageFormat
            csvFormat
            welrovanFormat
        End Enum
        ''' <summary>
        ''' These are the HeaderSize values the readers switch on. 1536 enables the 32-bit
        ''' trigger-count words at offset 1520, and 1156 narrows the channel count to 5 bits.
        ''' </summary>
        Public Const WHC_HEADER_SIZE As Integer = 1536
        Public Const WDH_HEADER_SIZE As Integer = 1156
        Public Const MAX_ANNOTATION_SIZE_PER_CHANNEL = 58
        Public CODASPAR_OFFSET As Integer = 5632
        Public COMMIT_HEADER_INDEX As Integer = 5000
        ''' <summary>
        ''' Keys 0-7 are all the values the 3-bit MVFullScale field can take. 32.768 is at key 7 in
        ''' both full-scale tables.
        ''' </summary>
        Public V_FULL_SCALE As New Dictionary(Of Integer, Double) From {{0, 5}, {1, 10}, {2, 2.5}, {3, 2.048}, {4, 1.28}, {5, 500}, {6, 1000}, {7, 32.768}}
        ''' <summary>
        ''' The NEW tables cover fewer indexes. V_FULL_SCALE_NEW has no keys 5 and 6, and GAIN_NEW
        ''' stops at 12, so looking up a missing key through the Dictionary indexer throws
        ''' KeyNotFoundException.
        ''' </summary>
        Public V_FULL_SCALE_NEW As New Dictionary(Of Integer, Double) From {{0, 5}, {1, 10}, {2, 20}, {3, 50}, {4, 100}, {7, 32.768}}
        Public MV_FULL_SCALE_KEY As New Dictionary(Of Integer, Byte) From {{5000, 0}, {10000, 1}, {2500, 2}, {2048, 3}, {1280, 4}, {500000, 5}, {1000000, 6}, {32768, 7}}
        Public MV_FULL_SCALE_KEY_NEW As New Dictionary(Of Integer, Byte) From {{5000, 0}, {10000, 1}, {20000, 2}, {50000, 3}, {100000, 4}, {32768, 7}}
        ''' <summary>
        ''' Keys 0-15 cover the 4-bit GainIndex. GAIN_KEY is its exact inverse: 1000 gives 7, and 7
        ''' gives 1000.
        ''' </summary>
        Public GAIN As New Dictionary(Of Integer, Double) From {{0, 1}, {1, 2}, {2, 5}, {3, 10}, {4, 50}, {5, 100}, {6, 500}, {7, 1000}, {8, 4}, {9, 8}, {10, 20}, {11, 200}, {12, 10000}, {13, 100000}, {14, 40}, {15, 80}}
        Public GAIN_KEY As New Dictionary(Of Integer, Byte) From {{1, 0}, {2, 1}, {5, 2}, {10, 3}, {50, 4}, {100, 5}, {500, 6}, {1000, 7}, {4, 8}, {8, 9}, {20, 10}, {200, 11}, {10000, 12}, {100000, 13}, {40, 14}, {80, 15}}
        ''' <summary>
        ''' GAIN_NEW and GAIN_KEY_NEW are inverse pairs over indexes 0-12: 400 gives 6, and 6 gives
        ''' 400.
        ''' </summary>
        Public GAIN_NEW As New Dictionary(Of Integer, Double) From {{0, 16}, {1, 32}, {2, 64}, {3, 128}, {4, 256}, {5, 512}, {6, 400}, {7, 800}, {8, 1024}, {9, 2048}, {10, 2000}, {11, 5000}, {12, 20000}}
        Public GAIN_KEY_NEW As New Dictionary(Of Integer, Byte) From {{16, 0}, {32, 1}, {64, 2}, {128, 3}, {256, 4}, {512, 5}, {400, 6}, {800, 7}, {1024, 8}, {2048, 9}, {2000, 10}, {5000, 11}, {20000, 12}}

        ''' <summary>
        ''' Keys 0-7 match the 3-bit TCType field of record byte 34.
        ''' </summary>
        Public SupportedThermocoupleTypes As New Dictionary(Of Integer, String) From {{0, "B type"}, {1, "E type"}, {2, "J type"}, {3, "K type"}, {4, "R type"}, {5, "S type"}, {6, "T type"}, {7, "N type"}}
        'Added this dictionary mapping hysteresisIndex to a linear value
        Public HYSTERESIS_VALUES As New Dictionary(Of Integer, Integer) From {{0, 0}, {1, 1}, {2, 2}, {3, 3}, {4, 4}, {5, 6}, {6, 9}, {7, 13}, {8, 19}, {9, 28}, {10, 40}, {11, 58}, {12, 84}, {13, 122}, {14, 176}, {15, 255}}
    End Class

    ''' <summary>
    ''' In-memory form of the header. Each property stands for one field or bit group of the byte
    ''' layout. The field initializers give a new object a 1536-byte header with the channel table
    ''' at offset 110 in 36-byte records, one channel, a 640 by 480 display and storage mode 1. The
    ''' readers return a fresh instance on failure, so callers see these defaults then. The XmlType
    ''' and XmlRoot attributes let XmlSerializer read and write the object, with its public members
    ''' as the XML content.
    ''' </summary>
    <XmlType(AnonymousType:=True), XmlRoot([Namespace]:="", IsNullable:=False)>
    Public Class WDHHeader
        Public channelCountField As Short = 1
        Private overSamplingFactorField As Short = 0
        ''' <summary>
        ''' 110 is the first offset after byte 109, the last fixed byte every writer fills before
        ''' the table.
        ''' </summary>
        Private channelTablePointerField As Byte = 110
        Private channelInfoSizeField As Byte = 36
        ''' <summary>
        ''' The default equals Constants.WHC_HEADER_SIZE, not WDH_HEADER_SIZE, so a default object
        ''' decodes with the 8-bit channel-count rule.
        ''' </summary>
        Private headerSizeField As UShort = 1536
        Private dataSizeField As UInteger = 0
        Private trailerSizeField As UInteger = 0
        Private userAnnotationSizeField As UShort = 0
        Private graphicsHeightField As UShort = 480
        Private graphicsWidthField As UShort = 640
        Private cursorPositionField As Short = 0
        Private maxOverlappingWaveformsField As Byte = 1
        Private maxHorizontalWindowsField As Byte = 1
        Private maxVertialWindowsField As Byte = 1
        Private reserved1Field As Byte = 0
        Private sampleIntervalField As Double = 0
        Private fileOpenTimeField As Integer = 0
        Private trailerOpenTimeField As Integer
        Private compressionField As Integer = 1
        Private dataIndexField As Integer = 0
        Private timeMarkerIndexField As Integer = 0
        Private pretriggerCountField As Short = 0
        Private postTriggerCountField As Short = 0
        ''' <summary>
        ''' -320 and 319 bound 640 positions, the same as the default graphics width.
        ''' </summary>
        Private leftLimitPositionField As Short = -320
        Private rightLimitPositionField As Short = 319
        Private playbackStateField As Byte = 0
        Private compressionModeField As Byte = 1
        Private circularRecordStateField As Integer = 0
        Private annotationStateField As Byte = 1
        Private annotationEnabledField As Byte = 1
        Private gridEnabledField As Byte = 1
        Private displayChannelIndexingField As Byte = 0
        Private scrollOrientationField As Byte = 0
        Private scrollDirectionField As Byte = 0
        Private fileDisplayStateField As Byte = 1
        Private paletteStateField As Byte = 0
        ''' <summary>
        ''' The default assigns each of the 32 windows its own index. 32 is the exact length the
        ''' writers copy to offsets 68-99 and the readers copy back into this array.
        ''' </summary>
        Private waveformAssignmentField As Byte() = New Byte() {0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 17, 18, 19, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29, 30, 31}
        Private fFTModeField As Byte = 0
        Private packedFlagField As Byte = 0
        Private f4KeyField As Byte = 0
        Private f3KeyField As Byte = 0
        Private physicalChannelIndexingField As Byte = 1
        Private freeRunFlagField As Byte = 1
        Private triggerChannelField As Byte = 0
        Private thermocoupleTypeField As Byte = 0
        Private hiResFlagField As Byte = 1
        Private fFTWindowTypeField As Byte = 0
        Private fFTTypeField As Byte = 0
        Private fFTFrequencyField As UShort = 0
        Private fFTMovingAverageFactorField As Byte = 0
        Private fFTMagnificationField As Byte = 0
        Private triggerSlopeField As Byte = 0
        Private displayModeField As Byte = 0
        Private eraseBarFlagField As Byte = 1
        Private triggerChannelSourceField As Byte = 0
        Private triggerLevelField As Short = 0
        Private triggerModeField As Byte = 0
        Private xYCursorField As Byte = 0
        Private xYStripesCountField As Byte = 0
        Private storageTriggerSlopeField As Byte = 0
        Private eventTriggerSlopeField As Byte = 0
        Private remoteStorageEnabledField As Byte = 0
        Private remoteEventsEnabledField As Byte = 0
        Private hysteresisIndexField As Byte = 0
        Private channelInfoField As List(Of ChannelInfo)
        Private userAnnotationField As String
        Private eventMarkersField As String
        ''' <summary>
        ''' 1 is FileStorageModeEnum.Binary. This byte is stored at HeaderSize - 2.
        ''' </summary>
        Private fileStorageModeField As Byte = 1

        ''' <summary>
        ''' Exposed as Integer over a Short field. The header word keeps only the low 12 or 8 bits,
        ''' depending on the writer and reader used.
        ''' </summary>
        Public Property ChannelCount() As Integer
            Get
                Return Me.channelCountField
            End Get
            Set(value As Integer)
                Me.channelCountField = value
            End Set
        End Property

        ''' <summary>
        ''' In the WDH layout, bits 8-11 travel in the top nibble of bytes 0-1 and bits 0-15 in
        ''' bytes 2-3.
        ''' </summary>
        Public Property OverSamplingFactor() As Integer
            Get
                Return Me.overSamplingFactorField
            End Get
            Set(value As Integer)
                Me.overSamplingFactorField = value
            End Set
        End Property

        ''' <summary>
        ''' A single byte, so the channel table must start within the first 256 bytes of the header.
        ''' </summary>
        Public Property ChannelTablePointer() As Byte
            Get
                Return Me.channelTablePointerField
            End Get
            Set(value As Byte)
                Me.channelTablePointerField = value
            End Set
        End Property

        ''' <summary>
        ''' The stride of the channel table: every writer and reader multiplies the channel index by
        ''' it. The record offsets used run up to 35, so it needs to be at least 36.
        ''' </summary>
        Public Property ChannelInfoSize() As Byte
            Get
                Return Me.channelInfoSizeField
            End Get
            Set(value As Byte)
                Me.channelInfoSizeField = value
            End Set
        End Property

        ''' <summary>
        ''' Sets where the storage byte sits (HeaderSize - 2), where the data block begins in a
        ''' file, and which channel-count mask the readers apply.
        ''' </summary>
        Public Property HeaderSize() As UShort
            Get
                Return Me.headerSizeField
            End Get
            Set(value As UShort)
                Me.headerSizeField = value
            End Set
        End Property

        ''' <summary>
        ''' Byte length of the data block between the header and the trailer in a file.
        ''' ReadHeaderBytes skips over it to reach the annotations.
        ''' </summary>
        Public Property DataSize() As UInteger
            Get
                Return Me.dataSizeField
            End Get
            Set(value As UInteger)
                Me.dataSizeField = value
            End Set
        End Property

        ''' <summary>
        ''' WDHHeaderToArray(WHCHeader) writes this many event-mark characters, one byte each.
        ''' </summary>
        Public Property TrailerSize() As UInteger
            Get
                Return Me.trailerSizeField
            End Get
            Set(value As UInteger)
                Me.trailerSizeField = value
            End Set
        End Property

        ''' <summary>
        ''' Byte length of the annotation block, stored in the 16-bit word at offset 16.
        ''' </summary>
        Public Property UserAnnotationSize() As UShort
            Get
                Return Me.userAnnotationSizeField
            End Get
            Set(value As UShort)
                Me.userAnnotationSizeField = value
            End Set
        End Property

        Public Property GraphicsHeight() As UShort
            Get
                Return Me.graphicsHeightField
            End Get
            Set(value As UShort)
                Me.graphicsHeightField = value
            End Set
        End Property

        Public Property GraphicsWidth() As UShort
            Get
                Return Me.graphicsWidthField
            End Get
            Set(value As UShort)
                Me.graphicsWidthField = value
            End Set
        End Property

        Public Property CursorPosition() As Short
            Get
                Return Me.cursorPositionField
            End Get
            Set(value As Short)
                Me.cursorPositionField = value
            End Set
        End Property

        Public Property MaxOverlappingWaveforms() As Byte
            Get
                Return Me.maxOverlappingWaveformsField
            End Get
            Set(value As Byte)
                Me.maxOverlappingWaveformsField = value
            End Set
        End Property

        Public Property MaxHorizontalWindows() As Byte
            Get
                Return Me.maxHorizontalWindowsField
            End Get
            Set(value As Byte)
                Me.maxHorizontalWindowsField = value
            End Set
        End Property

        Public Property MaxVertialWindows() As Byte
            Get
                Return Me.maxVertialWindowsField
            End Get
            Set(value As Byte)
                Me.maxVertialWindowsField = value
            End Set
        End Property

        Public Property Reserved1() As Byte
            Get
                Return Me.reserved1Field
            End Get
            Set(value As Byte)
                Me.reserved1Field = value
            End Set
        End Property

        Public Property SampleInterval() As Double
            Get
                Return Me.sampleIntervalField
            End Get
            Set(value As Double)
                Me.sampleIntervalField = value
            End Set
        End Property

        Public Property FileOpenTime() As Integer
            Get
                Return Me.fileOpenTimeField
            End Get
            Set(value As Integer)
                Me.fileOpenTimeField = value
            End Set
        End Property

        ''' <summary>
        ''' The WDH writer and reader store this at offsets 40-43.
        ''' </summary>
        Public Property TrailerOpenTime() As Integer
            Get
                Return Me.trailerOpenTimeField
            End Get
            Set(value As Integer)
                Me.trailerOpenTimeField = value
            End Set
        End Property

        Public Property Compression() As Integer
            Get
                Return Me.compressionField
            End Get
            Set(value As Integer)
                Me.compressionField = value
            End Set
        End Property

        Public Property DataIndex() As Integer
            Get
                Return Me.dataIndexField
            End Get
            Set(value As Integer)
                Me.dataIndexField = value
            End Set
        End Property

        Public Property TimeMarkerIndex() As Integer
            Get
                Return Me.timeMarkerIndexField
            End Get
            Set(value As Integer)
                Me.timeMarkerIndexField = value
            End Set
        End Property

        ''' <summary>
        ''' In the WDH layout this is a 16-bit value at offsets 56-57.
        ''' </summary>
        Public Property PretriggerCount() As Short
            Get
                Return Me.pretriggerCountField
            End Get
            Set(value As Short)
                Me.pretriggerCountField = value
            End Set
        End Property

        Public Property PostTriggerCount() As Short
            Get
                Return Me.postTriggerCountField
            End Get
            Set(value As Short)
                Me.postTriggerCountField = value
            End Set
        End Property

        Public Property LeftLimitPosition() As Short
            Get
                Return Me.leftLimitPositionField
            End Get
            Set(value As Short)
                Me.leftLimitPositionField = value
            End Set
        End Property

        Public Property RightLimitPosition() As Short
            Get
                Return Me.rightLimitPositionField
            End Get
            Set(value As Short)
                Me.rightLimitPositionField = value
            End Set
        End Property

        Public Property PlaybackState() As Byte
            Get
                Return Me.playbackStateField
            End Get
            Set(value As Byte)
                Me.playbackStateField = value
            End Set
        End Property

        ''' <summary>
        ''' Packed into bits 7-6 of byte 65, so only values 0-3 fit.
        ''' </summary>
        Public Property CircularRecordState() As Integer
            Get
                Return Me.circularRecordStateField
            End Get
            Set(value As Integer)
                Me.circularRecordStateField = value
            End Set
        End Property

        ''' <summary>
        ''' Packed into bits 5-4 of byte 65, so values 0-3 fit.
        ''' </summary>
        Public Property CompressionMode() As Byte
            Get
                Return Me.compressionModeField
            End Get
            Set(value As Byte)
                Me.compressionModeField = value
            End Set
        End Property

        ''' <summary>
        ''' Packed into bits 3-2 of byte 65, so values 0-3 fit.
        ''' </summary>
        Public Property AnnotationState() As Byte
            Get
                Return Me.annotationStateField
            End Get
            Set(value As Byte)
                Me.annotationStateField = value
            End Set
        End Property

        Public Property AnnotationEnabled() As Byte
            Get
                Return Me.annotationEnabledField
            End Get
            Set(value As Byte)
                Me.annotationEnabledField = value
            End Set
        End Property

        Public Property GridEnabled() As Byte
            Get
                Return Me.gridEnabledField
            End Get
            Set(value As Byte)
                Me.gridEnabledField = value
            End Set
        End Property

        ''' <summary>
        ''' Copied whole to and from byte 66.
        ''' </summary>
        Public Property DisplayChannelIndexing() As Byte
            Get
                Return Me.displayChannelIndexingField
            End Get
            Set(value As Byte)
                Me.displayChannelIndexingField = value
            End Set
        End Property

        Public Property ScrollOrientation() As Byte
            Get
                Return Me.scrollOrientationField
            End Get
            Set(value As Byte)
                Me.scrollOrientationField = value
            End Set
        End Property

        Public Property ScrollDirection() As Byte
            Get
                Return Me.scrollDirectionField
            End Get
            Set(value As Byte)
                Me.scrollDirectionField = value
            End Set
        End Property

        Public Property FileDisplayState() As Byte
            Get
                Return Me.fileDisplayStateField
            End Get
            Set(value As Byte)
                Me.fileDisplayStateField = value
            End Set
        End Property

        Public Property PaletteState() As Byte
            Get
                Return Me.paletteStateField
            End Get
            Set(value As Byte)
                Me.paletteStateField = value
            End Set
        End Property

        <XmlArray(), XmlArrayItem("Window", IsNullable:=False)>
        Public Property WaveformAssignment() As Byte()
            Get
                Return Me.waveformAssignmentField
            End Get
            Set(value As Byte())
                Me.waveformAssignmentField = value
            End Set
        End Property

        Public Property FFTMode() As Byte
            Get
                Return Me.fFTModeField
            End Get
            Set(value As Byte)
                Me.fFTModeField = value
            End Set
        End Property

        Public Property PackedFlag() As Byte
            Get
                Return Me.packedFlagField
            End Get
            Set(value As Byte)
                Me.packedFlagField = value
            End Set
        End Property

        Public Property F4Key() As Byte
            Get
                Return Me.f4KeyField
            End Get
            Set(value As Byte)
                Me.f4KeyField = value
            End Set
        End Property

        Public Property F3Key() As Byte
            Get
                Return Me.f3KeyField
            End Get
            Set(value As Byte)
                Me.f3KeyField = value
            End Set
        End Property

        Public Property PhysicalChannelIndexing() As Byte
            Get
                Return Me.physicalChannelIndexingField
            End Get
            Set(value As Byte)
                Me.physicalChannelIndexingField = value
            End Set
        End Property

        Public Property FreeRunFlag() As Byte
            Get
                Return Me.freeRunFlagField
            End Get
            Set(value As Byte)
                Me.freeRunFlagField = value
            End Set
        End Property

        Public Property TriggerChannel() As Byte
            Get
                Return Me.triggerChannelField
            End Get
            Set(value As Byte)
                Me.triggerChannelField = value
            End Set
        End Property

        Public Property ThermocoupleType() As Byte
            Get
                Return Me.thermocoupleTypeField
            End Get
            Set(value As Byte)
                Me.thermocoupleTypeField = value
            End Set
        End Property

        Public Property HiResFlag() As Byte
            Get
                Return Me.hiResFlagField
            End Get
            Set(value As Byte)
                Me.hiResFlagField = value
            End Set
        End Property

        ''' <summary>
        ''' Bits 15-14 of the FFT word, so values 0-3 fit.
        ''' </summary>
        Public Property FFTWindowType() As Byte
            Get
                Return Me.fFTWindowTypeField
            End Get
            Set(value As Byte)
                Me.fFTWindowTypeField = value
            End Set
        End Property

        Public Property FFTType() As Byte
            Get
                Return Me.fFTTypeField
            End Get
            Set(value As Byte)
                Me.fFTTypeField = value
            End Set
        End Property

        ''' <summary>
        ''' Bits 12-0 of the FFT word, so values 0-8191 survive a write and read.
        ''' </summary>
        Public Property FFTFrequency() As UShort
            Get
                Return Me.fFTFrequencyField
            End Get
            Set(value As UShort)
                Me.fFTFrequencyField = value
            End Set
        End Property

        Public Property FFTMovingAverageFactor() As Byte
            Get
                Return Me.fFTMovingAverageFactorField
            End Get
            Set(value As Byte)
                Me.fFTMovingAverageFactorField = value
            End Set
        End Property

        Public Property FFTMagnification() As Byte
            Get
                Return Me.fFTMagnificationField
            End Get
            Set(value As Byte)
                Me.fFTMagnificationField = value
            End Set
        End Property

        Public Property TriggerSlope() As Byte
            Get
                Return Me.triggerSlopeField
            End Get
            Set(value As Byte)
                Me.triggerSlopeField = value
            End Set
        End Property

        Public Property DisplayMode() As Byte
            Get
                Return Me.displayModeField
            End Get
            Set(value As Byte)
                Me.displayModeField = value
            End Set
        End Property

        Public Property EraseBarFlag() As Byte
            Get
                Return Me.eraseBarFlagField
            End Get
            Set(value As Byte)
                Me.eraseBarFlagField = value
            End Set
        End Property

        Public Property TriggerChannelSource() As Byte
            Get
                Return Me.triggerChannelSourceField
            End Get
            Set(value As Byte)
                Me.triggerChannelSourceField = value
            End Set
        End Property

        ''' <summary>
        ''' The readers keep only bits 15-2 of the level, because bit 0 of the same word carries the
        ''' mode.
        ''' </summary>
        <XmlElement("TriggerLevel")>
        Public Property TriggerLevel() As Short
            Get
                Return Me.triggerLevelField
            End Get
            Set(value As Short)
                Me.triggerLevelField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlElement names the XML element TriggerMode even though the property name is lower
        ''' case. Only bit 0 is stored in the header.
        ''' </summary>
        <XmlElement("TriggerMode")>
        Public Property triggerMode() As Byte
            Get
                Return Me.triggerModeField
            End Get
            Set(value As Byte)
                Me.triggerModeField = value
            End Set
        End Property

        Public Property XYCursor() As Byte
            Get
                Return Me.xYCursorField
            End Get
            Set(value As Byte)
                Me.xYCursorField = value
            End Set
        End Property

        ''' <summary>
        ''' The readers keep bits 4-0, so only counts 0-31 survive a write and read.
        ''' </summary>
        Public Property XYStripesCount() As Byte
            Get
                Return Me.xYStripesCountField
            End Get
            Set(value As Byte)
                Me.xYStripesCountField = value
            End Set
        End Property

        Public Property StorageTriggerSlope() As Byte
            Get
                Return Me.storageTriggerSlopeField
            End Get
            Set(value As Byte)
                Me.storageTriggerSlopeField = value
            End Set
        End Property

        Public Property EventTriggerSlope() As Byte
            Get
                Return Me.eventTriggerSlopeField
            End Get
            Set(value As Byte)
                Me.eventTriggerSlopeField = value
            End Set
        End Property

        Public Property RemoteStorageEnabled() As Byte
            Get
                Return Me.remoteStorageEnabledField
            End Get
            Set(value As Byte)
                Me.remoteStorageEnabledField = value
            End Set
        End Property

        Public Property RemoteEventsEnabled() As Byte
            Get
                Return Me.remoteEventsEnabledField
            End Get
            Set(value As Byte)
                Me.remoteEventsEnabledField = value
            End Set
        End Property

        ''' <summary>
        ''' The low nibble of byte 109, 0-15, used as a key into Constants.HYSTERESIS_VALUES. For
        ''' example, index 10 maps to 40.
        ''' </summary>
        Public Property HysteresisIndex() As Byte
            Get
                Return Me.hysteresisIndexField
            End Get
            Set(value As Byte)
                Me.hysteresisIndexField = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing on a new object until a reader assigns a list. The writers index it up to
        ''' ChannelCount - 1, so it must hold at least ChannelCount entries before writing.
        ''' </summary>
        <XmlElement("ChannelInfo")>
        Public Property ChannelInfo() As List(Of ChannelInfo)
            Get
                Return Me.channelInfoField
            End Get
            Set(value As List(Of ChannelInfo))
                Me.channelInfoField = value
            End Set
        End Property

        Public Property UserAnnotation() As String
            Get
                Return Me.userAnnotationField
            End Get
            Set(value As String)
                Me.userAnnotationField = value
            End Set
        End Property

        ''' <summary>
        ''' When WDHHeaderToArray(WHCHeader) writes the trailer, this holds one character per
        ''' trailer byte. If it is Nothing there, it is replaced with NULs.
        ''' </summary>
        Public Property EventMarks() As String
            Get
                Return Me.eventMarkersField
            End Get
            Set(value As String)
                Me.eventMarkersField = value
            End Set
        End Property

        ''' <summary>
        ''' Read from and written to the byte at HeaderSize - 2; the 0x80 byte after it is not kept
        ''' here.
        ''' </summary>
        Public Property FileStorageMode() As Byte
            Get
                Return Me.fileStorageModeField
            End Get
            Set(value As Byte)
                Me.fileStorageModeField = value
            End Set
        End Property
    End Class

End Module
