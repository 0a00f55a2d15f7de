' Builds the executable path and argument string for launching a recorder program for one or more
' devices, then starts that program or a viewer, writes a session XML listing devices, and watches
' device-change window messages. CreateCommandLine, or the model-name-based CreateCommandLineOld,
' fills the ByRef CommandLine and myparameters and sets the shared WelrovanAppName. StartWelroVan
' then runs them and records the process id against each serial in WelrovanProcesses. The launch
' and config methods log exceptions through SaveToLogFile using the shared logText and
' logFileName, and report failure as a negative code string rather than throwing.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Management
Imports System.Windows.Automation
Imports System.Xml
Imports LibUsbDotNet
Imports WindowsApplication1.Pribero
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero.Connections
Imports System.Runtime.InteropServices.Marshal


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region "Welrovan Launching Methods"

  

#Region "Launch Welrovan Instances"
    ''' <summary>
    ''' Resolves the recorder folder and program name from the device that owns the first serial in
    ''' the comma-separated list, then fills CommandLine and myparameters by reference. Returns "0"
    ''' on success and "-1" when no device matches, the match has an empty folder, or anything
    ''' throws. It also overwrites the shared WelrovanAppName, which later launch code reads.
    ''' </summary>
    Private Function CreateCommandLine(ByVal mySerialNumbers As String, _
    ByVal DllName As String, _
    ByRef CommandLine As String, ByRef myparameters As String) As String
        Dim retval As String
        Dim Directory As String
        Dim value As String
        Dim myValue As WindowsApplication1.Pribero.Devices.IDevice
        Dim devicelist As List(Of String)
        Dim devDir As DirectoryInfo
        Try
            value = ""
            Directory = ""

            devicelist = New List(Of String)
            ' A list without commas yields one entry, so a single-device launch takes the Else
            ' branch below; "A,B" gives two entries and the grouped arguments.
            devicelist = mySerialNumbers.Split(","c).ToList

            ' The recorder folders sit beside this program's folder. With the app in
            ' C:\X\Launcher, Directory is C:\X and the path becomes
            ' C:\X\<AppDirectory>\<WelrovanAppName>.
            devDir = IO.Directory.GetParent(My.Application.Info.DirectoryPath)
            Directory = devDir.FullName


            ' Only the first serial is matched; the rest of the group is carried only in the -N
            ' argument.
            For Each myValue In myDevices.Values
                If myValue.SerialNumber(0) = devicelist(0) Then
                    ' A matching device that does not implement IWelrovan throws here, and the Catch
                    ' returns -1.
                    value = CType(myValue, WindowsApplication1.Pribero.IWelrovan).AppDirectory
                    WelrovanAppName = CType(myValue, WindowsApplication1.Pribero.IWelrovan).WelrovanAppName
                    Exit For
                End If
            Next

            ' value stays empty when myDevices is empty or no device matched, so nothing is built
            ' for unknown serials.
            If (value = "") Then
                retval = "-1"
                Exit Try
            End If

            'Build the path to the Progra Files (x86)\WelroVan directory
            CommandLine = Directory & "\" & value & "\" & WelrovanAppName
            If (devicelist.Count > 1) Then

                If (IO.File.Exists(CommandLine) = True) Then
                    CommandLine = Directory & "\" & value & "\" & WelrovanAppName
                Else
                    CommandLine = Directory & "\" & value & "\" & WelrovanAppName
                End If

                ' The whole original comma list is passed, for example "-Dx.dll -NA,B" for serials
                ' "A,B".
                myparameters = "-D" & DllName & " -N" & mySerialNumbers
            Else
                If (IO.File.Exists(CommandLine) = True) Then
                Else
                    CommandLine = Directory & "\" & value & "\" & WelrovanAppName
                End If
                ' myValue is the device matched in the loop, because Exit For left it set. A
                ' connection that is neither USB nor TCP leaves myparameters as the caller passed
                ' it.
                If (TypeOf (myValue.Connection) Is UsbConnection) Then
                    Dim sPortNumber As String = CType(myValue.Connection, UsbConnection).Port
                    ' Example: Port "USB12" has length 5, so Substring(3, 2) gives "12". A port of
                    ' three or fewer characters defaults to "1".
                    If (sPortNumber.Length > 3) Then
                        'strip off the text "USB portion of the port number, the portion we need only contains the usb port number."
                        sPortNumber = sPortNumber.Substring(3, sPortNumber.Length - 3)
                    Else
                        sPortNumber = "1"
                    End If
                    myparameters = "-D" & DllName & " -N" & sPortNumber
                ElseIf (TypeOf (myValue.Connection) Is TCPConnection) Then
                    myparameters = "-D" & DllName & " -N" & CType(myValue.Connection, TCPConnection).IPAddress
                End If
            End If

            ' The integer 0 becomes the string "0" through the String return type, as -1 does in
            ' the Catch.
            retval = 0   'successfully created the command line, no need to launch yet.

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            retval = -1
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Picks the recorder folder from a fixed model-name table instead of asking the device object.
    ''' It also sets the shared WelrovanAppName, first from bExpertMode and then, for DI-188 only,
    ''' to a fixed executable.
    ''' </summary>
    Private Function CreateCommandLineOld(ByVal modelName As String, ByVal SerialNumbers As String, ByVal DllName As String, _
                                           ByRef CommandLine As String, ByRef myparameters As String) As String
        Dim retval As String
        Dim Directory As String
        Dim value As String
        Dim DirectoryInfoVal As DirectoryInfo
        Dim FileInformation As FileInfo

        Try
            DirectoryInfoVal = IO.Directory.GetParent(My.Application.Info.DirectoryPath)
            Directory = DirectoryInfoVal.FullName

            If (bExpertMode = True) Then
                WelrovanAppName = EXPERT_MODE_EXECUTABLE
            Else
                WelrovanAppName = BEGINNER_MODE_EXECUTABLE
            End If

            ' Several models share a folder: for example, DI-4008 through DI-4730 use "4x08" and
            ' their E variants use "4x08E".
            Select Case modelName
                Case "DI-188" : value = "newsk710" : WelrovanAppName = "DI100ANT.EXE"
                Case "DI-710" : value = "newsk710"
                Case "DI-718" : value = "newsk710"
                Case "DI-245" : value = "newsk710"

                Case "DI-1100" : value = "1100"
                Case "DI-1110" : value = "1110"
                Case "DI-1120" : value = "1120"
                Case "DI-2008" : value = "2008"
                Case "DI-2104" : value = "2104"
                Case "DI-2108" : value = "2108"
                Case "DI-2160" : value = "2160"
                Case "DI-2108P" : value = "2108P"
                Case "DI-4008" : value = "4x08"
                Case "DI-4108" : value = "4x08"
                Case "DI-1210" : value = "1210"
                Case "DI-4785" : value = "4x08"
                Case "DI-4718BX" : value = "4x08"
                Case "DI-5108" : value = "4x08"
                Case "DI-4208" : value = "4x08"
                Case "DI-4710" : value = "4x08"
                Case "DI-4718" : value = "4x08"
                Case "DI-4730" : value = "4x08"

                Case "DI-1100E" : value = "1100"
                Case "DI-1110E" : value = "1110"
                Case "DI-1120E" : value = "1120"
                Case "DI-2008E" : value = "2008"
                Case "DI-2108E" : value = "2108"
                Case "DI-2108EP" : value = "2108P"
                Case "DI-4008E" : value = "4x08E"
                Case "DI-4108E" : value = "4x08E"
                Case "DI-1210E" : value = "1210E"
                Case "DI-4785E" : value = "4x08E"
                Case "DI-4718BXE" : value = "4x08E"
                Case "DI-5108E" : value = "4x08E"
                Case "DI-4208E" : value = "4x08E"
                Case "DI-4710E" : value = "4x08E"
                Case "DI-4718E" : value = "4x08E"
                Case "DI-4730E" : value = "4x08E"
                Case Else
                    ' InStr is 1-based, so this returns the text after the first hyphen. For
                    ' "DI-9999", InStr gives 3 and Substring(3) gives "9999"; a name with no
                    ' hyphen gives 0 and keeps the whole name.
                    value = modelName.Substring(InStr(modelName, "-"))
            End Select

            'Build the path to the Progra Files (x86)\WelroVan directory
            CommandLine = Directory & "\" & value & "\" & WelrovanAppName

            ' For this model the -N value is the two characters after "DI1" in the DLL name. For
            ' "DI112X.DLL" the index is 0, plus 3 is 3, so sPort is "12". If "DI1" is absent,
            ' iTemp stays -1, Substring throws and the Catch returns "-1".
            If modelName = "DI-188" Then
                iTemp = DllName.IndexOf("DI1")
                If (iTemp >= 0) Then
                    iTemp = iTemp + 3
                Else
                    'DllName not found. (Should never get to this ELSE clause.)
                End If
                Dim sPort As String = DllName.Substring(iTemp, 2)
                myparameters = "-D" & DllName & " -N" & sPort

            ElseIf (SerialNumbers.IndexOf(".") > 0) Then

                If (IO.File.Exists(CommandLine) = True) Then
                    CommandLine = Directory & "\" & value & "\" & WelrovanAppName
                Else
                    CommandLine = Directory & "\" & value & "\" & WelrovanAppName
                End If

                ' This branch runs when SerialNumbers has a dot after its first character, and the
                ' value goes to -N unchanged.
                myparameters = "-D" & DllName & " -N" & SerialNumbers
            Else
                ' When the mode-chosen executable is missing from the model folder, DI316ANT.EXE
                ' in that same folder is used instead.
                If (IO.File.Exists(CommandLine) = True) Then
                Else
                    CommandLine = Directory & "\" & value & "\" & "DI316ANT.EXE"
                End If

                myparameters = "-D" & DllName & " -N" & SerialNumbers
            End If

            retval = 0   'successfully created the command line, no need to launch yet.

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            retval = -1
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Writes session.xml into CodasParDirectory, replacing any existing file, with a version
    ''' element followed by one element per ListViewItem. Each element holds the item's Name as the
    ''' serial and its Text as the model. Returns "0" on success, "-2" if writing the device group
    ''' fails, and "-1" for any other failure, such as an unwritable folder.
    ''' </summary>
    Function UpdateConfigFile(ByRef DeviceList As List(Of ListViewItem), ByVal CodasParDirectory As String, Optional ByVal sync As Boolean = False) As String
        Dim retval As String
        Dim _writer As System.Xml.XmlTextWriter = Nothing

        Try
            Dim sConfigFile As String = CodasParDirectory
            sConfigFile = sConfigFile & "\session.xml"
            _writer = New System.Xml.XmlTextWriter(sConfigFile, Encoding.ASCII)
            Dim device As ListViewItem
            _writer.Formatting = Xml.Formatting.Indented

            'do the header for the XML file
            _writer.WriteStartElement("Format")
            _writer.WriteElementString("version", "1.00")
            _writer.WriteEndElement()

            ' An empty list produces a file holding only the version header.
            If (DeviceList.Count > 0) Then
                'do the sync group and models
                Try

                    _writer.WriteStartElement("SyncGroup")

                    For Each device In DeviceList
                        ' Each element name takes the item's position in its ListView, appended to
                        ' "Device".
                        _writer.WriteStartElement("Device " & device.Index.ToString)
                        _writer.WriteElementString("Serial", device.Name.ToString)
                        _writer.WriteElementString("Model", device.Text)
                        _writer.WriteEndElement()
                    Next
                    _writer.WriteEndElement()
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                    SaveToLogFile(logFileName, logText)

                    ' The inner Catch closes the writer and returns early, so the outer Catch
                    ' neither logs nor closes it a second time.
                    _writer.Close()
                    retval = -2
                    Return retval
                End Try
            End If


            _writer.Flush()
            ' Close releases the file handle on session.xml.
            _writer.Close()

            retval = 0
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            If _writer IsNot Nothing Then _writer.Close()
            retval = -1
        End Try
        Return retval

    End Function

    ''' <summary>
    ''' Starts the program at CommandLine with myparameters and CodasParDirectory as its working
    ''' directory, then records the new process id under every serial in the comma list. Returns "0"
    ''' once the process starts, even if some serials could not be recorded, and "-1" if the start
    ''' throws.
    ''' </summary>
    Private Function StartWelroVan(ByVal CommandLine As String, _
        ByVal myparameters As String, ByVal CodasParDirectory As String, ByVal SerialNumbers As String, Optional ByVal sync As Boolean = False) As String
        Dim retval As String

        'Start a new instance of the application.
        Dim myProcess As Process
        Dim NewProcessInfo As ProcessStartInfo
        Dim CStringStartupLocation As String
        Dim test As String
        Try
            myProcess = New Process

            NewProcessInfo = myProcess.StartInfo
            CStringStartupLocation = CommandLine
            Dim buffer As New StringBuilder(255)

            Dim mySerialNumbers As String()
            mySerialNumbers = Split(SerialNumbers, ",")
            Dim itm As String
            NewProcessInfo.UseShellExecute = False 'MUST be false to load multiple instances in sebsequent function call
            NewProcessInfo.CreateNoWindow = False
            NewProcessInfo.FileName = CStringStartupLocation

            NewProcessInfo.Verb = "runas"

            NewProcessInfo.ErrorDialog = True

            'Convert the directory to its short path
            GetShortPathName(CodasParDirectory, buffer, 255)
            ' Relative paths used by the started program resolve against CodasParDirectory.
            NewProcessInfo.WorkingDirectory = CodasParDirectory
            NewProcessInfo.Arguments = myparameters


            myProcess = Process.Start(NewProcessInfo)

            ' Every serial in the group is recorded against the one process started above, since a
            ' single instance handles all of them.
            For Each itm In mySerialNumbers
                ' Each Add is guarded on its own, so a failure for one serial is logged and the
                ' remaining serials are still recorded.
                Try
                    WelrovanProcesses.Add(itm, myProcess.Id)
                    logText = "WelrovanProcess.Add( " & itm & " , " & myProcess.Id.ToString & ") " & vbNewLine
                    SaveToLogFile(logFileName, logText)
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
                    SaveToLogFile(logFileName, logText)

                    logText = "Error calling WelrovanProcesses.Add with following parameters: " & itm & " , " & myProcess.Id.ToString & vbNewLine
                    SaveToLogFile(logFileName, logText)
                End Try
            Next
            retval = "0"
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            retval = "-1"
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' Opens CommandLine through the shell with the "open" verb, so it can name a document as well
    ''' as an executable. Unlike StartWelroVan, it records no process id and runs from this
    ''' program's own folder. Returns "0" or "-1".
    ''' </summary>
    Private Function StartViewer(ByVal CommandLine As String, ByVal myparameters As String) As String
        Dim retval As String

        'Start a new instance of the application.
        Dim myProcess As Process
        Dim NewProcessInfo As ProcessStartInfo
        Dim CStringStartupLocation As String
        Dim test As String
        Try
            myProcess = New Process

            NewProcessInfo = myProcess.StartInfo
            CStringStartupLocation = CommandLine
            Dim buffer As New StringBuilder(255)


            NewProcessInfo.UseShellExecute = True
            NewProcessInfo.CreateNoWindow = False
            NewProcessInfo.FileName = CStringStartupLocation


            NewProcessInfo.Verb = "open"


            NewProcessInfo.WorkingDirectory = My.Application.Info.DirectoryPath
            NewProcessInfo.Arguments = myparameters


            myProcess = Process.Start(NewProcessInfo)

            retval = "0"
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            retval = "-1"
        End Try

        Return retval
    End Function
