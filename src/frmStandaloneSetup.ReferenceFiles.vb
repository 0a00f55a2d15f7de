' Loads and saves device configurations as XML files, and loads the form from the header of a
' binary data file. Opening builds a start folder from the connected device's model and serial
' number, lets the user pick a file, and reads it twice: once into a temporary header to check the
' model, then into the shared myHeader. It then stamps the connected device's identity onto
' myHeader and hands it to UpdateForm. Saving copies form choices into myHeader and myByteArray,
' checks the sample interval against currentDevice, sends record settings to the device, calls
' PrepareHeader and serializes myHeader. Failures are written through SaveToLogFile into
' logFileName, and most also show a message box.
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero.Channels
Imports System.IO
Imports Microsoft.Win32

Partial Public Class frmStandaloneSetup
    Inherits System.Windows.Forms.Form

    'The Pribero.devices.IDevice that is used in the class

#Region "Form subroutines"

    ''' <summary>
    ''' One handler serves all eight digital buttons, and each button's Tag holds its index. The
    ''' channel number searched for is the Tag plus 8, so Tag "3" selects channel 11.
    ''' </summary>
    Private Sub btnConfigDigital_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfigDigital5.Click, btnConfigDigital7.Click, btnConfigDigital6.Click, btnConfigDigital4.Click, btnConfigDigital3.Click, btnConfigDigital2.Click, btnConfigDigital1.Click, btnConfigDigital0.Click
        Try
            Dim iItem As IChannel

            For Each iItem In currentDevice.Channels
                If iItem.Number = (Val(DirectCast(sender, Button).Tag) + 8) Then Exit For
            Next

            ' The type checks run frequency, then counter, then digital, so a channel that matches
            ' more than one interface takes the first. When the list is empty, iItem stays
            ' Nothing, TypeOf is False for every case, and the handler exits.
            Dim DigitalProductType As Integer 'the product type for the digital  channel 0=Frequency, 1=counter, 2=digital

            If TypeOf iItem Is IFrequency Then 'Is it Freq
                DigitalProductType = 0
            ElseIf TypeOf iItem Is ICounter Then 'Is it Counter
                DigitalProductType = 1
            ElseIf TypeOf iItem Is IDigital Then 'Is it Digital
                DigitalProductType = 2
            Else
                Exit Sub
            End If

        Catch ex As Exception
            ' Builds the log entry from the failing method's name, the message and the stack
            ' trace, each on its own line. The same format is used in every handler in this file.
            logText = "Error in " & ex.TargetSite.Name + ControlChars.NewLine & ex.Message + ControlChars.NewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub OpenReferenceFileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenReferenceFileToolStripMenuItem.Click
        Dim myError As String = ""
        Dim RetVal As Integer
        Dim productName As String
        Try
            Dim tempHeader As New WHCHeader()
            ' Uses the root element "Device", the same root the save handler writes. Files saved
            ' with any other root fail to deserialize and land in the error path below.
            Dim formatter As New System.Xml.Serialization.XmlSerializer(GetType(WHCHeader), New System.Xml.Serialization.XmlRootAttribute("Device"))
            Dim safeSettings As New System.Xml.XmlReaderSettings()
            ' With DTDs prohibited and no resolver, a file that declares a DTD raises an error,
            ' and no external resources are fetched while reading.
            safeSettings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
            safeSettings.XmlResolver = Nothing
            Dim DefaultPath As IO.DirectoryInfo
            Dim sPath As String
            Dim sFilePath As String
            Dim modelString As String
            Dim tempString As String

            ' Configuration folders sit beside the application folder, not inside it. For an
            ' application in \Base\App, sPath becomes \Base.
            DefaultPath = (Directory.GetParent(My.Application.Info.DirectoryPath))
            sPath = DefaultPath.FullName
            ' The model number chooses the product subfolder. Several models share a folder, such
            ' as "4x08" or "4x08E", and DI-2160 uses "2108".
            modelString = currentDevice.ModelNumber

            'figure out the correct folder for activex commands
            Select Case modelString
                Case "DI-245"
                    productName = "newsk710\drivers"
                Case "DI-1100"
                    productName = "1100"
                Case "DI-1110"
                    productName = "1110"
                Case "DI-1120"
                    productName = "1120"
                Case "DI-2008"
                    productName = "2008"
                Case "DI-2104"
                    productName = "2104"
                Case "DI-2108"
                    productName = "2108"
                Case "DI-2160"
                    productName = "2108"
                Case "DI-2108P"
                    productName = "2108P"
                Case "DI-4008"
                    productName = "4x08"
                Case "DI-4108"
                    productName = "4x08"
                Case "DI-1210"
                    productName = "1210"
                Case "DI-5108"
                    productName = "4x08"
                Case "DI-4208"
                    productName = "4x08"
                Case "DI-4710"
                    productName = "4710"
                Case "DI-4718"
                    productName = "4x08"
                Case "DI-4730"
                    productName = "4x08"
                Case "DI-1100E"
                    productName = "1100E"
                Case "DI-1110E"
                    productName = "1110E"
                Case "DI-1120E"
                    productName = "1120E"
                Case "DI-2008E"
                    productName = "2008E"
                Case "DI-2108E"
                    productName = "2108E"
                Case "DI-2108PE"
                    productName = "2108PE"
                Case "DI-4008E"
                    productName = "4x08E"
                Case "DI-4108E"
                    productName = "4x08E"
                Case "DI-1210E"
                    productName = "1210E"
                Case "DI-5108E"
                    productName = "4x08E"
                Case "DI-4208E"
                    productName = "4x08E"
                Case "DI-4710E"
                    productName = "4x08E"
                Case "DI-4718E"
                    productName = "4x08E"
                Case "DI-4730E"
                    productName = "4x08E"
                Case Else
                    tempString = modelString
                    ' InStr is 1-based, so the dash's position is also the 0-based index just past
                    ' it. For "DI-9999", InStr gives 3 and Substring(3) gives "9999". With no
                    ' dash, InStr returns 0 and the whole model string is used.
                    productName = tempString.Substring(InStr(1, tempString, "-"))
            End Select

            ' The start folder is sPath\productName\first serial number, for example
            ' \Base\2108\<serial>. The same layout is rebuilt when saving, so saved files open
            ' from where they were written.
            sFilePath = sPath & "\" & productName & "\" & currentDevice.SerialNumber(0)
            OpenFileDialog1.InitialDirectory = sFilePath
            OpenFileDialog1.FileName = ""
            OpenFileDialog1.Filter = "Configuration files|  *.xml"

            If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                sFilePath = OpenFileDialog1.FileName

            Else
                Exit Sub
            End If


            Try
                ' This first read only gets the stored model number for the comparison below.
                ' myHeader is not touched until the user has accepted the file.
                Using stream As FileStream = New FileStream(sFilePath, FileMode.Open)
                    Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(stream, safeSettings)
                        tempHeader = formatter.Deserialize(reader)
                    End Using
                    stream.Close()
                End Using

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name + ControlChars.NewLine & ex.Message + ControlChars.NewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                MsgBox("An error occured while trying to open the configuration file.  Please verify it is a valid configuration file for your device.")
                Exit Sub
            End Try

            ' The comparison is exact and case-sensitive. Any difference asks the user, and
            ' answering No leaves myHeader as it was.
            If tempHeader.ModelNumber = modelString Then ' header matches current device

            Else
                Dim response As MsgBoxResult = MsgBox("This file was saved for model# " + tempHeader.ModelNumber + ".  It may not be compatible with your current devce.  Would you like to continue? ", MsgBoxStyle.YesNo)
                If response = MsgBoxResult.No Then
                    Exit Sub
                End If
            End If

            Try
                ' The second read assigns myHeader only if Deserialize returns. A read that throws
                ' leaves the previous header in place before the handler exits.
                Using stream As FileStream = New FileStream(sFilePath, FileMode.Open)
                    Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(stream, safeSettings)
                        myHeader = formatter.Deserialize(reader)
                    End Using
                    stream.Close()
                End Using

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name + ControlChars.NewLine & ex.Message + ControlChars.NewLine & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                MsgBox("An error occured while trying to open the configuration file.  Please verify it is a valid configuration file for your device.")
                Exit Sub
            End Try

            ' The file's identity fields are overwritten so the loaded settings describe the
            ' connected device, not the device that saved them.
            myHeader.ModelNumber = currentDevice.ModelNumber
            myHeader.SerialNumber = currentDevice.SerialNumber(0)
            myHeader.HardwareRevision = currentDevice.HardwareRev
            ' UpdateForm moves the header's settings into the form controls.
            UpdateForm(myHeader)


        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name + ControlChars.NewLine & ex.Message + ControlChars.NewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            MsgBox("An error occured while trying to update the form using the configuration file.")
        End Try
    End Sub

    Private Sub SaveReferenceToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveReferenceToolStripMenuItem.Click
        Dim myError As String = ""
        Dim RetVal As Integer
        Dim productName As String
        Dim DescentID As String = ""
        Dim tempString As String = ""
        Dim bytesPerScan As Integer
        Dim headerSize As Integer
        Dim iPortIndex As Integer = 0
        Dim dblSampleInterval As Double
        Dim scanRate As Double
        Dim duration As Double
        Dim message As String
        ' Used as the default extension, so the suggested name ends in ".XML".
        Dim filename As String = "XML"
        Dim oSelectedSampleRate As Object

        Try
            Dim tempHeader As New WHCHeader()
            Dim DefaultPath As IO.DirectoryInfo
            Dim sPath As String
            Dim sFilePath As String
            Dim modelString As String

            DefaultPath = (Directory.GetParent(My.Application.Info.DirectoryPath))
            sPath = DefaultPath.FullName
            modelString = currentDevice.ModelNumber

            'figure out the correct folder for activex commands
            Select Case modelString
                Case "DI-245"
                    productName = "newsk710\drivers"
                Case "DI-1100"
                    productName = "1100"
                Case "DI-1110"
                    productName = "1110"
                Case "DI-1120"
                    productName = "1120"
                Case "DI-2008"
                    productName = "2008"
                Case "DI-2104"
                    productName = "2104"
                Case "DI-2108"
                    productName = "2108"
                Case "DI-2160"
                    productName = "2108"
                Case "DI-2108P"
                    productName = "2108P"
                Case "DI-4008"
                    productName = "4x08"
                Case "DI-4108"
                    productName = "4x08"
                Case "DI-1210"
                    productName = "1210"
                Case "DI-5108"
                    productName = "4x08"
                Case "DI-4208"
                    productName = "4x08"
                Case "DI-4710"
                    productName = "4710"
                Case "DI-4718"
                    productName = "4x08"
                Case "DI-4730"
                    productName = "4x08"
                Case "DI-1100E"
                    productName = "1100E"
                Case "DI-1110E"
                    productName = "1110E"
                Case "DI-1120E"
                    productName = "1120E"
                Case "DI-2008E"
                    productName = "2008E"
                Case "DI-2108E"
                    productName = "2108E"
                Case "DI-2108PE"
                    productName = "2108PE"
                Case "DI-4008E"
                    productName = "4x08E"
                Case "DI-4108E"
                    productName = "4x08E"
                Case "DI-1210E"
                    productName = "1210E"
                Case "DI-5108E"
                    productName = "4x08E"
                Case "DI-4208E"
                    productName = "4x08E"
                Case "DI-4710E"
                    productName = "4x08E"
                Case "DI-4718E"
                    productName = "4x08E"
                Case "DI-4730E"
                    productName = "4x08E"
                Case Else
                    tempString = modelString
                    productName = tempString.Substring(InStr(1, tempString, "-"))
            End Select


            'set the file output mode
            If rbCSVformat.Checked = True Then
                ' Storage mode 0 means CSV. Any other choice stores 1.
                myHeader.FileStorageMode = 0
            Else
                myHeader.FileStorageMode = 1
            End If

            'set the record mode
            If rbNonTriggerMode.Checked = True Then
                ' Non-trigger records use a header of &H484 (1156) bytes. Trigger records use
                ' &H600 (1536).
                headerSize = &H484
                myHeader.CircularRecordState = 0

            Else
                headerSize = &H600 'trigger records use larger header
                myHeader.CircularRecordState = 1
            End If
            ' The header size is stored in myHeader and also written into myByteArray bytes 6 and
            ' 7, low byte first. &H484 becomes byte 6 = &H84 and byte 7 = &H04.
            myHeader.HeaderSize = CUShort(headerSize And &HFFFF)
            myByteArray(6) = CByte(headerSize And &HFF)
            myByteArray(7) = CByte((headerSize And &HFF00) >> 8)

            'get the sample rate
            dblSampleInterval = Math.Round(Val(txtSampleRate.Text) * 10 ^ (cmbIntervalUnits.SelectedIndex * -3), 9)

            ' The interval must lie in the device's range before it is applied. The value read
            ' back from the device then replaces the typed one. An invalid value stops the save
            ' before any command is sent.
            If currentDevice.SampleIntervalRange.ContainsValue(dblSampleInterval) = True Then
                currentDevice.SetSampleInterval(dblSampleInterval)
                dblSampleInterval = currentDevice.GetSampleInterval()
            Else
                MsgBox("Invalid sample rate")
                Exit Sub
            End If

            'set power up record
            If bRecordOnPowerUp Then
                ' The power-up record flag is sent to the device before the header is prepared.
                ' The echoed reply kept in tempString is overwritten by the next command.
                tempString = currentDevice.SendCommandWithEcho("ud_pwronrecord 1", 1, 100)
            Else
                tempString = currentDevice.SendCommandWithEcho("ud_pwronrecord 0", 1, 100)
            End If

            'set timed storage
            If chkTimedStorage.Checked Then
                tempString = currentDevice.SendCommandWithEcho("ud_dtr 1", 0, 100)
            Else
                tempString = currentDevice.SendCommandWithEcho("ud_dtr 0", 1, 100)
            End If

            ' PrepareHeader runs only after the header size, storage mode, record mode and device
            ' commands above are set.
            RetVal = PrepareHeader()

            If RetVal = 0 Then 'Was the new header successfully created?

                ' Gets the seconds elapsed since 1 January 1970 UTC. CInt rounds them to a whole
                ' number, which is then written in hexadecimal, so 1,700,000,000 seconds becomes
                ' "6553F100".
                Dim tempspan As System.TimeSpan = DateTime.UtcNow - DateTime.Parse("1 / 1 / 1970")

                tempString = currentDevice.SerialNumber(0) & "_" & CInt(tempspan.TotalSeconds).ToString("X")

                sFilePath = sPath & "\" & productName & "\" & currentDevice.SerialNumber(0)

                SaveFileDialog1.InitialDirectory = sFilePath
                ' The suggested name is <serial>_<hex seconds>.XML, which gives each save a
                ' different default name.
                SaveFileDialog1.FileName = tempString & "." & filename
                SaveFileDialog1.Filter = "Configuration files| *.xml"

                If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    sFilePath = SaveFileDialog1.FileName

                    Dim formatter As New System.Xml.Serialization.XmlSerializer(GetType(WHCHeader), New System.Xml.Serialization.XmlRootAttribute("Device"))
                    ' FileMode.Create replaces any existing file with the same name.
                    Using stream As FileStream = File.Open(sFilePath, FileMode.Create, FileAccess.Write)
                        formatter.Serialize(stream, myHeader)

                    End Using

                End If
            Else
                ' Reached when PrepareHeader returns anything other than 0. Nothing is written in
                ' that case.
                MsgBox("An error occurred while preparing the configuration file ")
            End If


        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name + ControlChars.NewLine & ex.Message + ControlChars.NewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            MsgBox("An error occurred while saving the configuration file ")
        End Try
    End Sub

    ''' <summary>
    ''' Loads settings from a binary data file's header rather than from XML. It returns 0 after
    ''' UpdateForm succeeds, or -1 after logging any exception.
    ''' </summary>
    Private Function OpenReferenceFile(ByVal FileToOpen As String, ByVal currentDevice As Pribero.Devices.IDevice) As Integer

        Try
            Dim fileNumBytes As Integer = 0
            Dim ccodasparOffset As Integer = 0
            Dim bytearray(1536) As Byte

            'read the first X bytes of the file - enough to load the header.
            If FileToOpen.Contains("codaspar.bin") Then

                ' Paths containing "codaspar.bin" are read starting at
                ' myConstants.CODASPAR_OFFSET. All other files are read from offset 0.
                ccodasparOffset = myConstants.CODASPAR_OFFSET

            End If

            ' Both Header helpers receive the same file and offset, so the header length and the
            ' parsed header come from the same place.
            fileNumBytes = Header.GetWDHHeaderLength(FileToOpen, ccodasparOffset)
            'Now fileNumBytes has the header length.  Next we need to get that entire header into memory
            Dim mySubHeader As WHCHeader = Header.GetWHCHeader(FileToOpen, ccodasparOffset)


            Dim tempval As Integer = mySubHeader.ChannelCount 'Do not remove this line.  Important for debugging
            ' The parsed header goes straight to UpdateForm without being stored in myHeader, so a
            ' later save uses the form's values as PrepareHeader gathers them.
            UpdateForm(mySubHeader)
            Return 0
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name + ControlChars.NewLine & ex.Message + ControlChars.NewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1
        End Try

    End Function

#End Region

End Class
