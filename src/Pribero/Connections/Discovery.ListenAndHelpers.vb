' Discovers acquisition hardware in two ways. ListenUDP listens for UDP broadcasts from network
' units and adds each newly seen sender to a shared list. GetLibUSBDevices walks WMI USB
' controller-device associations and the named-pipe namespace to build a dictionary of vendor 0683
' USB devices. ListenUDP uses GetBytesAfterSignature to locate six bytes in each datagram and
' ConvertMacToString to turn them into a MAC string. GetLibUSBDevices calls GetListOfPipes to
' decide whether each device is available, and DiscoverModel filters DiscoverAll results by model
' type. Most failures are written to the log through the shared logText and logFileName, and the
' method then returns Nothing, an empty string or -1.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Management
#End Region

Namespace Pribero.Connections
Partial Public NotInheritable Class Discovery

#Region "Privates"

    ''' <summary>
    ''' XPort adapters heard by ListenUDP, probed by DiscoverLocalXPORT.
    ''' </summary>
    Private Shared deviceBroadcasts As New List(Of TCPConnection)

    ''' <summary>
    ''' Blocks forever receiving broadcasts on ep's port, so it must run on its own thread. Each
    ''' datagram of 30 or more bytes yields a MAC address, and a sender whose MAC is not yet in
    ''' deviceBroadcasts is appended as a DI710-typed TCPConnection carrying the sender's IP.
    ''' </summary>
    Private Shared Sub ListenUDP(ByVal ep As IPEndPoint)
        ' An alias for the shared list, so additions are visible to every reader of
        ' deviceBroadcasts.
        Dim _IPList As List(Of TCPConnection) = deviceBroadcasts
        'Creating a udp datagramsocket for reading the broadcastmessages 
        Dim FTDIPointOfCall() As Byte = {&H0, &H0, &H0, 247}
        Dim udpListener As UdpClient
        Dim EndPont As IPEndPoint
        Dim sFTDIPointOfCall As String
        Dim macByte() As Byte

        Try
            ' The loop has no exit condition; only an exception leaves it, and the catch below
            ' then ends the sub, so listening stops after the first failure.
            Do  'if the program is working always need to have connections to device
                sFTDIPointOfCall = ""
                ' Receive overwrites this endpoint with the sender's address, which becomes the
                ' new connection's IP.
                EndPont = New IPEndPoint(IPAddress.Any, ep.Port)
                udpListener = New UdpClient()

                ' ReuseAddress must be set before Bind so that rebinding the same port on every
                ' pass, or alongside other sockets on that port, does not fail with
                ' address-in-use.
                udpListener.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                udpListener.Client.Bind(ep)

                Dim inBuffer() As Byte = udpListener.Receive(EndPont)
                ' The socket is closed after one datagram and a new one is created on the next
                ' pass.
                udpListener.Close()

                If inBuffer.Count >= 30 Then
                    ' Takes the 6 bytes that start 20 bytes past the end of the signature 00 00 00
                    ' F7. A result too short for the buffer comes back as Nothing, and
                    ' ConvertMacToString then returns an empty string.
                    macByte = GetBytesAfterSignature(inBuffer, FTDIPointOfCall, 20, 6)

                    sFTDIPointOfCall = ConvertMacToString(macByte)

                    ' Linear duplicate check by MAC string, so one entry is kept per MAC even when
                    ' a unit broadcasts repeatedly or changes IP.
                    Dim Exiest As Boolean = False
                    For Each TcpFolder As TCPConnection In _IPList
                        If TcpFolder.MACAddress = sFTDIPointOfCall Then
                            Exiest = True
                        End If
                    Next

                    If Not Exiest Then
                        Dim tcp As New TCPConnection(GetType(Devices.DI710))
                        tcp.IPAddress = EndPont.Address.ToString
                        tcp.MACAddress = sFTDIPointOfCall

                        _IPList.Add(tcp)
                    End If
                Else
                End If
            Loop

        Catch ex As Exception
            ' Logged only; after this the sub returns and no more broadcasts are collected.
            logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim myerr As String = ex.Message
        End Try

        'Code that discover DI-710 and DI-718 unit that are sending broadcast UDP packets. Covered by ListenUDP.

    End Sub

    ''' <summary>
    ''' Finds the first run of bytes equal to signature in inBuffer, then copies length bytes
    ''' starting offset bytes after the signature's last byte. Returns Nothing when the buffer is
    ''' too short for that copy or when anything throws.
    ''' </summary>
    Private Shared Function GetBytesAfterSignature(inBuffer() As Byte, signature() As Byte, offset As Integer, length As Integer) As Byte()
        Try
            Dim signatureIndex As Integer = 0
            Dim signatureByte As Byte = signature(0)
            Dim signatureFound As Boolean = False
            ' Sized to length. It is replaced by Nothing below if the copy would run past the
            ' buffer.
            Dim returnBytes() As Byte = New Byte(length - 1) {}

            Dim firstLoopEnd As Integer = inBuffer.Count - 1
            ' signatureIndex counts how many signature bytes have matched so far, and
            ' signatureByte is the next byte that must match.
            For inBufferIndex As Integer = 0 To firstLoopEnd 'eventually will reach a match in the array or reach end of array
                If signatureByte = inBuffer(inBufferIndex) Then
                    signatureFound = True 'found the first byte of the signature
                    signatureIndex += 1 'need to check for subsequent bytes of the signature
                    If signatureIndex = signature.Length Then 'found the end of the signature
                        ' signatureIndex is reused from here on to hold the buffer index of the
                        ' signature's last byte.
                        signatureIndex = inBufferIndex 'save where the end of the signature is
                        Exit For
                    End If
                    signatureByte = signature(signatureIndex)
                Else
                    ' A mismatch after a partial match restarts matching from signature(0). The
                    ' mismatching byte itself is not compared again.
                    If signatureFound Then 'found a partial match, but reached a value that did not match
                        signatureFound = False 'Currently not a partial or full match of the signature
                        signatureIndex = 0
                        signatureByte = signature(0)
                    End If
                End If
            Next

            ' Converts the end index into the copy start. For example, a signature ending at index
            ' 9 with offset 20 gives start 30, so a 6-byte copy needs at least 36 bytes and takes
            ' bytes 30 to 35. If the signature never fully matched, the value used here is the
            ' partial match count rather than an index.
            signatureIndex = signatureIndex + offset + 1
            ' Bounds check that keeps BlockCopy from throwing on short packets.
            If inBuffer.Count >= signatureIndex + length Then
                Buffer.BlockCopy(inBuffer, signatureIndex, returnBytes, 0, length)
            Else
                returnBytes = Nothing
            End If


            Return returnBytes
        Catch ex As Exception
            logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Formats the first six bytes as uppercase two-digit hex separated by colons. For example, {1,
    ''' &amp;H2A, 0, &amp;HFF, 3, &amp;H10} gives "01:2A:00:FF:03:10". A Nothing or shorter array
    ''' throws inside the Try, which makes the result an empty string.
    ''' </summary>
    Private Shared Function ConvertMacToString(_MacByte() As Byte) As String
        Try
            Dim _Mac As String = ""
            ' Bytes 0 to 4 each get a trailing colon, and byte 5 is appended alone so the string
            ' does not end with a colon.
            For x As Integer = 0 To 4
                _Mac = _Mac + _MacByte(x).ToString("X2") + ":"
            Next
            _Mac = _Mac + _MacByte(5).ToString("X2")
            ConvertMacToString = _Mac
        Catch ex As Exception
            logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
            SaveToLogFile(logFileName, logText)
            ConvertMacToString = ""
        End Try
    End Function

    ''' <summary>
    ''' Runs a full DiscoverAll and keeps each result whose ModelType equals the given Type.
    ''' </summary>
    Public Function DiscoverModel(model As Type) As IConnection()

        Dim l As New List(Of IConnection)

        For Each device As Devices.IDevice In DiscoverAll()
            ' Each IDevice is viewed through its IConnection interface so ModelType can be read.
            Dim connect As IConnection = device

            If connect IsNot Nothing Then
                If connect.ModelType = model Then
                    l.Add(connect)
                End If
            End If
        Next

        ' Callers get Nothing rather than an empty array when no device matches, so they must test
        ' for Nothing before using the result.
        If l.Count = 0 Then Return Nothing
        Return l.ToArray
    End Function
    Public Function DiscoverSerial(SerialNumber As String) As IConnection

        For Each device As Devices.IDevice In DiscoverAll()

            Dim connect As IConnection = device

            If connect IsNot Nothing Then
            End If

        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Clears LibUSBdevices and refills it with vendor 0683 USB devices found through WMI, keyed by
    ''' their 8-hex-digit location value. Returns 0 on success and -1 when a PID or closing quote is
    ''' missing or an unexpected exception occurs. On those -1 paths the dictionary is left empty.
    ''' </summary>
    Private Shared Function GetLibUSBDevices(ByRef LibUSBdevices As Dictionary(Of String, LibUSBDeviceInfo)) As Integer
        Try

            Dim USB_Pipename As String = ""
            Dim USB_Antecedent As String = ""
            Dim USB_SymbolicBus As String = ""
            Dim USB_LocationInfo As String = ""
            Dim USB_GUID As String = ""
            Dim USB_PipePosition As Integer = -1
            Dim sPID As String = ""
            Dim pipelist As New List(Of String)
            Dim devloc As New LibUSBDeviceInfo
            Dim foreachlooped As Integer = 0
            Dim namecoll As Integer = 0
            Dim checkmanage As Boolean = True

            Dim sortdevices As New Dictionary(Of Integer, LibUSBDeviceInfo)
            Dim previousitem As Integer = 0
            Dim sortcount As Integer
            Dim sortnum As Integer = 0
            Dim regisindex As Integer = 0
            Dim rValue As Integer
            Dim myDeviceCollection As ManagementObjectCollection
            Dim USBControllerCollection As ManagementObject
            ' The dictionary is filled only after enumeration finishes, so any early return leaves
            ' it empty.
            LibUSBdevices.Clear()
            Dim myDeviceClass As New ManagementClass("Win32_USBControllerDevice")
            If debugLevel And 0 Then
                MsgBox("myDeviceClass.GetInstances")
            End If
            ' Retries GetInstances until it succeeds, pumping window messages between tries. A
            ' query that keeps failing therefore keeps this call looping.
            While foreachlooped = 0
                Try
                    myDeviceCollection = myDeviceClass.GetInstances
                    foreachlooped = 1
                Catch ex As Exception
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    System.Windows.Forms.Application.DoEvents()
                    foreachlooped = 0
                End Try
            End While
            myDeviceClass = Nothing
            If debugLevel And 0 Then
                MsgBox("myManagementDevices.GetEnumerator")
            End If
            Dim USBDevices As ManagementObjectCollection.ManagementObjectEnumerator = myDeviceCollection.GetEnumerator
            If debugLevel And 0 Then
                MsgBox("System.IO.Directory.GetFiles")
            End If
            ' Pipe names are collected once up front and matched against every device's location
            ' below.
            rValue = GetListOfPipes(pipelist)
            If debugLevel And 0 Then
                Dim pipeitemlist As String = ""
                For piplst As Integer = 0 To pipelist.Count - 1
                    pipeitemlist = pipeitemlist & pipelist.Item(piplst).ToString & vbCr
                Next
                MsgBox(pipeitemlist)
            End If
            If debugLevel And 0 Then
                MsgBox("number of pipes = " & pipelist.Count.ToString)
            End If
            checkmanage = True
            ' A failed MoveNext is logged and the loop tries MoveNext again.
            While checkmanage
                Try
                    checkmanage = USBDevices.MoveNext
                    If Not checkmanage Then
                        Exit While
                    End If
                Catch ex As Exception
                    logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    Continue While
                End Try

                USBControllerCollection = USBDevices.Current
                ' The Dependent reference is the device-side object path; every later string
                ' search runs on it.
                USB_Antecedent = CStr(USBControllerCollection.Item("Dependent"))
                Dim devprops As PropertyDataCollection.PropertyDataEnumerator = USBControllerCollection.Properties().GetEnumerator
                While (devprops.MoveNext())
                    Dim myproperty = devprops.Current
                    Dim myName As String = CStr(myproperty.Name)
                    Dim myValue As String = CStr(myproperty.Value)
                    Dim combined As String = myName & "   " & myValue
                    USB_Pipename = combined
                End While
                USBControllerCollection.Get()
                ' FTDIBUS devices are passed over here; only paths containing VID_0683 are parsed
                ' further.
                USB_PipePosition = USB_Antecedent.IndexOf("FTDIBUS")
                If USB_PipePosition > -1 Then
                    'USB_PipePosition contains the starting point of "FTDIBUS"
                    USB_PipePosition = 0
                Else
                    'USB_PipePosition contains the starting point of the vid 
                    'The next string will contain properties on the device and starts the usb management device collection
                    USB_PipePosition = USB_Antecedent.IndexOf("VID_0683")
                    If USB_PipePosition > -1 Then
                        'Debug the EnumInfo properties
                        Try
                            Dim devprops2 As PropertyDataCollection.PropertyDataEnumerator = USBControllerCollection.Properties().GetEnumerator
                            While (devprops2.MoveNext())
                                Dim myproperty = devprops2.Current
                                Dim myName As String = CStr(myproperty.Name)
                                Dim myValue As String = CStr(myproperty.Value)
                                Dim combined As String = myName & "   " & myValue
                                USB_Pipename = combined
                            End While

                            ' The device path is logged only while logFileDiscoverCount is zero.
                            If logFileDiscoverCount = 0 Then
                                logText = "Pipe:  " & USB_Antecedent
                                SaveToLogFile(logFileName, logText)
                            End If
                            If debugLevel And 0 Then
                                MsgBox("device name  " & USB_Antecedent)
                            End If
                            ' The Antecedent reference (the controller side) is stored in the
                            ' device info as its GUID string.
                            USB_GUID = CStr(USBControllerCollection.Item("Antecedent"))
                            '********************************************************************
                            'USB\VID_0683&PID_2160\12835 This is a DI-800_USB
                            'USB\VID_0683&PID_2108&MI_00\11AC (Data on Ep 4/5/6-7)  This is a DI-2108_USB
                            '********************************************************************
                            rValue = USB_Antecedent.IndexOf("PID_", USB_PipePosition)
                            ' The PID is the four characters after "PID_". For
                            ' "USB\VID_0683&PID_2160\12835" it is "2160". A missing PID aborts the
                            ' whole scan with -1.
                            If rValue >= 0 Then
                                sPID = USB_Antecedent.Substring(rValue + 4, 4)
                            Else
                                Return -1
                            End If

                            'Skip if this is not a pipe device
                            rValue = USB_Antecedent.IndexOf("\\", rValue)
                            ' In the WMI object path each backslash appears doubled, so this finds
                            ' the separator before the instance part. An instance part that
                            ' contains "&" is skipped, as is a path with no separator.
                            If rValue > -1 Then
                                Dim x As Integer = USB_Antecedent.IndexOf("&", rValue)
                                If x > -1 Then
                                    'Do not get Endpoint on 2108 yet, since I do not find serial number in pipes
                                    Continue While
                                End If
                            Else
                                Continue While
                            End If

                            ' The instance part must contain "_". The 8 characters after the
                            ' doubled backslash become the location info, and the text from that
                            ' underscore to the next double quote becomes the model name. For
                            ' example, a tail of \\00112233_XYZ" gives location "00112233" and
                            ' model "XYZ".
                            USB_PipePosition = USB_Antecedent.IndexOf("_", rValue)
                            If USB_PipePosition >= 0 Then
                                USB_LocationInfo = CStr(USB_Antecedent.Substring(rValue + 2, 8))
                                devloc = New LibUSBDeviceInfo(USB_Antecedent, USB_GUID, USB_LocationInfo)

                                rValue = USB_Antecedent.IndexOf("""", USB_PipePosition)
                                If rValue >= 0 Then
                                    USB_SymbolicBus = USB_Antecedent.Substring(USB_PipePosition + 1, (rValue - USB_PipePosition - 1))
                                Else
                                    Return -1
                                End If
                            Else
                                USB_PipePosition = 0
                                Continue While
                            End If
                            'Set the registry index number
                            devloc.RegistryIndex = regisindex
                            ' Registry indexes are assigned 0, 1, 2 and so on, in enumeration
                            ' order, to devices that reach this point.
                            regisindex += 1
                            'Set the model name
                            devloc.ModelName = USB_SymbolicBus
                            devloc.PID = sPID
                            ' Group name and label are derived from the PID; the group name also
                            ' uses the controller name held in devloc.
                            devloc.GroupName = GetGroupName(sPID, devloc.ControllerName)
                            devloc.GroupLabel = GetGroupLabel(sPID)
                            'Determine if device is available
                            Dim availableChan As Integer = 0      'Set this initially to zero
                            ' The device counts as available (status 1) if any pipe name contains
                            ' "pipe\" followed by its location or equals the location exactly.
                            ' Otherwise its status stays 0.
                            For Each item In pipelist
                                If item.IndexOf("pipe\" & USB_LocationInfo) > -1 Then
                                    availableChan = 1  'from again if connected
                                    Exit For
                                End If
                            Next
                            For Each item In pipelist
                                If item = USB_LocationInfo Then
                                    'device Open in the app
                                    availableChan = 1  'No longer Busy
                                    Exit For
                                End If
                            Next

                            devloc.Status = availableChan
                            'Add to the device list
                            namecoll = Val("&H" & USB_LocationInfo)
                            ' The location is parsed as hex, so "0000001A" becomes 26. A second
                            ' device with the same value makes Add throw; the inner catch logs it
                            ' and that device is dropped.
                            sortdevices.Add(namecoll, devloc)
                        Catch ex As Exception
                            logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                            SaveToLogFile(logFileName, logText)
                        End Try
                    End If
                End If
            End While

            previousitem = 0
            sortcount = 1
            ' Descending order followed by Reverse gives ascending keys.
            For Each sortitem In sortdevices.OrderByDescending(Function(item) item.Key).Reverse
                namecoll = sortitem.Key
                ' Compares the previous key with the current key minus a run counter. With keys
                ' 16, 17 and 18, key 16 is added as "00000010". Key 17 matches, is appended to the
                ' serial list of the first dictionary entry and raises the counter to 2. Key 18
                ' does not match because 17 is not 16, so it starts a new entry.
                If previousitem = (namecoll - sortcount) Then
                    ' Keys(0) is the first entry in the dictionary. If the very first key is 1, 0
                    ' equals 1 minus 1, the dictionary is still empty here, and the outer catch
                    ' returns -1.
                    Dim uselib As String = LibUSBdevices.Keys(0)
                    LibUSBdevices.Item(uselib).SerialNumber.Add(namecoll.ToString("X8"))
                    sortcount += 1
                Else
                    ' Keys are written as 8 uppercase hex digits, matching the padded location
                    ' format.
                    LibUSBdevices.Add(namecoll.ToString("X8"), sortitem.Value)
                    sortcount = 1
                End If
                previousitem = namecoll
            Next

            USB_Pipename = ""
            USBControllerCollection.Dispose()
            pipelist = Nothing
            devloc = Nothing
            myDeviceCollection.Dispose()
            USBDevices.Dispose()
            ' 0 means the scan finished; an empty dictionary is still a success.
            Return 0
        Catch ex As Exception
            logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Fills myList with names from the named-pipe namespace by using the Win32 FindFirstFile,
    ''' FindNextFile and FindClose calls. Returns 0 even when nothing is found and -1 only when an
    ''' unexpected exception reaches the outer catch.
    ''' </summary>
    Private Shared Function GetListOfPipes(ByRef myList As List(Of String)) As Integer
        Try
            ' The list is cleared first, so on failure the caller sees it empty rather than
            ' holding stale names.
            myList.Clear()
            Dim myFileData As WIN32_FIND_DATA
            myFileData = New WIN32_FIND_DATA
            Dim pipe As String = ""
            'Will return a list of Pipes when clear. Seem to be first come first go.
            If debugLevel And 0 Then
                For i As Integer = 0 To myList.Count - 1
                    MsgBox(myList.Item(i).ToString)
                Next
            End If
            Dim hFind As Integer
            ' Builds the pattern \\.\pipe\*, which lists every named pipe on the local machine.
            Dim Filter2 As String = "\\" & "." & "\pipe\" & "*"
            Try
                hFind = FindFirstFile(Filter2, myFileData)
            Catch ex As Exception
                logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try
            ' -1 is INVALID_HANDLE_VALUE, returned when the search cannot start. The list then
            ' stays empty.
            If hFind <> -1 Then
                Dim i1 As Integer = hFind
                ' FindNextFile returns zero when no more entries remain. The name currently in
                ' myFileData is appended after each call, including the call that returns zero.
                While i1 <> 0
                    Try
                        i1 = FindNextFile(hFind, myFileData)
                    Catch ex As Exception
                        logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                    End Try
                    pipe = myFileData.cFileName
                    myList.Add(pipe)
                End While
                ' Releases the search handle; it is reached only when FindFirstFile returned a
                ' valid handle.
                FindClose(hFind)
            Else
            End If
            Return 0
        Catch ex As Exception
            logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return -1
        End Try
    End Function

#End Region

#Region "Model and Series"

    ''' <summary>
    ''' Gets the model and series name based on the PID.
    ''' </summary>
    ''' <param name="sPID">A character string with the product ID of the device</param>
    Private Shared Function GetModelNumber(ByVal sPID As String) As String
        ' Starts empty so that the catch returns an empty string if anything fails before a name
        ' is assigned.
        Dim Number As String = ""
        Try
            ' Compares the PID as text, so "0719" would not match "719". Several PIDs share a
            ' name: "2108" and "2160" both give "DI-2108", and many map to "DI-4x08".
            Select Case sPID

                Case "710"
                    Number = "DI-710"
                Case "718"
                    Number = "DI-718"
                Case "719"
                    Number = "DI-718Bx"
                Case "1450"
                    Number = "DI-145"
                Case "1490"
                    Number = "DI-149"
                Case "1550"
                    Number = "DI-155"
                Case "1551"
                    Number = "DI-155"
                Case "1480"
                    Number = "DI-148"
                Case "1481"
                    Number = "DI-148"
                Case "2450"
                    Number = "DI-245"
                Case "1100"
                    Number = "DI-1100"
                Case "1110"
                    Number = "DI-1110"
                Case "1120"
                    Number = "DI-4x08"
                Case "2008"
                    Number = "DI-2008"
                Case "2104"
                    Number = "DI-2104"
                Case "2108"
                    Number = "DI-2108"
                Case "2160"
                    Number = "DI-2108"
                Case "2109"
                    Number = "DI-2108P"
                Case "4008"
                    Number = "DI-4x08"
                Case "4108"
                    Number = "DI-4x08"
                Case "1210"
                    Number = "DI-4x08"
                Case "4785"
                    Number = "DI-4x08"
                Case "5108"
                    Number = "DI-4x08"
                Case "4208"
                    Number = "DI-4x08"
                Case "4710"
                    Number = "DI-4x08"
                Case "4718"
                    Number = "DI-4x08"
                Case "4730"
                    Number = "DI-4x08"
                ' Unknown PIDs fall back to "DI-" plus the PID text, for example "9999" gives
                ' "DI-9999".
                Case Else
                    Number = "DI-" & sPID
            End Select
            Number = Number
            Return Number
        Catch ex As Exception
            logText = "Error in " + ex.TargetSite.Name + vbCrLf + ex.Message + vbCrLf + ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return Number
        End Try
    End Function

#End Region

End Class
End Namespace