#End Region

#Region "Device Change Events"

    ''' <summary>
    ''' Watches one window message and, for the two wParam values marked insertion and removal,
    ''' reads the Int32 at byte offset 4 of the structure LParam points to. Every message, this one
    ''' included, still reaches MyBase.WndProc, so normal form handling continues.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef M As Message)


        If (M.Msg = &H219) Then


            Dim i As New IntPtr(0)

            i = M.WParam
            If i = New IntPtr(&H8000) Then 'Insertion
                Dim headerSize As Integer = ReadInt32(M.LParam, 4)

            ElseIf i = New IntPtr(&H8004) Then 'Removal
                Dim headerSize As Integer = ReadInt32(M.LParam, 4)

            End If
        End If


        MyBase.WndProc(M)


    End Sub

    ''' <summary>
    ''' Asks Windows to send notifications for devices of the GUID_CDC_ARRIVAL interface class to
    ''' the window hwnd.
    ''' </summary>
    Public Sub RegisterDeviceNotifications(ByVal hwnd As System.IntPtr)
        Dim deviceInterface As New DEV_BROADCAST_DEVICEINTERFACE()

        Dim size As Integer

        'Now I register the deviceChange notifications
        'I check the interface type and also subscribe
        'for notifications in the handle of the app MainWindow (this).
        size = Marshal.SizeOf(deviceInterface)


        ' dbcc_size must hold the marshalled size computed above, since the receiving API reads
        ' the structure length from it.
        deviceInterface.dbcc_size = CType(size, UInteger)
        deviceInterface.dbcc_devicetype = 5


        deviceInterface.dbcc_reserved = 0


        deviceInterface.dbcc_classguid = GUID_CDC_ARRIVAL


        'Managed to unmanaged call.
        Dim buffer As IntPtr = New IntPtr(0)
        'Allocate some space in the unmanaged memory space for our struct
        buffer = Marshal.AllocHGlobal(size)
        'Copy the class to the unmanaged memory.
        Marshal.StructureToPtr(deviceInterface, buffer, True)


        Dim result As IntPtr = New IntPtr(0)
        result = RegisterDeviceNotification(hwnd, buffer, 4)


    End Sub

#End Region


   
#End Region


#Region "Device Enumeration Methods"

    ''' <summary>
    ''' Maps the numeric sPID to a list-group header. Only the ids in the second Case get the
    ''' channel-stretch header; every other id, listed or not, gets the non-channel-stretch header.
    ''' For example, 8200 gives CHANNELSTRETCH_LIST_GROUP_HEADER, while 4352 or an unlisted 1234
    ''' gives NON_CHANNELSTRETCH_LIST_GROUP_HEADER.
    ''' </summary>
    Private Function GetGroupLabel(ByVal sPID As Integer) As String
        Select Case sPID
            Case 4352, 4368, 8452, 8456, 8544
                Return NON_CHANNELSTRETCH_LIST_GROUP_HEADER
            Case 4384, 8200, 8457, 16392, 16648, 4624, 18309, 20744, 16904, 18192, 18200, 18224
                Return CHANNELSTRETCH_LIST_GROUP_HEADER
            Case Else
                Return NON_CHANNELSTRETCH_LIST_GROUP_HEADER
        End Select
    End Function

#End Region


     

End Class
