' Prepares what is needed to launch a group of devices recording in sync. It maps a model string
' to the subfolder that holds its acquisition program, builds the executable path and its argument
' string, and turns the ListView items of one group into a comma-separated identifier list and a
' folder name. Each builder takes the group of the first item as the reference and returns -2 as
' soon as an item belongs to another group. Any exception is logged through SaveToLogFile and
' reported as -1, while 0 means success. Results come back through ByRef arguments, and the code
' reads and writes form-wide state such as bExpertMode, WelrovanAppName, myDevices, logText and
' logFileName.
Imports System.Environment
Imports System.IO
Imports System.Net
Imports System.Timers
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero.DI4730
Imports WindowsApplication1.Pribero.Protocol

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Maps a "DI-" model string to a program subfolder under the application's parent directory,
    ''' so for example "DI-4718" and "DI-1210" both give "DI-4x08". Models listed with an empty
    ''' result, and any string not listed, give an empty string, which CreateSyncGroupFolderName
    ''' treats as exempt from the single-group check.
    ''' </summary>
    Private Function GetCodasparDirectory(sGroup As String) As String
        Select Case sGroup
            Case "DI-1100" : Return ""
            Case "DI-1110" : Return ""
            Case "DI-1120" : Return "DI-4x08"
            Case "DI-2008" : Return "DI-2008"
            Case "DI-2104" : Return ""
            Case "DI-2108" : Return ""
            Case "DI-2160" : Return ""
            Case "DI-2108P" : Return "DI-2108P"
            Case "DI-4008" : Return "DI-4x08"
            Case "DI-4x08" : Return "DI-4x08"
            Case "DI-4108" : Return "DI-4x08"
            Case "DI-1210" : Return "DI-4x08"
            Case "DI-4785" : Return "DI-4x08"
            Case "DI-4718BX" : Return "DI-4x08"
            Case "DI-5108" : Return "DI-4x08"
            Case "DI-4208" : Return "DI-4x08"
            Case "DI-4710" : Return "DI-4x08"
            Case "DI-4718" : Return "DI-4x08"
            Case "DI-4730" : Return "DI-4x08"
        End Select

        ' Reached for any model string not matched by the cases above.
        Return ""
    End Function

    ''' <summary>
    ''' The executable path and its arguments are handed back through the ByRef CommandLine and
    ''' myparameters. Because the function is declared As String, the integer return values reach
    ''' the caller as the text "0" on success and "-1" on failure.
    ''' </summary>
    Private Function CreateSyncCommandLine(ByVal modelName As String, ByVal CodasParDirectory As String, ByVal DllName As String, ByRef CommandLine As String, ByRef myparameters As String) As String
        Dim dirParent As DirectoryInfo
        Dim parentFullName As String
        Try
            'get the folder for the welrovan application
            dirParent = Directory.GetParent(My.Application.Info.DirectoryPath)
            ' The program folders are looked up beside the application's own folder, under its
            ' parent directory.
            parentFullName = dirParent.FullName
            ' WelrovanAppName is a form-level field, so the executable chosen here stays set for
            ' any later code that reads it.
            If bExpertMode Then
                WelrovanAppName = EXPERT_MODE_EXECUTABLE
            Else
                WelrovanAppName = BEGINNER_MODE_EXECUTABLE
            End If

            ' The path is built as parent\CodasParDirectory\executable. An empty folder name from
            ' GetCodasparDirectory therefore leaves two adjacent backslashes in the path.
            CommandLine = parentFullName & "\" & CodasParDirectory & "\" & WelrovanAppName
            ' If the mode-specific executable is absent, the path falls back to DI316ANT.EXE in
            ' the same folder, and that file's existence is not checked.
            If File.Exists(CommandLine) Then
            Else
                'Use DI316ANT.EXE
                CommandLine = parentFullName & "\" & CodasParDirectory & "\DI316ANT.EXE"
            End If
            ' The arguments are built from DllName alone, so a DllName of "X" gives the text "-DX
            ' -N".
            myparameters = "-D" & DllName & " -N"
            Return 0
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Copies the checkbox state into bStartSynced, which the launch code reads at a later point.
    ''' </summary>
    Private Sub chkRunSynced_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkRunSynced.CheckedChanged
        bStartSynced = chkRunSynced.Checked
    End Sub
    ''' <summary>
    ''' Builds a comma-separated list of identifiers for one group of ListView items. When column 4
    ''' holds a dotted IP address, the device's UDP addresses are added: the very first one in full,
    ''' and later ones on the same subnet shortened to the octets that the mask leaves variable.
    ''' Otherwise the column 4 text is used as a key into myDevices, and all serial numbers of that
    ''' device are added. On -2 or -1 the ByRef SerialNumbers is left unassigned. An empty
    ''' DeviceList throws at index 0 and ends in -1.
    ''' </summary>
    Private Function CreateListOfSerialNumbers(DeviceList As List(Of ListViewItem), ByRef SerialNumbers As String) As Integer

        Try
            Dim list As New List(Of String)
            Dim lGroup As ListViewGroup = DeviceList(0).Group

            Dim SerialNumber As String = ""
            Dim strSerialNumber As String = ""
            Dim strIP As String = ""

            Dim IPAddress As IPAddress
            Dim strSubnetMask As String = ""
            Dim strSubnet As String = ""
            Dim subnet As String = ""
            Dim parts() As String
            Dim n As Integer = 0
            Dim list_IP As New List(Of String)
            Dim subnetMask As String = ""

            For Each lvi As ListViewItem In DeviceList
                If lvi.Group.Name = lGroup.Name Then
                    strIP = lvi.SubItems(4).Text
                    ' A Select Case that has only Case Else always runs its body, whatever strIP
                    ' holds.
                    Select Case strIP
                        Case Else
                            Dim device As IDevice = myDevices(lvi.Name)
                            ' The VB And operator evaluates both sides. The dot test sends text
                            ' such as "5" to the serial-number branch, even though
                            ' IPAddress.TryParse accepts it.
                            If System.Net.IPAddress.TryParse(strIP, IPAddress) And strIP.IndexOf(".") > 0 Then
                                list_IP = CType(device.Connection, Pribero.Connections.UDPConnection).IPAddress
                                ' The subnet and the octet index n are worked out once, from the
                                ' first address of the first networked device. The mask is then
                                ' read back from strSubnetMask, which GetSubnet is given.
                                If strSubnet = "" Then
                                    'get the subnet mask
                                    strSubnet = GetSubnet(list_IP(0), strSubnetMask)
                                    'determine the first octet of the subnet mask that is not 255
                                    parts = strSubnetMask.Split(".")
                                    For i As Integer = 0 To 3
                                        If Not parts(i) = 255 Then
                                            n = i
                                            Exit For
                                        End If
                                    Next

                                End If
                                'loop through each IP address of the selected device
                                For Each ip As String In CType(device.Connection, Pribero.Connections.UDPConnection).IPAddress
                                    ' The first address added to the list is kept whole, so
                                    ' readers of the list can recover the fixed prefix from it.
                                    If list.Count = 0 Then
                                        'This will be the lowest serialnumber in the list, add it.
                                        list.Add(ip)
                                    Else
                                        parts = ip.Split(".")
                                        ' Entries that do not have four dot-separated parts are
                                        ' logged and skipped, without stopping the loop.
                                        If Not parts.Count = 4 Then
                                            logText = "Invalid ip address found in CreateListOfSerialNumbers."
                                            SaveToLogFile(logFileName, logText)
                                        Else
                                            'make sure that the ip subnet is the same as the first
                                            If strSubnet = GetSubnet(ip) Then
                                                SerialNumber = ""
                                                For i As Integer = 0 To 2
                                                    If n <= i Then
                                                        SerialNumber &= parts(i) & "."
                                                    End If
                                                Next
                                                SerialNumber &= parts(3)
                                                list.Add(SerialNumber)
                                            End If
                                        End If
                                    End If
                                Next

                            Else
                                ' For a device that is not networked, the column 4 text is the
                                ' myDevices key, and every serial number that device reports is
                                ' appended in order.
                                For Each strSerialNumber In myDevices(strIP).SerialNumber
                                    SerialNumber = strSerialNumber
                                    list.Add(SerialNumber)
                                Next
                            End If
                    End Select
                Else
                    Return -2
                End If
            Next
            SerialNumbers = String.Join(",", list)
            Return 0
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Performs the same steps as CreateListOfSerialNumbers, in the same order and with the same
    ''' return codes. Its log message for a malformed address also names CreateListOfSerialNumbers.
    ''' </summary>
    Private Function CreateListOfSerialNumbers2(DeviceList As List(Of ListViewItem), ByRef SerialNumbers As String) As Integer
        Try
            Dim list As New List(Of String)
            Dim lGroup As ListViewGroup = DeviceList(0).Group

            Dim SerialNumber As String = ""
            Dim strSerialNumber As String = ""
            Dim strIP As String = ""

            Dim IPAddress As IPAddress
            Dim strSubnetMask As String = ""
            Dim strSubnet As String = ""
            Dim subnet As String = ""
            Dim parts() As String
            Dim n As Integer = 0
            Dim list_IP As New List(Of String)
            Dim subnetMask As String = ""

            For Each lvi As ListViewItem In DeviceList
                If lvi.Group.Name = lGroup.Name Then
                    strIP = lvi.SubItems(4).Text
                    Select Case strIP
                        Case Else
                            Dim device As IDevice = myDevices(lvi.Name)
                            If System.Net.IPAddress.TryParse(strIP, IPAddress) And strIP.IndexOf(".") > 0 Then
                                list_IP = CType(device.Connection, Pribero.Connections.UDPConnection).IPAddress
                                If strSubnet = "" Then
                                    'get the subnet mask
                                    strSubnet = GetSubnet(list_IP(0), strSubnetMask)
                                    'determine the first octet of the subnet mask that is not 255
                                    parts = strSubnetMask.Split(".")
                                    For i As Integer = 0 To 3
                                        If Not parts(i) = 255 Then
                                            n = i
                                            Exit For
                                        End If
                                    Next

                                End If
                                'loop through each IP address of the selected device
                                For Each ip As String In CType(device.Connection, Pribero.Connections.UDPConnection).IPAddress
                                    If list.Count = 0 Then
                                        'This will be the lowest serialnumber in the list, add it.
                                        list.Add(ip)
                                    Else
                                        parts = ip.Split(".")
                                        If Not parts.Count = 4 Then
                                            logText = "Invalid ip address found in CreateListOfSerialNumbers."
                                            SaveToLogFile(logFileName, logText)
                                        Else
                                            'make sure that the ip subnet is the same as the first
                                            If strSubnet = GetSubnet(ip) Then
                                                SerialNumber = ""
                                                For i As Integer = 0 To 2
                                                    If n <= i Then
                                                        SerialNumber &= parts(i) & "."
                                                    End If
                                                Next
                                                SerialNumber &= parts(3)
                                                list.Add(SerialNumber)
                                            End If
                                        End If
                                    End If
                                Next

                            Else
                                For Each strSerialNumber In myDevices(strIP).SerialNumber
                                    SerialNumber = strSerialNumber
                                    list.Add(SerialNumber)
                                Next
                            End If
                    End Select
                Else
                    Return -2
                End If
            Next
            SerialNumbers = String.Join(",", list)
            Return 0
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Lists the names of one group's items, ordered by their column 1 text, using the same 0, -2
    ''' and -1 codes.
    ''' </summary>
    Private Function CreateListOfSerialNumbers1(DeviceList As List(Of ListViewItem), ByRef SerialNumbers As String) As Integer
        Try
            Dim list As New List(Of String)
            Dim lGroup As ListViewGroup = DeviceList(0).Group

            Dim SerialNumber As String = ""
            Dim strSerialNumber As String = ""
            Dim strIP As String = ""
            ' Reads the first row of ListView1, so an empty ListView1 throws here and the method
            ' returns -1.
            strSerialNumber = ListView1.Items(0).SubItems(1).Text
            ' The ordering compares strings, not numbers, so "10" sorts before "9".
            For Each lvi As ListViewItem In DeviceList _
            .OrderBy(Function(x) x.SubItems(1).Text)

                If lvi.Group.Name = lGroup.Name Then
                    list.Add(lvi.Name.ToString)
                Else
                    Return -2
                End If
            Next
            SerialNumbers = String.Join(",", list)
            Return 0
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Joins the names of one group's items after sorting them. It uses the same return codes and
    ''' the same reference group as the other builders.
    ''' </summary>
    Private Function CreateListOfSerialNumbersOld(DeviceList As List(Of ListViewItem), ByRef SerialNumbers As String) As Integer
        Dim strErrorMessage As String
        Try
            Dim list As New List(Of String)
            Dim lGroup As ListViewGroup = DeviceList(0).Group
            Dim Folder As String = ""

            'sort the list by serial number
            DeviceList.Sort(Function(x, y) String.Compare(x.Name, y.Name))
            ' The preceding List.Sort works in place, so the caller's DeviceList is left reordered
            ' by name after this call.
            For Each lvi As ListViewItem In DeviceList
                If lvi.Group.Name = lGroup.Name Then
                    list.Add(lvi.Name.ToString)
                Else
                    Return -2
                End If
            Next
            list.Sort()

            SerialNumbers = String.Join(",", list)
            Return 0
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Derives a folder name for a sync group. The items are ordered by descending group name and
    ''' then by name, and the first item's group becomes the reference. Items whose model maps to no
    ''' program folder are accepted from any group, while every other item must be in the reference
    ''' group or the method returns -2. The sorted names are parsed as hexadecimal and folded
    ''' through myTea.EncryptValues into one 32-bit value that is appended to the smallest name.
    ''' </summary>
    Private Function CreateSyncGroupFolderName(DeviceList As List(Of ListViewItem), ByRef Folder As String) As Integer
        Dim strErrorMessage As String
        Try
            Dim list As New List(Of String)
            Dim lGroup As ListViewGroup = DeviceList(0).Group
            Dim sFolder As String = ""

            Dim lList As New List(Of ListViewItem)
            Dim serialNumber As String = ""
            Dim value As Integer
            Dim dValue As Integer
            Dim deviceName As String
            Dim subs As Integer = 0

            lList = DeviceList.OrderBy(Function(x) x.Name).ToList
            ' This ordering replaces the one on the previous line. Only this one decides which
            ' group is the reference.
            lList = DeviceList.OrderByDescending(Function(x) x.Group.Name) _
            .ThenBy(Function(x) x.Name).ToList

            subs = lList(0).Group.Name.IndexOf("\\")
            deviceName = lList(0).Group.Name
            lGroup = lList(0).Group


            For Each lvi As ListViewItem In lList
                Dim sGroup As String
                ' Column 3 holds the model without its "DI-" prefix, which is added here so the
                ' string can be looked up in GetCodasparDirectory.
                sGroup = "DI-" & lvi.SubItems(3).Text
                If GetCodasparDirectory(sGroup) = "" Then
                    list.Add(lvi.Name.ToString)
                ElseIf lvi.Group.Name = deviceName Then
                    list.Add(lvi.Name.ToString)
                Else
                    Return -2
                End If
            Next
            'sort the list by serial number
            list.Sort()

            ' Val with an "&H" prefix reads the name as hexadecimal, so "1A2B" gives 6699. Parsing
            ' stops at the first character that is not a hex digit.
            value = CInt(Val("&H" & list(0)))
            ' The loop also visits list(0), so the fold begins with EncryptValues applied to the
            ' first value and itself. Each result then feeds the next step.
            For Each sItem As String In list
                serialNumber = sItem
                dValue = CInt(Val("&H" & serialNumber))
                value = myTea.EncryptValues(dValue, value)
            Next

            ' A group of one device uses its name unchanged, so the folder matches that device's
            ' name.
            If list.Count = 1 Then
                sFolder = list(0)
            Else
                ' "x8" writes eight lowercase hex digits, with a negative value shown in two's
                ' complement. For example, "00A1" and "00B2" give "00A1" followed by eight hex
                ' digits.
                sFolder = list(0) & value.ToString("x8")
            End If

            Folder = sFolder
            Return 0
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Builds a folder name from the first five characters of the smallest name in the reference
    ''' group. It returns -2 for an item from any other group.
    ''' </summary>
    Private Function CreateSyncGroupFolderNameOld(DeviceList As List(Of ListViewItem), ByRef Folder As String) As Integer
        Dim strErrorMessage As String
        Try
            Dim list As New List(Of String)
            Dim lGroup As ListViewGroup = DeviceList(0).Group
            Dim sFolder As String = ""

            Dim lList As New List(Of ListViewItem)

            lList = DeviceList.OrderBy(Function(x) x.Name).ToList
            lList = DeviceList.OrderByDescending(Function(x) x.Group.Name) _
            .ThenBy(Function(x) x.Name).ToList

            'sort the list by serial number
            For Each lvi As ListViewItem In DeviceList
                If lvi.Group.Name = lGroup.Name Then
                    list.Add(lvi.Name.ToString)
                Else
                    Return -2
                End If
            Next
            list.Sort()

            ' For example, "ABCDE123" gives "ABCDE". A name shorter than five characters throws,
            ' and the method returns -1.
            sFolder = list(0).Substring(0, 5)
            Folder = sFolder
            Return 0
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1
        End Try
    End Function
End Class
