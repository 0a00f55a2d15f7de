' Configure > File Management as the user reaches it: the stand-in serves a folder of sample
' recordings, the main window lists it, the Configure menu opens on its checked row and File
' Management opens frmFileManagement, which lists (ud_ls), deletes (ud_del) and retrieves through
' frmFileProgress (ud_read).
Public Class FileManagementTests
    Inherits ProgramTest

    ''' <summary>
    ''' Runs action on the frmFileManagement that Configure > File Management opens for the
    ''' stand-in, once its list is filled, then closes it with its Cancel button.
    ''' </summary>
    Private Shared Sub WithFileManagement(folder As String, action As Action(Of frmFileManagement))
        Using sim As New DeviceStandIn(folder:=folder)
            Dim main As Form1 = StartMainWindow()
            Try
                Assert.True(PumpUntil(Function() main.ListView1.Items.ContainsKey("0000A001")))
                main.ListView1.Items("0000A001").Checked = True
                main.ConfigureToolStripMenuItem.ShowDropDown()
                main.ConfigureToolStripMenuItem.HideDropDown()
                Assert.True(main.FileManagementToolStripMenuItem.Enabled)
                ' Armed before the click because the dialog is modal. The action runs only if the
                ' list fills within 10 s; otherwise the caller's asserts meet empty results.
                WhenShown(Of frmFileManagement)(
                    Sub(f)
                        Try
                            If PumpUntil(Function() f.ListView1.Items.Count > 0) Then action(f)
                        Finally
                            ' Cancel runs even if the action throws, so the dialog closes and the
                            ' menu click below returns.
                            f.btnCancel.PerformClick()
                        End Try
                    End Sub)
                main.FileManagementToolStripMenuItem.PerformClick()
            Finally
                main.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Once a message box is open, closes it with the given answer.
    ''' </summary>
    Private Shared Sub AnswerMessageBox(answer As DialogResult)
        ' Unlike the Ethernet tests' helper, this handles a single box. It stops on the first one
        ' found and sets its DialogResult, which closes the modal box and returns that answer to
        ' the program.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = "MessageBoxForm")
                If box IsNot Nothing Then
                    timer.Stop()
                    timer.Dispose()
                    box.DialogResult = answer
                End If
            End Sub
        timer.Start()
    End Sub

    <Fact>
    Public Sub ListShowsTheDeviceFilesWithDateTimeAndSize()
        ' A fresh temp folder of sample recordings per test, so deletions in one test cannot
        ' affect another.
        Dim folder As String = DeviceStandIn.MakeSamples()
        Dim rows As New List(Of String)
        WithFileManagement(folder,
            Sub(f)
                For Each item As ListViewItem In f.ListView1.Items
                    rows.Add(item.Text & "|" & item.SubItems(1).Text & "|" & item.SubItems(2).Text)
                Next
            End Sub)
        ' Rows are compared as name, date and time, and size, joined by bars, in listed order.
        Assert.Equal({"SAMPLE01.WHC|2024/01/15 09:30:00|6.336 KB",
                      "SAMPLE02.WHC|2024/01/16 09:30:00|11.136 KB",
                      "SAMPLE03.WHC|2024/01/17 09:30:00|20.736 KB"}, rows)
    End Sub

    <Fact>
    Public Sub DeleteAsksThenRemovesTheCheckedFileFromListAndDevice()
        Dim folder As String = DeviceStandIn.MakeSamples()
        Dim afterNo, afterYes As String()
        WithFileManagement(folder,
            Sub(f)
                f.ListView1.Items("SAMPLE02.WHC").Checked = True
                ' Each answer is armed just before its click. No must leave all three rows, Yes
                ' must drop the checked one.
                AnswerMessageBox(DialogResult.No)
                f.btnDelete.PerformClick()
                afterNo = f.ListView1.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray()
                AnswerMessageBox(DialogResult.Yes)
                f.btnDelete.PerformClick()
                afterYes = f.ListView1.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray()
            End Sub)
        Assert.Equal({"SAMPLE01.WHC", "SAMPLE02.WHC", "SAMPLE03.WHC"}, afterNo)
        Assert.Equal({"SAMPLE01.WHC", "SAMPLE03.WHC"}, afterYes)
        ' The file must also be gone from the served folder. Names are sorted because GetFiles
        ' gives no set order.
        Assert.Equal({"SAMPLE01.WHC", "SAMPLE03.WHC"}, Directory.GetFiles(folder).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n).ToArray())
    End Sub

    <Fact>
    Public Sub RetrieveWithNothingCheckedSavesTheFirstFileByteForByte()
        Dim folder As String = DeviceStandIn.MakeSamples()
        Dim target As String = Path.Combine(folder, "saved")
        Directory.CreateDirectory(target)
        Dim offeredName As String = ""
        WithFileManagement(folder,
            Sub(f)
                AnswerFileDialog(
                    Function(offered)
                        offeredName = offered
                        Return Path.Combine(target, offered)
                    End Function)
                ' No row is checked, so the asserts below show that Retrieve takes the first
                ' listed file.
                f.btnRetrieve.PerformClick()
            End Sub)
        Assert.Equal("SAMPLE01.WHC", offeredName)
        ' The saved copy must equal the served file byte for byte.
        Assert.Equal(File.ReadAllBytes(Path.Combine(folder, "SAMPLE01.WHC")), File.ReadAllBytes(Path.Combine(target, "SAMPLE01.WHC")))
    End Sub
End Class
