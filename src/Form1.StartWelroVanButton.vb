' Starts WelroVan for the devices checked in ListView1, handling a synced ChannelStretch group
' first and then each remaining checked device. For each device or group it picks a free DLL name
' with GetAvaiableDllname, prepares a codaspar folder, builds a command line and calls
' StartWelroVan. The list DllsUsed carries the DLL names claimed during one click so later devices
' do not pick them again. Timer1 is stopped for the whole run and started again at the end unless
' bDiscoverDevicesButton is set, and every step is logged through SaveToLogFile.
Imports System.IO
Imports Microsoft.Win32
Imports System.Management
Imports System.ServiceProcess
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The button stays disabled while the handler runs and is enabled again on every return path
    ''' inside the handler, so a second click cannot start an overlapping run.
    ''' </summary>
    Private Sub btnStartWelroVan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartWelroVan.Click
        Dim Model As String = ""
        Dim sDllName As String = ""
        Dim ret As Integer
        Dim SerialNumber As String = ""
        Dim commandLine As String = ""
        Dim parameters As String = ""

        Dim DllsUsed As New List(Of String)()

        Dim CodasFolderName As String = ""
        Dim strSerialNumber As String = ""

        Dim groupedList As New List(Of ListViewItem)
        Dim sortedList As New List(Of ListViewItem)
        Dim SyncGroupFolder As String
        Dim myItems As ListViewItem
        Dim ListViewOfGroup As New ListViewGroup
        Dim SNsList As New List(Of ListViewItem)
        Dim fs As FileStream
        Dim b(1) As Byte
        Dim dllNumber As Integer
        Dim byteRead As Integer

        btnStartWelroVan.Enabled = False
        logText = "Start Welrovan"
        SaveToLogFile(logFileName, logText)

        Try
            ' Timer1 is stopped so its tick cannot change ListView1 while devices are being
            ' started; it is started again at the end.
            Timer1.Stop()
            ' Both branches leave inTimer at 0.
            If inTimer = 1 Then
                inTimer = 0
            Else
                inTimer = 0
            End If
            ' With nothing checked, the first device is checked so a single listed device can be
            ' started without ticking it.
            If ListView1.CheckedItems.Count = 0 Then
                If ListView1.Items.Count > 0 Then
                    ListView1.Items(0).Checked = True
                End If
            End If

            ' Update and DoEvents repaint the list so the new check mark shows before the long
            ' work below.
            ListView1.Update()
            Application.DoEvents()

            ' First pass: only the ChannelStretch group is handled, and only when bStartSynced is
            ' set; its checked devices are started together as one sync group.
            For Each ListViewOfGroup In ListView1.Groups
                logText = ListViewOfGroup.Header
                SaveToLogFile(logFileName, logText)

                If ListViewOfGroup.Header = CHANNELSTRETCH_LIST_GROUP_HEADER And bStartSynced Then
                    For i = 0 To ListView1.CheckedItems.Count - 1
                        If ListView1.CheckedItems(i).Group.Name = ListViewOfGroup.Name Then
                            groupedList.Add(ListView1.CheckedItems(i))
                        End If
                    Next
                    logText = "sort devices"
                    SaveToLogFile(logFileName, logText)
                    ' Sorting is by the text of column 1, so it is string order: "10" comes before
                    ' "9".
                    For Each i In From myitem As ListViewItem In groupedList Order By myitem.SubItems(1).Text
                        sortedList.Add(i)
                    Next

                    logText = "create folder name"
                    SaveToLogFile(logFileName, logText)
                    If sortedList.Count > 0 Then

                        ' -2 from CreateSyncGroupFolderName means the selected devices cannot be
                        ' synced, so the whole click is abandoned.
                        ret = CreateSyncGroupFolderName(sortedList, SyncGroupFolder)
                        If ret = -2 Then
                            MsgBox("Selected devices are not compatible for sync operation")
                            btnStartWelroVan.Enabled = True
                            Exit Sub
                        End If
                        SerialNumber = ""
                        ret = CreateListOfSerialNumbers(sortedList, SerialNumber)
                        ' Looks up the checked item whose key equals the first sorted device's
                        ' column 1 text and takes its column 0 text as the model for the whole
                        ' group.
                        Model = ListView1.CheckedItems.Item(sortedList(0).SubItems(1).Text).SubItems(0).Text

                        ' An empty folder name or a negative result from building the
                        ' serial-number list stops the click.
                        If SyncGroupFolder = "" Or ret < 0 Then
                            btnStartWelroVan.Enabled = True
                            Exit Sub
                        End If

                        logText = "GetAvaiableDllname:  Model: " & Model & "  Dll Name: " & sDllName
                        SaveToLogFile(logFileName, logText)
                        '1) get avaiable dllname
                        ret = GetAvaiableDllname(Model, sDllName, DllsUsed)


                        logText = "Dll name: " & sDllName
                        SaveToLogFile(logFileName, logText)

                        ' 0 means a free DLL was found; the name is added to DllsUsed at once so
                        ' the second pass cannot pick it again.
                        If ret = 0 Then
                            DllsUsed.Add(sDllName)
                            '2) copy codaspar to folder
                            '3) CreateCommandLine
                            If Model = "DI-245" Then
                                CodasFolderName = CopyCodasparToFolder(SyncGroupFolder)
                            ElseIf Model = "DI-188" Then
                                ' The two characters after "DI1" give the number, for example
                                ' "DI105NT.DLL" gives "05", which Val turns into 5.
                                ret = Val(sDllName.Substring(3, 2))
                                CodasFolderName = CopyCodasparToFolderOld(Model, SyncGroupFolder, ret)
                            Else
                                CodasFolderName = CopyCodasparToFolderOld(Model, SyncGroupFolder)
                            End If
                            logText = "create command line:  Serial: " & SerialNumber & "  Dll: " & sDllName & _
                            "   command line: " & commandLine & "   parameters: " & parameters
                            SaveToLogFile(logFileName, logText)
                            ' In this group pass DI-188 uses the newer CreateCommandLine together
                            ' with DI-245; in the per-device pass below DI-188 uses
                            ' CreateCommandLineOld.
                            If (Model = "DI-245") Or (Model = "DI-188") Then
                                ret = CreateCommandLine(SerialNumber, sDllName, commandLine, parameters)
                            Else
                                ret = CreateCommandLineOld(Model, SerialNumber, sDllName, commandLine, parameters)
                            End If

                            logText = "Command line: " & commandLine & "   parameters: " & parameters
                            SaveToLogFile(logFileName, logText)
                            ret = StartWelroVan(commandLine, parameters, CodasFolderName, SerialNumber, False)
                        Else
                        End If

                        ' The group's devices are unchecked here so the per-device pass below does
                        ' not start them a second time.
                        For Each myItems In ListView1.CheckedItems
                            If myItems.Group.Name = ListViewOfGroup.Name Then
                                myItems.Checked = False
                            End If
                        Next
                    Else
                    End If

                End If

            Next

            ' Second pass: every device still checked is started on its own.
            If ListView1.CheckedItems.Count > 0 Then
                For i = 0 To ListView1.CheckedItems.Count - 1
                    Try
                        ' The checked items are copied into SNsList first because the loop below
                        ' reads them by index while their check state may change.
                        SNsList.Add(ListView1.CheckedItems.Item(i))
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & _
                       ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                    End Try
                Next

                For i = 0 To SNsList.Count - 1

                    Try
                        ' Column 1 holds the serial number and column 0 the model; column 5 may
                        ' hold a preset DLL number and column 4 the serial used by the older
                        ' command line.
                        SerialNumber = SNsList(i).SubItems(1).Text
                        Model = SNsList(i).SubItems(0).Text

                        If Not (SNsList(i).SubItems(5).Text Is Nothing) Then

                            ' A positive preset number builds the name directly, for example 5
                            ' gives "DI105NT.DLL"; 0 or non-numeric text falls back to searching
                            ' for a free DLL.
                            dllNumber = Val(SNsList(i).SubItems(5).Text)
                            If dllNumber > 0 Then
                                ' This branch leaves ret unchanged, so the check at 174 sees the
                                ' value ret held from the previous step.
                                sDllName = "DI1" & dllNumber.ToString("D2") & "NT.DLL"
                            Else

                                '1) get avaiable dllname
                                ret = GetAvaiableDllname(Model, sDllName, DllsUsed)
                            End If

                        Else
                            '1) get avaiable dllname
                            ret = GetAvaiableDllname(Model, sDllName, DllsUsed)

                        End If
                        logText = "dll name: " & sDllName
                        SaveToLogFile(logFileName, logText)
                        ' ret = 0 means a DLL name is ready; it is recorded in DllsUsed so later
                        ' devices in this click skip it.
                        If ret = 0 Then
                            DllsUsed.Add(sDllName)
                            '2) copy codaspar to folder
                            '3) CreateCommandLine
                            If Model = "DI-245" Then
                                ' The number is taken from the DLL name as in the group pass, for
                                ' example "DI133NT.DLL" gives 33, which fails the 1 to 32 range
                                ' check and ends the click.
                                ret = Val(sDllName.Substring(3, 2))

                                If ret > 32 Or ret < 1 Then
                                    MsgBox(MESSAGE_COMMPORT_OUT_OF_RANGE)
                                    btnStartWelroVan.Enabled = True
                                    Exit Sub
                                End If

                                CodasFolderName = CopyCodasparToFolder(SerialNumber)

                                Try
                                    ' When codaspar.bin is longer than 952 bytes, the byte at
                                    ' offset 952 is replaced with the number taken from the DLL
                                    ' name; shorter files are left untouched.
                                    fs = New FileStream(CodasFolderName & "\codaspar.bin", FileMode.Open)
                                    If fs.Length > 952 Then
                                        fs.Seek(952, SeekOrigin.Begin)
                                        byteRead = fs.ReadByte()
                                        ' And &HFF keeps only the low byte; values from 1 to 32
                                        ' pass unchanged.
                                        b(0) = ret And &HFF

                                        fs.Seek(952, SeekOrigin.Begin)
                                        fs.Write(b, 0, 1)

                                        fs.Seek(952, SeekOrigin.Begin)
                                        byteRead = fs.ReadByte()

                                    End If

                                Catch ex As Exception
                                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & _
                                    ex.StackTrace
                                    SaveToLogFile(logFileName, logText)
                                End Try
                                ' The stream is closed in its own Try so a failure to close is
                                ' ignored and the next device is still processed.
                                Try
                                    fs.Close()
                                Catch ex As Exception
                                End Try


                            ElseIf Model = "DI-188" Then

                                ' Same range check and byte write as for DI-245, but the folder
                                ' comes from CopyCodasparToFolderOld, which also receives the
                                ' number.
                                ret = Val(sDllName.Substring(3, 2))

                                If ret > 32 Or ret < 1 Then
                                    MsgBox(MESSAGE_COMMPORT_OUT_OF_RANGE)
                                    btnStartWelroVan.Enabled = True
                                    Exit Sub
                                End If

                                CodasFolderName = CopyCodasparToFolderOld(Model, SerialNumber, ret)

                                Try
                                    fs = New FileStream(CodasFolderName & "\codaspar.bin", FileMode.Open)
                                    If fs.Length > 952 Then
                                        fs.Seek(952, SeekOrigin.Begin)
                                        byteRead = fs.ReadByte()
                                        b(0) = ret And &HFF

                                        fs.Seek(952, SeekOrigin.Begin)
                                        fs.Write(b, 0, 1)

                                        fs.Seek(952, SeekOrigin.Begin)
                                        byteRead = fs.ReadByte()

                                    End If

                                Catch ex As Exception
                                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & _
                                    ex.StackTrace
                                    SaveToLogFile(logFileName, logText)
                                End Try
                                Try
                                    fs.Close()
                                Catch ex As Exception
                                End Try

                            Else
                                CodasFolderName = CopyCodasparToFolderOld(Model, SerialNumber)

                            End If
                            logText = "codas directory: " & CodasFolderName
                            SaveToLogFile(logFileName, logText)

                            logText = "create command line:  Serial: " & SerialNumber & "  Dll: " & sDllName _
                            & "   command line: " & commandLine & "   parameters: " & parameters
                            SaveToLogFile(logFileName, logText)

                            ' DI-245 and any model containing "DI-7" get a command line built from
                            ' the column 1 serial; every other model uses CreateCommandLineOld
                            ' with the column 4 text.
                            If Model = "DI-245" Then
                                ret = CreateCommandLine(SerialNumber, sDllName, commandLine, parameters)
                            ElseIf Model.Contains("DI-7") Then
                                ret = CreateCommandLine(SerialNumber, sDllName, commandLine, parameters)
                            Else

                                strSerialNumber = SNsList(i).SubItems(4).Text
                                ret = CreateCommandLineOld(Model, strSerialNumber, sDllName, commandLine, parameters)
                            End If
                            logText = "Command line: " & commandLine & "   parameters: " & parameters
                            SaveToLogFile(logFileName, logText)
                            ' The final False argument is passed for each device started
                            ' individually, as it is for the group above.
                            ret = StartWelroVan(commandLine, parameters, CodasFolderName, SerialNumber, False)

                        Else
                            ' -2 means no free DLL, or a model with no WelroVan support such as
                            ' DI-2160. Exit For skips the remaining devices. Other failures show a
                            ' message and move on to the next device.
                            If ret = -2 Then
                                MsgBox("This device does not support WelroVan.  If you wish to configure this device for standalone operation, please press the 'Configure' menu item and select 'Stand Alone Setup' from the drop down menu.")
                                Exit For
                            Else
                                MsgBox("Could not find available dll for device.")
                            End If

                        End If
                    Catch ex As Exception
                        ' An exception for one device logs it, re-enables the button and leaves
                        ' the handler, so the remaining devices are not started.
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & _
                        ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                        btnStartWelroVan.Enabled = True
                        Exit Sub
                    End Try
                Next
                ' After the pass every item is unchecked, including ones whose start failed.
                For i = 0 To ListView1.Items.Count - 1
                    Try
                        ListView1.Items(i).Checked = False
                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & _
        ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                    End Try
                Next
            End If

        Catch ex As Exception
            ' On an unexpected error all items are unchecked, the button is enabled and the timer
            ' restarted; execution then also reaches the same steps after End Try.
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & _
            ex.StackTrace
            SaveToLogFile(logFileName, logText)
            For i = 0 To ListView1.Items.Count - 1
                Try
                    ListView1.Items(i).Checked = False
                Catch ex1 As Exception
                End Try
            Next
            btnStartWelroVan.Enabled = True
            If bDiscoverDevicesButton = False Then
                Timer1.Start()
            End If

        End Try

        ' Normal exit: re-enable the button and resume the timer unless device discovery is
        ' running.
        btnStartWelroVan.Enabled = True
        If bDiscoverDevicesButton = False Then
            Timer1.Start()
        End If

    End Sub

    '1) find available dllname

    Private Function GetAvaiableDllname(ByVal modelName As String, ByRef dllName As String, ByVal myUsedDlls As List(Of String)) As String
        ' Returns 0 with dllName set when a free DLL is found, -2 when the model's range has none
        ' or the model is DI-2160, and -1 on an error.
        Dim startIdx As Integer
        Dim endIdx As Integer
        Dim ret As String
        Dim sName As String = ""
        Dim idx As Integer
        Dim num As Integer
        Dim bFound As Boolean = False


        Try
            ' Each model maps to a block of DLL numbers; several models share one block, for
            ' example DI-4008 and DI-5108 both use 360 to 369, and their "E" versions use 370 to
            ' 379.
            Select Case modelName
                ' DI-2160 is refused at once with -2, which the caller reports as a device without
                ' WelroVan support.
                Case "DI-2160"
                    ret = -2
                    Return ret
                Case "DI-710"
                    startIdx = 640
                    endIdx = 669
                Case "DI-710E"
                    startIdx = 640
                    endIdx = 669
                Case "DI-718"
                    startIdx = 640
                    endIdx = 669
                Case "DI-718E"
                    startIdx = 670
                    endIdx = 699
                Case "DI-1100"
                    startIdx = 300
                    endIdx = 309
                Case "DI-1110"
                    startIdx = 310
                    endIdx = 319
                Case "DI-1120"
                    startIdx = 330
                    endIdx = 339
                Case "DI-2008"
                    startIdx = 350
                    endIdx = 359
                Case "DI-2104"
                    startIdx = 320
                    endIdx = 329
                Case "DI-2108"
                    startIdx = 320
                    endIdx = 329
                Case "DI-2108P"
                    startIdx = 340
                    endIdx = 349
                Case "DI-4008"
                    startIdx = 360
                    endIdx = 369
                Case "DI-1210"
                    startIdx = 360
                    endIdx = 369
                Case "DI-4108"
                    startIdx = 360
                    endIdx = 369
                Case "DI-4785"
                    startIdx = 360
                    endIdx = 369
                Case "DI-4718BX"
                    startIdx = 360
                    endIdx = 369
                Case "DI-5108"
                    startIdx = 360
                    endIdx = 369
                Case "DI-4208"
                    startIdx = 360
                    endIdx = 369
                Case "DI-471"
                    startIdx = 360
                    endIdx = 369
                Case "DI-4710"
                    startIdx = 360
                    endIdx = 369
                Case "DI-4718"
                    startIdx = 360
                    endIdx = 369
                Case "DI-4730"
                    startIdx = 360
                    endIdx = 369
                Case "DI-4008E"
                    startIdx = 370
                    endIdx = 379

                Case "DI-4108E"
                    startIdx = 370
                    endIdx = 379
                Case "DI-1210E"
                    startIdx = 370
                    endIdx = 379
                Case "DI-4785E"
                    startIdx = 370
                    endIdx = 379
                Case "DI-4718BXE"
                    startIdx = 370
                    endIdx = 379
                Case "DI-5108E"
                    startIdx = 370
                    endIdx = 379
                Case "DI-4208E"
                    startIdx = 370
                    endIdx = 379
                Case "DI-4718E"
                    startIdx = 370
                    endIdx = 379
                Case "DI-4730E"
                    startIdx = 370
                    endIdx = 379
            End Select

            ' A model missing from the list leaves both bounds at 0, so only "DI0NT.DLL" is tried.
            For idx = startIdx To endIdx
                Try


                    ' Candidate names are "DI" plus the number, for example DI-1100 tries
                    ' "DI300NT.DLL" through "DI309NT.DLL" in order.
                    sName = "DI" & idx.ToString & "NT.DLL"
                    ' Names already claimed earlier in this click are skipped without calling
                    ' GetAttachCount.
                    If myUsedDlls.Contains(sName) Then
                    Else
                        num = GetAttachCount(sName)
                        logText = "dll name: " & sName & "  " & num.ToString
                        SaveToLogFile(logFileName, logText)
                        ' A name is taken only when GetAttachCount returns exactly 1; any other
                        ' value moves on to the next number.
                        If num > 1 Then

                        ElseIf num = 1 Then
                            dllName = sName
                            bFound = True
                            Exit For
                        Else

                        End If
                    End If
                Catch ex As Exception
                    ' An error on one candidate shows a message and returns -1 at once, so the
                    ' remaining numbers in the range are not tried.
                    MsgBox("Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & _
                    ex.StackTrace)
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & _
                    ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    ret = -1
                    Return ret
                End Try
            Next
            ' bFound is set only at the Exit For, so sName still holds the chosen name here.
            If bFound Then
                dllName = sName
                ret = 0
            Else
                ret = -2
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & _
            ex.StackTrace
            SaveToLogFile(logFileName, logText)
            ret = -1
        End Try
        Return ret

    End Function

    ''' <summary>
    ''' Sets the result to 0 and returns it; the catch logs the error and returns -1.
    ''' </summary>
    Private Function CreateCodasparFolder(ByVal modelName As String, ByVal SerialNumer As String) As String
        Dim ret As String
        Try
            ret = 0

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & _
            ex.StackTrace
            SaveToLogFile(logFileName, logText)
            ret = -1
        End Try
        Return ret
    End Function


End Class
