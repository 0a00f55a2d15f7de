Imports System.Collections.Generic
Imports System.Management
Imports System.Threading
Imports System.Text
Imports System.Net
Imports System.Net.Sockets


Namespace Pribero.Connections

Partial Public NotInheritable Class Discovery

#Region "X-Series Discovery"


    ''' <summary>
    ''' Probes one discovery responder over TCP port 10001. A0 must answer "pribero" (any case), A1
    ''' gives the model, and NZ gives the serial. Returns the created device, or Nothing if the
    ''' probe stops early.
    ''' </summary>
    Public Function UpdateXPORT(ByVal epXPORT As IPEndPoint) As Devices.IDevice
        'Used for X-Series instruments

        'Attempt to connect and send a few test commands
        Dim xport As Pribero.Devices.IDevice
        Dim testDI710 As Object
        Dim strCommand As String
        Dim swt As New Stopwatch
        Dim testCon As TCPConnection = Nothing

        Try

            ' Progress lines are written only while logFileDiscoverCount is zero. Errors in the
            ' Catch are always written.
            If logFileDiscoverCount = 0 Then
                logText = "Start UpdateXPORT to determine if " & epXPORT.Address.ToString & " is a PRIBERO device."
                SaveToLogFile(logFileName, logText)
            End If

            ' The probe connection is typed DI710 whatever model answers. The real model type is
            ' chosen only after A1.
            testCon = New TCPConnection(GetType(Devices.DI710))
            testCon.IPAddress = epXPORT.Address.ToString        'Force connection to connection to xport endpoint.
            testCon.Port = 10001                                'xport listens on 10001 for A0 and A1 commands
            swt.Restart()
            testCon.Connect()                                   'Try to connect with xport

            If testCon.IsConnected = False Then                 'Check if xport connection was a success
                testCon = Nothing                               'If xport connection failed cleanup and exit function
                swt.Stop()
                Return Nothing
            End If

            ' Each command is a zero byte followed by two ASCII letters. ASCII gives one byte per
            ' character, so strCommand.Length is the byte count: 3 here.
            strCommand = Chr(0) & "A0"

            testCon.Write(Encoding.ASCII.GetBytes(strCommand), 0, strCommand.Length)
            swt.Restart()
            ' Polls in 10 ms steps until 7 bytes arrive or 50 ms pass, so the wait can reach about
            ' 60 ms.
            Do While testCon.Available < 7 And swt.ElapsedMilliseconds < 50
                Thread.Sleep(10)
            Loop
            swt.Stop()

            Dim bytesToRead As Integer = testCon.Available
            ' A short or missing A0 reply ends the probe and returns Nothing, since xport is still
            ' unassigned.
            If bytesToRead < 7 Then Exit Function

            swt.Restart()
            ' A VB array declared with upper bound n has n + 1 elements. Read fills only the first
            ' Available bytes, and the last element stays zero.
            Dim bytesA0Reply(testCon.Available) As Byte
            Dim bytesRead As Integer = testCon.Read(bytesA0Reply, 0, testCon.Available)
            Dim A0Reply() As Byte = GetBytesAfterSignature(bytesA0Reply, Encoding.ASCII.GetBytes("A0"), 0, 7)
            Dim A0Reply1 As String = Encoding.ASCII.GetString(A0Reply)

            ' LCase makes the maker check ignore case.
            If LCase(A0Reply1) = "pribero" Then                               'Instrument is a PRIBERO instrument!
                If logFileDiscoverCount = 0 Then
                    logText = "Device at " & testCon.IPAddress & " is a PRIBERO device."
                    SaveToLogFile(logFileName, logText)
                End If
                strCommand = Chr(0) & "A1"

                testCon.Write(Encoding.ASCII.GetBytes(strCommand), 0, strCommand.Length)
                swt.Restart()
                Do While testCon.Available < 6 And swt.ElapsedMilliseconds < 50
                    Thread.Sleep(10)
                Loop
                If testCon.Available < 6 Then Exit Function

                bytesToRead = testCon.Available
                ReDim bytesA0Reply(testCon.Available)
                bytesRead = testCon.Read(bytesA0Reply, 0, testCon.Available)
                A0Reply = GetBytesAfterSignature(bytesA0Reply, Encoding.ASCII.GetBytes("A1"), 0, 4)
                A0Reply1 = Encoding.ASCII.GetString(A0Reply)

                Dim newXport As System.Type = Nothing
                newXport = GetType(Devices.DI710)                                   'Lets try to instantiate xport class
                ' The device gets its own connection with the probe's address, MAC and port.
                ' testCon is disconnected below, and newTestCon is not opened here.
                Dim newTestCon As New TCPConnection(newXport)
                newTestCon.IPAddress = testCon.IPAddress
                newTestCon.MACAddress = testCon.MACAddress
                newTestCon.Port = testCon.Port
                ' The model class name is built from the A1 reply. Example: a reply of "x710"
                ' takes Substring(1, 3) = "710" and gives
                ' WindowsApplication1.Pribero.Devices.DI710. A reply shorter than 4 characters
                ' throws here, and the outer Catch logs it.
                Dim A0ReplyEdit As String = "WindowsApplication1.Pribero.Devices.DI" & A0Reply1.Substring(1, 3)

                Dim DItest() As Object = {newTestCon}
                Try
                    ' Type.GetType returns Nothing for an unknown model name, and CreateInstance
                    ' then throws. The empty Catch swallows this and leaves testDI710 unset. The
                    ' class must have a constructor that takes a single TCPConnection.
                    testDI710 = Activator.CreateInstance(System.Type.GetType(A0ReplyEdit), DItest)
                Catch
                End Try
                ' TypeOf on Nothing is False, so a failed creation and a class that does not
                ' implement IDevice both end the probe here.
                If TypeOf (testDI710) Is Devices.IDevice Then
                    strCommand = testDI710.ToString
                Else
                    Exit Function
                End If
                ' testDI710 is declared Object, so Status and SerialNumber are resolved at run
                ' time. This needs Option Strict Off.
                testDI710.Status = UsbLibrary.DeviceNotifier.DeviceType.XPORT        'Inform testDI710 that it is connected through xport
                strCommand = Chr(0) & "NZ"                              'Get serial number

                testCon.Write(Encoding.ASCII.GetBytes(strCommand), 0, strCommand.Length)
                swt.Restart()
                Do While testCon.Available < 10 And swt.ElapsedMilliseconds < 50
                    Thread.Sleep(10)
                Loop
                If testCon.Available < 10 Then Exit Function

                bytesToRead = testCon.Available
                ReDim bytesA0Reply(testCon.Available)
                bytesRead = testCon.Read(bytesA0Reply, 0, testCon.Available)
                A0Reply = GetBytesAfterSignature(bytesA0Reply, Encoding.ASCII.GetBytes("NZ"), 0, 8)
                A0Reply1 = Encoding.ASCII.GetString(A0Reply)

                testDI710.SerialNumber(0) = A0Reply1
                ' Only the probe connection is closed. The device keeps newTestCon.
                testCon.Disconnect()
                If logFileDiscoverCount = 0 Then
                    logText = "Device at " & testCon.IPAddress & " has serial number: " & testDI710.SerialNumber(0)
                    SaveToLogFile(logFileName, logText)
                End If
                xport = CType(testDI710, Devices.IDevice)
                testCon = Nothing
            Else
                If logFileDiscoverCount = 0 Then
                    logText = "Device at " & testCon.IPAddress & " is not a PRIBERO device."
                    SaveToLogFile(logFileName, logText)
                End If
            End If

            ' This runs on both branches. A responder that is not a PRIBERO device still adds an
            ' entry, with xport Nothing, and counts toward the total DiscoverXPORT waits for. The
            ' early Return and Exit Function paths add nothing.
            SyncLock xportList
                xportList.Add(xport)
            End SyncLock

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        Finally
            If testCon IsNot Nothing AndAlso testCon.IsConnected Then testCon.Disconnect()
        End Try

        Return xport
    End Function

    ''' <summary>
    ''' Broadcasts discovery, collects responders for 200 ms, and probes each one on its own thread
    ''' with UpdateXPORT. It then waits up to 200 ms for the results and returns the shared
    ''' xportList. This method never clears that list, so entries from earlier calls remain in it.
    ''' </summary>
    Public Function DiscoverXPORTnew() As List(Of Devices.IDevice)
        'Look for all xport instruments at the current subnet.

        Dim udpBroadcast As New IPEndPoint(IPAddress.Any, 16242)    'Use this to create a server receiving socket. Don't care which port it uses.

        Dim discoveryBytes As String = Chr(0) & Chr(0) & Chr(0) & Chr(0) & "," & udpBroadcast.Port.ToString

        Dim iBytesLen As Integer = Len(Chr(0) & Chr(0) & Chr(0) & Chr(0))
        Dim sendBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(Chr(0) & Chr(0) & Chr(0) & Chr(0)) 'Used if you want to send raw bytes instead of string.
        sendBytes(3) = &HF6

        Dim sendSocket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        Dim sendFrom As New IPEndPoint(IPAddress.Any, 0)                        'I don't think these send and receive case your pc to use all ports before repeat.
        Dim sendtoAddress As String = "255.255.255.255"                    'Send to all
        Dim defaultSendTo As New IPEndPoint(IPAddress.Parse(sendtoAddress), 30718)    'Send to xport's receive port.

        Dim sendLen As Integer = CInt(30718)
        Dim iBytes As Integer
        Dim instruments As New List(Of Devices.IDevice)
        Dim xportNames As New List(Of String)
        Dim xportEndPointList As New List(Of EndPoint)
        Dim newXport As Devices.IDevice
        Dim xportscanComplete As Boolean = False
        Dim RequestThreads() As List(Of Threading.Thread)
        Dim tList As New List(Of Threading.Tasks.Task)
        Dim MACaddress As String = ""
        Dim t As New IPEndPoint(IPAddress.Any, 16242)                              'The xport does not recognize request from all ports. It will respond only to request from port between 0 and 1024?

        sendSocket.EnableBroadcast = True

        Try

            Try

                Dim bytesMessage() As Byte         'Used to send  discovery message if required.
                discoveryBytes = Chr(0) & Chr(0) & Chr(0) & Chr(0)
                bytesMessage = Encoding.ASCII.GetBytes(discoveryBytes)
                ' Four Chr(0) encode to four zero bytes in ASCII, so the packet is three zero
                ' bytes followed by &HF6.
                bytesMessage(3) = &HF6

                ' Sending on an unbound socket binds it to a free local port. Replies come back to
                ' that port, which is why this same socket is polled below. A failed send is only
                ' logged, and the receive loop then finds nothing.
                sendSocket.SendTo(bytesMessage, defaultSendTo)
                If logFileDiscoverCount = 0 Then
                    logText = "Send discovery string to: " & defaultSendTo.Address.ToString & ":" & defaultSendTo.Port.ToString
                    SaveToLogFile(logFileName, logText)
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try


            'Discovery - Receive responses
            Dim delayT As Integer = 1000

            Dim listener As New IPEndPoint(IPAddress.Any, sendFrom.Port)             'The xport only sends data to port (30718)?


            'Discovery - Start xport discovery process.
            delayT = 200
            Dim swt As New Stopwatch
            swt.Restart()  'Total time available to find all xport device on the network.

            ' Busy-polls the socket with no sleep for the whole 200 ms window.
            Do While swt.ElapsedMilliseconds < delayT
                iBytes = sendSocket.Available

                If iBytes >= 30 Then       'Minimum  packet length is 34. Less if firmware < 2.923 
                    Dim messageBytes() As Byte
                    ReDim messageBytes(iBytes)
                    ' ReceiveFrom takes the endpoint ByRef and overwrites defaultSendTo with the
                    ' sender's address and port, so after the first reply it no longer holds the
                    ' broadcast address.
                    iBytes = sendSocket.ReceiveFrom(messageBytes, defaultSendTo)

                    ' IPEndPoint compares by address and port, so a sender that answers more than
                    ' once is listed only once.
                    If xportEndPointList.Contains(defaultSendTo) = False Then               'If we have a new endpoint.
                        xportEndPointList.Add(defaultSendTo)                                'Add new instrument endpoint to xportEndPointList.
                    End If
                End If

            Loop
            If logFileDiscoverCount = 0 Then
                logText = "Found " & xportEndPointList.Count & " xport devices."
                SaveToLogFile(logFileName, logText)
            End If

            'Discovery - Connect to each xport found in the previous step and obtain serial number.
            Dim updateLabelColor As Color = Form1.btnUpdateList.BackColor
            ' Update repaints at once. If this runs on the UI thread, the red color would
            ' otherwise not show until the method returns.
            Form1.btnUpdateList.BackColor = Color.Red       'Signal xport discovery in progress
            Form1.btnUpdateList.Update()

            ' Each EndPoint is an IPEndPoint, because ReceiveFrom filled the list.
            For Each ep As IPEndPoint In xportEndPointList
                Dim XPORTendPoint As Object = ep
                Try
                    ' Create a new, parameterized thread and start it. 
                    Dim t1 As New Thread(AddressOf UpdateXPORT)
                    t1.Start(XPORTendPoint)
                    ' Starts the probes 10 ms apart.
                    Thread.Sleep(10)
                    Dim xportListCount As Integer = xportList.Count
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try

            Next


            '---Verify that all xport devices have been added to xportList before exit.
            delayT = 200
            swt.Restart()   'Total time available to verify that all xport devices in xportList.

            ' The threads are not joined. A probe that finishes after this wait still adds to
            ' xportList, which is the list the caller already holds.
            Do While swt.ElapsedMilliseconds < delayT And xportscanComplete = False
                ' The check is >= because xportList may hold entries from earlier calls or Nothing
                ' entries.
                If xportList.Count >= xportEndPointList.Count Then      'Did all xports in xportEndPointList add their class to xportList?
                    xportscanComplete = True
                End If

                Thread.Sleep(10)
            Loop
            swt.Stop()
            swt = Nothing

            Form1.btnUpdateList.BackColor = updateLabelColor      'Signal xport discovery is done
            Form1.btnUpdateList.Update()

            'Cleanup
            sendSocket.Close()
            sendSocket = Nothing

            ' This returns the class-level list, not a copy.
            Return xportList

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            sendSocket.Close()
            ' The caller must handle Nothing, which is returned only when an exception escapes the
            ' inner handlers.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same steps as DiscoverXPORTnew: broadcast, 200 ms collection, one UpdateXPORT thread per
    ''' responder, then the shared xportList is returned.
    ''' </summary>
    Public Function DiscoverXPORT() As List(Of Devices.IDevice)
        'Look for all xport instruments at the current subnet.
        'Instrument returns ASCII data.

        Dim udpBroadcast As New IPEndPoint(IPAddress.Any, 16242)    'Use this to create a server receiving socket. Don't care which port it uses.

        Dim discoveryBytes As String = Chr(0) & Chr(0) & Chr(0) & Chr(0) & "," & udpBroadcast.Port.ToString

        Dim iBytesLen As Integer = Len(Chr(0) & Chr(0) & Chr(0) & Chr(0))
        Dim sendBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(Chr(0) & Chr(0) & Chr(0) & Chr(0)) 'Used if you want to send raw bytes instead of string.
        sendBytes(3) = &HF6

        Dim sendSocket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        Dim sendFrom As New IPEndPoint(IPAddress.Any, 0)                        'I don't think these send and receive case your pc to use all ports before repeat.
        Dim sendtoAddress As String = "255.255.255.255"                    'Send to all
        Dim defaultSendTo As New IPEndPoint(IPAddress.Parse(sendtoAddress), 30718)    'Send to xport's receive port.

        Dim sendLen As Integer = CInt(30718)
        Dim iBytes As Integer
        Dim instruments As New List(Of Devices.IDevice)
        Dim xportNames As New List(Of String)
        Dim xportEndPointList As New List(Of EndPoint)
        Dim newXport As Devices.IDevice
        Dim xportscanComplete As Boolean = False
        Dim RequestThreads() As List(Of Threading.Thread)
        Dim MACaddress As String = ""
        Dim t As New IPEndPoint(IPAddress.Any, 16242)                              'The xport does not recognize request from all ports. It will respond only to request from port between 0 and 1024?

        sendSocket.EnableBroadcast = True


        Try

            Try
                Dim bytesMessage() As Byte         'Used to send  discovery message if required.

                discoveryBytes = Chr(0) & Chr(0) & Chr(0) & Chr(0)
                bytesMessage = Encoding.ASCII.GetBytes(discoveryBytes)
                bytesMessage(3) = &HF6

                sendSocket.SendTo(bytesMessage, defaultSendTo)
                If logFileDiscoverCount = 0 Then
                    logText = "Send discovery string to: " & defaultSendTo.Address.ToString() & ":" & defaultSendTo.Port.ToString
                    SaveToLogFile(logFileName, logText)
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try

            'Discovery - Receive responses
            Dim delayT As Integer = 1000

            Dim listener As New IPEndPoint(IPAddress.Any, sendFrom.Port)             'The xport only sends data to port (30718)?


            'Discovery - Start xport discovery process.
            delayT = 200
            Dim swt As New Stopwatch
            swt.Restart()  'Total time available to find all xport device on the network.

            Do While swt.ElapsedMilliseconds < delayT
                iBytes = sendSocket.Available

                If iBytes >= 30 Then       'Minimum  packet length is 34. Less if firmware < 2.923 
                    Dim messageBytes() As Byte
                    ReDim messageBytes(iBytes)
                    ' ReceiveFrom replaces defaultSendTo with the sender's endpoint, and that
                    ' value becomes the list entry.
                    iBytes = sendSocket.ReceiveFrom(messageBytes, defaultSendTo)

                    If xportEndPointList.Contains(defaultSendTo) = False Then               'If we have a new endpoint.
                        xportEndPointList.Add(defaultSendTo)                                'Add new instrument endpoint to xportEndPointList.
                    End If
                End If
            Loop
            If logFileDiscoverCount = 0 Then
                logText = "Found " & xportEndPointList.Count & " xport devices."
                SaveToLogFile(logFileName, logText)
            End If

            'Discovery - Connect to each xport found in the previous step and obtain serial number.
            Dim updateLabelColor As Color = Form1.btnUpdateList.BackColor
            Form1.btnUpdateList.BackColor = Color.Red       'Signal xport discovery in progress
            Form1.btnUpdateList.Update()

            For Each ep As IPEndPoint In xportEndPointList
                Dim XPORTendPoint As Object = ep
                Try
                    ' Create a new, parameterized thread and start it. 
                    Dim t1 As New Thread(AddressOf UpdateXPORT)
                    t1.Start(XPORTendPoint)
                    Thread.Sleep(10)
                    Dim xportListCount As Integer = xportList.Count
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try

            Next


            '---Verify that all xport devices have been added to xportList before exit.
            delayT = 200
            swt.Restart()   'Total time available to verify that all xport devices in xportList.

            ' Probes still running after 200 ms keep adding to xportList after this method
            ' returns.
            Do While swt.ElapsedMilliseconds < delayT And xportscanComplete = False
                If xportList.Count >= xportEndPointList.Count Then      'Did all xports in xportEndPointList add their class to xportList?
                    xportscanComplete = True
                End If

                Thread.Sleep(10)
            Loop
            swt.Stop()
            swt = Nothing

            Form1.btnUpdateList.BackColor = updateLabelColor      'Signal xport discovery is done
            Form1.btnUpdateList.Update()

            'Cleanup
            sendSocket.Close()
            sendSocket = Nothing
            Return xportList

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            sendSocket.Close()
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Probes responders one at a time on this thread and returns a new list holding only the
    ''' devices created. The local xportList holds endpoints and hides the class member of the same
    ''' name, so the shared list is not touched.
    ''' </summary>
    Public Function DiscoverXPORT3() As List(Of Devices.IDevice)
        'Look for all xport instruments at the current subnet.
        'Instrument returns ASCII data.

        Dim udpBroadcast As New IPEndPoint(IPAddress.Any, 16242)    'Use this to create a server receiving socket. Don't care which port it uses.

        Dim discoveryBytes As String = Chr(0) & Chr(0) & Chr(0) & Chr(0) & "," & udpBroadcast.Port.ToString

        Dim iBytesLen As Integer = Len(Chr(0) & Chr(0) & Chr(0) & Chr(0))
        Dim sendBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(Chr(0) & Chr(0) & Chr(0) & Chr(0)) 'Used if you want to send raw bytes instead of string.
        sendBytes(3) = &HF6

        Dim sendSocket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        Dim sendFrom As New IPEndPoint(IPAddress.Any, 0)                        'I don't think these send and receive case your pc to use all ports before repeat.
        Dim sendtoAddress As String = "255.255.255.255"                    'Send to all
        Dim defaultSendTo As New IPEndPoint(IPAddress.Parse(sendtoAddress), 30718)    'Send to xport's receive port.

        Dim sendLen As Integer = CInt(30718)
        Dim iBytes As Integer
        Dim instruments As New List(Of Devices.IDevice)
        Dim xportList As New List(Of EndPoint)
        Dim testDI710 As Object
        Dim strCommand As String
        Dim xportNames As New List(Of String)

        Dim newXport As Devices.IDevice
        Dim MACaddress As String = ""
        Dim t As New IPEndPoint(IPAddress.Any, 16242)                              'The xport does not recognize request from all ports. It will respond only to request from port between 0 and 1024?

        sendSocket.EnableBroadcast = True


        Try

            Try
                Dim bytesMessage() As Byte         'Used to send  discovery message if required.

                discoveryBytes = Chr(0) & Chr(0) & Chr(0) & Chr(0)
                bytesMessage = Encoding.ASCII.GetBytes(discoveryBytes)
                bytesMessage(3) = &HF6

                sendSocket.SendTo(bytesMessage, defaultSendTo)
                If logFileDiscoverCount = 0 Then
                    logText = "Send discovery string to: " & defaultSendTo.Address.ToString & ":" & defaultSendTo.Port.ToString
                    SaveToLogFile(logFileName, logText)
                End If
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try

            'Discovery - Receive responses
            Dim delayT As Integer = 1000

            Dim listener As New IPEndPoint(IPAddress.Any, sendFrom.Port)             'The xport only sends data to port (30718)?


            'Discovery - Start xport discovery process.
            delayT = 200
            Dim swt As New Stopwatch
            swt.Restart()  'Total time available to find all xport device on the network.

            Do While swt.ElapsedMilliseconds < delayT
                iBytes = sendSocket.Available

                If iBytes >= 30 Then       'Minimum  packet length is 34. Less if firmware < 2.923 
                    Dim messageBytes() As Byte
                    ReDim messageBytes(iBytes)
                    iBytes = sendSocket.ReceiveFrom(messageBytes, defaultSendTo)

                    If xportList.Contains(defaultSendTo) = False Then               'If we have a new endpoint.
                        xportList.Add(defaultSendTo)                                'Add new instrument endpoint to xportList.
                    End If
                End If
            Loop
            If logFileDiscoverCount = 0 Then
                logText = "Found " & xportList.Count & " xport devices."
                SaveToLogFile(logFileName, logText)
            End If

            'Discovery - Connect to each xport found in the previous step and obtain serial number.
            For Each ep As IPEndPoint In xportList
                'Call test write to each xport socket. 

                Dim testCon As TCPConnection = Nothing
                Try
                    testCon = New TCPConnection(GetType(Devices.DI710))
                    testCon.IPAddress = ep.Address.ToString        'Force connection to connection to xport endpoint.
                    ' MACaddress is always an empty string here.
                    testCon.MACAddress = MACaddress
                    testCon.Port = 10001        'xport listens on 10001 for A0 and A1 commands
                    testCon.Connect()           'Try to connect with xport

                    If testCon.IsConnected = False Then                 'Check if xport connection was a success
                        testCon = Nothing                               'If xport connection failed cleanup and go to the next xport
                    Else

                        'We are connected to xport' port 10001.
                        'Send A0 and A1 commands?

                        'Try creating DI class and connect to it

                        strCommand = Chr(0) & "A0"

                        testCon.Write(Encoding.ASCII.GetBytes(strCommand), 0, strCommand.Length)
                        swt.Restart()
                        Do While testCon.Available < 7 And swt.ElapsedMilliseconds < 50
                            Thread.Sleep(10)
                        Loop
                        swt.Stop()

                        Dim bytesToRead As Integer = testCon.Available
                        ' A short A0 reply moves on to the next endpoint.
                        If bytesToRead < 7 Then Continue For

                        swt.Restart()
                        Dim bytesA0Reply(testCon.Available) As Byte
                        Dim bytesRead As Integer = testCon.Read(bytesA0Reply, 0, testCon.Available)
                        Dim A0Reply() As Byte = GetBytesAfterSignature(bytesA0Reply, Encoding.ASCII.GetBytes("A0"), 0, 7)
                        Dim A0Reply1 As String = Encoding.ASCII.GetString(A0Reply)

                        If LCase(A0Reply1) = "pribero" Then                               'Instrument is a PRIBERO instrument!
                            If logFileDiscoverCount = 0 Then
                                logText = "Device at " & testCon.IPAddress & " is a PRIBERO device."
                                SaveToLogFile(logFileName, logText)
                            End If
                            strCommand = Chr(0) & "A1"

                            testCon.Write(Encoding.ASCII.GetBytes(strCommand), 0, strCommand.Length)
                            swt.Restart()
                            Do While testCon.Available < 6 And swt.ElapsedMilliseconds < 50
                                Thread.Sleep(10)
                            Loop
                            If testCon.Available < 6 Then Continue For

                            bytesToRead = testCon.Available
                            ReDim bytesA0Reply(testCon.Available)
                            bytesRead = testCon.Read(bytesA0Reply, 0, testCon.Available)
                            A0Reply = GetBytesAfterSignature(bytesA0Reply, Encoding.ASCII.GetBytes("A1"), 0, 4)
                            A0Reply1 = Encoding.ASCII.GetString(A0Reply)

                            Dim xportType As System.Type = Nothing
                            xportType = GetType(Devices.DI710)                                   'Lets try to instantiate xport class
                            Dim newTestCon As New TCPConnection(xportType)
                            newTestCon.IPAddress = testCon.IPAddress
                            newTestCon.MACAddress = testCon.MACAddress
                            newTestCon.Port = testCon.Port
                            ' Same name building as in UpdateXPORT: the reply "x710" gives
                            ' ...Devices.DI710.
                            Dim A0ReplyEdit As String = "WindowsApplication1.Pribero.Devices.DI" & A0Reply1.Substring(1, 3)

                            Dim DItest() As Object = {newTestCon}
                            testDI710 = Nothing
                            Try
                                testDI710 = Activator.CreateInstance(System.Type.GetType(A0ReplyEdit), DItest)
                            Catch
                            End Try
                            If TypeOf (testDI710) Is Devices.IDevice Then
                                strCommand = testDI710.ToString
                            Else
                                ' A model with no matching IDevice class is skipped, and the next
                                ' endpoint is tried.
                                Continue For
                            End If
                            testDI710.Status = UsbLibrary.DeviceNotifier.DeviceType.XPORT        'Inform testDI710 that it is connected through xport
                            strCommand = Chr(0) & "NZ"                              'Get serial number

                            testCon.Write(Encoding.ASCII.GetBytes(strCommand), 0, strCommand.Length)
                            swt.Restart()
                            Do While testCon.Available < 10 And swt.ElapsedMilliseconds < 50
                                Thread.Sleep(10)
                            Loop
                            If testCon.Available < 10 Then Continue For

                            bytesToRead = testCon.Available
                            ReDim bytesA0Reply(testCon.Available)
                            bytesRead = testCon.Read(bytesA0Reply, 0, testCon.Available)
                            A0Reply = GetBytesAfterSignature(bytesA0Reply, Encoding.ASCII.GetBytes("NZ"), 0, 8)
                            A0Reply1 = Encoding.ASCII.GetString(A0Reply)

                            testDI710.SerialNumber = A0Reply1
                            testCon.Disconnect()
                            If logFileDiscoverCount = 0 Then
                                logText = "Device at " & testCon.IPAddress & " has serial number: " & testDI710.SerialNumber
                                SaveToLogFile(logFileName, logText)
                            End If
                            ' Only created devices are added. Responders that are not PRIBERO
                            ' devices and failed probes leave no entry.
                            instruments.Add(CType(testDI710, Devices.IDevice))
                            testCon = Nothing
                        Else
                            If logFileDiscoverCount = 0 Then
                                logText = "Device at " & testCon.IPAddress & " is not a PRIBERO device."
                                SaveToLogFile(logFileName, logText)
                            End If
                        End If


                    End If
                Catch ex As Exception
                    ' An error on one endpoint is logged and the loop goes on with the next.
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                Finally
                    If testCon IsNot Nothing AndAlso testCon.IsConnected Then testCon.Disconnect()
                End Try

            Next

            'Cleanup
            sendSocket.Close()
            sendSocket = Nothing
            ' The list may be empty. Nothing is returned only from the outer Catch.
            Return instruments

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            sendSocket.Close()
            Return Nothing
        End Try
    End Function

#End Region

End Class


End Namespace
