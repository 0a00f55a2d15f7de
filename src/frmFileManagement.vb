' Lists the data files stored on a connected device and lets the user delete one or save one to
' disk. On load the columns are sized and UpdateList sends "ud_ls " over the device's UDP
' connection, reading reply lines for up to two seconds until a line containing "bytes free",
' keeping only .WDH, .WHC and .CSV entries for the ListView. Delete and retrieve act on the first
' checked row. Retrieve asks DeriveDefaultFolder for a model and serial folder, then hands the
' opened stream, device, name and size to frmFileProgress. Device must be set before the form
' loads, because Load and the buttons read currentDevice.Connection.
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Devices
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Public Class frmFileManagement
    ''' <summary>
    ''' wBar 0 is the Win32 horizontal scroll bar, so the call at load hides only that bar.
    ''' </summary>
    Private Declare Function ShowScrollBar Lib "user32" (ByVal hwnd As IntPtr, ByVal wBar As Integer, ByVal bShow As Boolean) As Integer
    Private currentDevice As Pribero.Devices.IDevice
    Dim myListViewItem As New ListViewItem
    ''' <summary>
    ''' Set this before showing the form; a Nothing device makes UpdateList and both buttons fail
    ''' into their logging catch blocks.
    ''' </summary>
    Friend Property Device() As Pribero.Devices.IDevice
        Get
            Return currentDevice
        End Get
        Set(ByVal value As Pribero.Devices.IDevice)
            currentDevice = value
        End Set
    End Property
    Private Sub frmFileManagement_Load(sender As Object, e As EventArgs) Handles Me.Load
        If ListView1.Columns.Count > 0 Then
            ' Splits the client width 50/30/20 across the first three columns; for a client width
            ' of 401, (401 - 1) gives 200, 120 and 80 pixels, and the Double results are rounded
            ' into the Integer widths.
            ListView1.Columns(0).Width = (ListView1.ClientSize.Width - 1) * 0.5
            ListView1.Columns(1).Width = (ListView1.ClientSize.Width - 1) * 0.3
            ListView1.Columns(2).Width = (ListView1.ClientSize.Width - 1) * 0.2
            Dim iRv As Integer
            Try
                ' Any failure of the native call is swallowed, so the form still loads and lists
                ' files.
                iRv = ShowScrollBar(Me.ListView1.Handle, 0, False)
            Catch ex As Exception
            End Try
        End If
        UpdateList()
    End Sub

    Private Sub UpdateList()
        Try
            Dim myRowString As String
            Dim myBytes(512) As Byte
            Dim myResponse As String = ""
            Dim myByteBuffer As Byte() = System.Text.Encoding.ASCII.GetBytes(myResponse)
            Dim myByteCount As Integer
            Dim commandEchoed As Boolean = False
            Dim anyIPEndPoint As New IPEndPoint(IPAddress.Any, 0)
            Dim anyIPData() As Byte
            ReDim anyIPData(512)
            Dim myUDPConnection As UDPConnection = currentDevice.Connection
            Dim readingList As Boolean = True
            Dim myList As New List(Of String)
            Dim anyData As String
            Dim rowFields() As String
            Dim filenameChar() As Char = {vbCr, vbNullChar}
            Dim fileListItems As New List(Of String)
            Dim i As Integer = 0

            ' Auto-checks the first row when nothing is checked, so a later delete or retrieve has
            ' a target; on an empty list this does nothing.
            If ListView1.CheckedItems.Count = 0 Then
                If Me.ListView1.Items.Count > 0 Then
                    ListView1.Items(0).Checked = True
                End If
            End If
            ' Repaint and pump pending messages now, because the read loop below blocks the UI
            ' thread for up to two seconds.
            ListView1.Update()
            Application.DoEvents()
            Try
                ' An unconnected link is opened on port 51235 before the listing command is sent;
                ' an open link just sends it.
                If myUDPConnection.IsConnected = False Then
                    commandEchoed = False
                    myUDPConnection.Port = 51235
                    myUDPConnection.Connect()
                    anyIPEndPoint = myUDPConnection._UDPSocket.Client.LocalEndPoint
                    myResponse = "ud_ls "
                    myByteBuffer = System.Text.Encoding.ASCII.GetBytes(myResponse)
                    ' ASCII encodes one byte per character, so Len(myResponse) equals the byte
                    ' count written.
                    myUDPConnection.Write(myByteBuffer, 0, Len(myResponse))
                Else
                    anyIPEndPoint = myUDPConnection._UDPSocket.Client.LocalEndPoint
                    myResponse = "ud_ls "
                    myByteBuffer = System.Text.Encoding.ASCII.GetBytes(myResponse)
                    myUDPConnection.Write(myByteBuffer, 0, Len(myResponse))
                    commandEchoed = True
                End If
                'Delay timount period
                Dim timeoutPeriod As Integer = 2000
                Dim delayTimer As New Stopwatch
                Dim available As Integer
                delayTimer.Restart()
                ' Stops at the two second timeout or as soon as the "bytes free" line clears
                ' readingList, whichever comes first.
                Do While (delayTimer.ElapsedMilliseconds < timeoutPeriod And readingList)
                    available = myUDPConnection.Available
                    ' Pending data shorter than nine bytes is left unread until more arrives or
                    ' the timeout ends the loop.
                    If available >= 9 Then
                        myByteCount = myUDPConnection.Read(anyIPData, 0, available)
                        ' The whole buffer is decoded, then cut to myByteCount - 1 characters,
                        ' which drops the last received byte and ignores stale bytes from earlier
                        ' reads; a 20 byte read keeps 19 characters.
                        myResponse = System.Text.Encoding.ASCII.GetString(anyIPData)
                        myResponse = myResponse.Substring(0, myByteCount - 1)
                        rowFields = myResponse.Split(" ")
                        ' Catches i up to the numeric leading field: with i = 0 and a first field
                        ' of "3", "3" is added three times, i reaches 3, drops to 2, then the
                        ' increment below brings it back to 3. A non-numeric field has Val 0, so i
                        ' only increments.
                        If i < Val(rowFields(0)) Then
                            Do Until Val(rowFields(0)) <= i
                                fileListItems.Add(rowFields(0))
                                i += 1
                            Loop
                            i -= 1
                        End If
                        i += 1
                        ' The free-space line ends the listing, so it is never added as a file.
                        If myResponse.IndexOf("bytes free") >= 0 Then
                            readingList = False
                        ElseIf Microsoft.VisualBasic.Right(myResponse.ToUpper, 4) = ".WDH" Or
                            Microsoft.VisualBasic.Right(myResponse.ToUpper, 4) = ".WHC" Then
                            ' Runs of two or more whitespace characters collapse to one space so
                            ' the single-space split below puts each field at a fixed index; "a
                            ' b" becomes "a b".
                            myResponse = Regex.Replace(myResponse, "\s{2,}", " ")
                            myList.Add(myResponse)
                        ElseIf Microsoft.VisualBasic.Right(myResponse.ToLower, 4) = ".csv" Then
                            myResponse = Regex.Replace(myResponse, "\s{2,}", " ")
                            myList.Add(myResponse)
                        Else
                        End If
                    End If
                Loop
                ' When no matching line arrived before the timeout, the previous list is left on
                ' screen.
                If myList.Count > 0 Then
                    ListView1.Items.Clear()
                    For Each anyData In myList
                        ' Expects at least six fields: index 5 is the file name, 2 and 3 fill the
                        ' second column, and 4 is the size in bytes; a shorter line throws into
                        ' the catch after the list was already cleared.
                        rowFields = anyData.Split(" ")
                        Dim myListViewItem As New ListViewItem()
                        ' Two empty subitems make indexes 1 and 2 exist before their text is set.
                        myListViewItem.SubItems.Add("")
                        myListViewItem.SubItems.Add("")
                        myListViewItem.Text = rowFields(5)
                        myListViewItem.Name = rowFields(5)
                        myListViewItem.SubItems.Item(1).Text = rowFields(2) & " " & rowFields(3)
                        ' The byte count is shown in thousands with three decimals and an
                        ' invariant decimal point, so 12345 becomes "12.345 KB"; btnRetrieve_Click
                        ' parses this text back.
                        myListViewItem.SubItems.Item(2).Text = (Val(rowFields(4)) / 1000).ToString("F3", System.Globalization.CultureInfo.InvariantCulture) & " KB"
                        ListView1.Items.Add(myListViewItem)
                    Next
                End If
            Catch ex As Exception
                ' Errors are written to the shared log file rather than shown, so a failed listing
                ' leaves the form open with whatever rows it had.
                Module1.logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)
                myResponse = ex.Message
            End Try
        Catch ex As Exception
            Module1.logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)
            Dim badMessage As String = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the same 50/30/20 column split whenever the ListView is resized.
    ''' </summary>
    Private Sub ListView1_ClientSizeChanged(sender As Object, e As EventArgs) Handles ListView1.ClientSizeChanged
        If ListView1.Columns.Count > 0 Then
            ListView1.Columns(0).Width = (ListView1.ClientSize.Width - 1) * 0.5
            ListView1.Columns(1).Width = (ListView1.ClientSize.Width - 1) * 0.3
            ListView1.Columns(2).Width = (ListView1.ClientSize.Width - 1) * 0.2
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Deletes only the first checked file after a Yes/No confirmation, even when several rows are
    ''' checked.
    ''' </summary>
    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Try
            Dim myReponse As String
            Dim myUDPConnection As UDPConnection = currentDevice.Connection
            Dim deleteDialog As MsgBoxResult
            If Me.ListView1.CheckedItems.Count > 0 Then
                deleteDialog = MsgBox(Module1.MESSAGE_CONFIRM_DELETE_FILE, MsgBoxStyle.YesNo)
                If deleteDialog = MsgBoxResult.No Then
                    Exit Sub
                End If
                myReponse = "ud_del " & Me.ListView1.CheckedItems.Item(0).Text
                myReponse = currentDevice.SendCommandWithEcho(myReponse, 1, 200)
                ' The row is removed only when the device returned a non-empty reply other than
                ' "timeout"; otherwise the list still shows the file.
                If myReponse.Length > 0 AndAlso myReponse <> "timeout" Then
                    Me.ListView1.CheckedItems.Item(0).Remove()
                End If
            End If
        Catch ex As Exception
            Module1.logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)

        End Try
    End Sub

    Private Sub btnRetrieve_Click(sender As Object, e As EventArgs) Handles btnRetrieve.Click
        Try
            Dim myUDPConnection As UDPConnection = currentDevice.Connection
            Dim myDefaultFolder As String
            Dim myStream As System.IO.Stream
            Dim mySaveFileDialog1 As SaveFileDialog = New SaveFileDialog()
            Dim saveFileName As String

            mySaveFileDialog1.Filter = "Welrovan files (*.whc,*.wdh)|*.whc;*.wdh"
            mySaveFileDialog1.FilterIndex = 2
            mySaveFileDialog1.RestoreDirectory = True
            ' With nothing checked the first row is auto-checked; an empty list ends the click
            ' without a dialog.
            If Me.ListView1.CheckedItems.Count = 0 Then
                If Me.ListView1.Items.Count > 0 Then
                    ListView1.Items(0).Checked = True
                Else
                    Exit Sub
                End If
            End If
            ListView1.Update()
            Application.DoEvents()
            If Me.ListView1.CheckedItems.Count > 0 Then
                saveFileName = Me.ListView1.CheckedItems.Item(0).Text()
                ' Val reads the number before " KB", so "12.345 KB" gives 12.345 * 1000 = 12345
                ' bytes expected for the transfer.
                Dim bytesToRead As ULong = Val(Me.ListView1.CheckedItems.Item(0).SubItems(2).Text) * 1000
                ' An empty string from DeriveDefaultFolder leaves the dialog to choose its own
                ' starting folder.
                myDefaultFolder = DeriveDefaultFolder(currentDevice)
                mySaveFileDialog1.InitialDirectory = myDefaultFolder
                mySaveFileDialog1.FileName = saveFileName
                If mySaveFileDialog1.ShowDialog() = DialogResult.OK Then
                    ' OpenFile creates or overwrites the chosen file; this method does not close
                    ' the stream, which is passed on to frmFileProgress.
                    myStream = mySaveFileDialog1.OpenFile()
                    If (myStream IsNot Nothing) Then
                        ' Code to write the stream goes here.
                        frmFileProgress.Stream = myStream
                        frmFileProgress.Device = currentDevice
                        frmFileProgress.Filename = saveFileName
                        frmFileProgress.FileSize = bytesToRead

                        frmFileProgress.ShowDialog()
                    End If
                Else
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            Module1.logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a folder beside the application folder: the parent of the application directory, then
    ''' a model-based folder, then a subfolder named from myDevice.SerialNumber(0), creating it when
    ''' absent. For model DI-4108 the result is &lt;parent&gt;\4x08\&lt;serial&gt;.
    ''' </summary>
    Private Function DeriveDefaultFolder(ByVal myDevice As IDevice) As String
        Try
            Dim codasparFolder As String
            Dim whcFolder As String
            Dim artifactFolder As String
            Dim currentFolder As String
            Dim tempArtifactFolder As System.IO.DirectoryInfo

            tempArtifactFolder = System.IO.Directory.GetParent(My.Application.Info.DirectoryPath)
            artifactFolder = tempArtifactFolder.FullName
            ' Several models share the "4x08" folder and their E variants mostly share "4x08E";
            ' any model not listed uses its own model string as the folder name.
            Select Case myDevice.ModelNumber
                Case "DI-1100"
                    codasparFolder = "1100"
                Case "DI-1110"
                    codasparFolder = "1110"
                Case "DI-1120"
                    codasparFolder = "1120"
                Case "DI-2008"
                    codasparFolder = "2008"
                Case "DI-2104"
                    codasparFolder = "2104"
                Case "DI-2108"
                    codasparFolder = "2108"
                Case "DI-2160"
                    codasparFolder = "2160"
                Case "DI-2108P"
                    codasparFolder = "2108P"
                Case "DI-4008"
                    codasparFolder = "4x08"
                Case "DI-4108"
                    codasparFolder = "4x08"
                Case "DI-5108"
                    codasparFolder = "4x08"
                Case "DI-4208"
                    codasparFolder = "4x08"
                Case "DI-4710"
                    codasparFolder = "4710"
                Case "DI-4718"
                    codasparFolder = "4x08"
                Case "DI-4730"
                    codasparFolder = "4x08"
                Case "DI-4785"
                    codasparFolder = "4x08"
                Case "DI-4718BX"
                    codasparFolder = "4x08"
                Case "DI-1100E"
                    codasparFolder = "1100E"
                Case "DI-1110E"
                    codasparFolder = "1110E"
                Case "DI-1120E"
                    codasparFolder = "1120E"
                Case "DI-2008E"
                    codasparFolder = "2008E"
                Case "DI-2108E"
                    codasparFolder = "2108E"
                Case "DI-2108PE"
                    codasparFolder = "2108PE"
                Case "DI-4008E"
                    codasparFolder = "4x08E"
                Case "DI-4785E"
                    codasparFolder = "4x08E"
                Case "DI-4718BXE"
                    codasparFolder = "4x08E"
                Case "DI-4108E"
                    codasparFolder = "4x08E"
                Case "DI-5108E"
                    codasparFolder = "4x08E"
                Case "DI-4208E"
                    codasparFolder = "4x08E"
                Case "DI-4710E"
                    codasparFolder = "4x08E"
                Case "DI-4718E"
                    codasparFolder = "4x08E"
                Case "DI-4730E"
                    codasparFolder = "4x08E"
                Case Else
                    codasparFolder = myDevice.ModelNumber.ToString()
            End Select
            whcFolder = artifactFolder & "\" & codasparFolder
            currentFolder = whcFolder & "\" & myDevice.SerialNumber(0)
            If Not System.IO.Directory.Exists(currentFolder) Then
                System.IO.Directory.CreateDirectory(currentFolder)
            End If
            ' Each serial folder gets its own copy of codaspar.bin from the model folder; if that
            ' source file is missing, FileCopy throws and the function returns an empty string.
            If Not System.IO.File.Exists(currentFolder & "\" & "codaspar.bin") Then
                FileCopy(whcFolder & "\" & "codaspar.bin", currentFolder & "\" & "codaspar.bin")
            End If

            Return currentFolder
        Catch ex As Exception
            Module1.logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            Call Module1.SaveToLogFile(Module1.logFileName, Module1.logText)
            Return ""
        End Try
    End Function
End Class
