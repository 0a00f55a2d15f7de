' Finds attached data-acquisition devices across several transports and returns them as one array
' of IDevice objects. DiscoverAll runs each discovery routine whose enable flag is set, appends
' whatever it finds, and writes per-transport counts to the log file only while
' logFileDiscoverCount is zero. DiscoverFTDI reads the FTDI serial-port entries in the registry,
' keeps only the recognised models, and marks each one Busy or Success. It bases that on the
' shared ComportList and WelrovanProcesses tables and on an attach count. DiscoverFTDIOld returns
' the raw registry connections with none of that filtering.
Imports System.IO.Ports
Imports System.Management
Imports System.Runtime.InteropServices
Imports WindowsApplication1.Pribero.Devices

Namespace Pribero.Connections


    Partial Public NotInheritable Class Discovery


        ''' <summary>
        ''' Serial port object declared WithEvents, so its events can be handled in the partial
        ''' class; it is created in the constructor.
        ''' </summary>
        Private WithEvents myport As SerialPort

        ''' <summary>
        ''' kernel32 file-search entry points; Auto lets the runtime choose the ANSI or Unicode
        ''' form, which decides how lpFileName and WIN32_FIND_DATA are marshalled.
        ''' </summary>
        Private Declare Auto Function FindClose Lib "kernel32" (ByVal hFindFile As IntPtr) As Boolean
        Private Declare Auto Function FindFirstFile Lib "kernel32" (ByVal lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATA) As IntPtr
        ''' <summary>
        ''' Returns nonzero while another match is found and zero once the search is exhausted or
        ''' fails.
        ''' </summary>
        Private Declare Auto Function FindNextFile Lib "kernel32" (ByVal hFindFile As IntPtr, ByRef lpFindFileData As WIN32_FIND_DATA) As UInteger

        Public Sub New()
            myport = New SerialPort
        End Sub

        ''' <summary>
        ''' Finds all of the attached devices (Arduino, FTDI, LibUSB, Ethernet and XPORT).
        ''' </summary>
        Public Function DiscoverAll() As IDevice()
            ' The master list grows across all transport sections, so a device list is only lost
            ' if its own section throws before AddRange.
            Dim discoveredDevices As New List(Of IDevice)
            Try

                Dim discoveredDevicesTemp As New List(Of IDevice)
                Dim outText As String
                ''============== Libusb Arduino devices ============================================
                If bDiscoverArduino Then
                    If (debugLevel And 0) <> 0 Then MsgBox("Discover Arduino")
                    discoveredDevicesTemp = DiscoverArduino()
                    ' Count lines are written only while logFileDiscoverCount is zero. A routine
                    ' that returns Nothing is logged as 0 devices rather than raising an error.
                    If logFileDiscoverCount = 0 Then
                        If discoveredDevicesTemp Is Nothing Then
                            outText = "Discover Arduino found 0 device(s)."
                        Else
                            outText = "Discover Arduino found " & discoveredDevicesTemp.Count & " device(s)."
                        End If
                        SaveToLogFile(logFileName, outText)
                    End If
                    If discoveredDevicesTemp IsNot Nothing Then
                        discoveredDevices.AddRange(discoveredDevicesTemp)
                    End If
                End If
                ''============== FTDI devices ============================================
                'Discover all Ftdi devices
                If (debugLevel And 0) <> 0 Then MsgBox("Discover FTDI")
                If bDiscoverFTDI Then
                    ' The shared ftdiDevices collection is emptied before each FTDI pass, so
                    ' entries from an earlier discovery do not carry over.
                    ftdiDevices.Clear()
                    discoveredDevicesTemp = DiscoverFTDI()
                    'Save to Log File
                    If logFileDiscoverCount = 0 Then
                        If discoveredDevicesTemp Is Nothing Then
                            outText = "Discover FTDI found 0 device(s)."
                        Else
                            outText = "Discover FTDI found " & discoveredDevicesTemp.Count & " device(s)."
                        End If
                        SaveToLogFile(logFileName, outText)
                    End If
                    If discoveredDevicesTemp IsNot Nothing Then
                        discoveredDevices.AddRange(discoveredDevicesTemp)
                        ' AddRange has already copied the references into discoveredDevices, so
                        ' clearing the temporary list leaves the collected devices intact.
                        discoveredDevicesTemp.Clear()
                        discoveredDevicesTemp = Nothing
                    End If
                End If
                ''============== LibUSB devices ============================================
                'Search for libusb devices
                If (debugLevel And 0) <> 0 Then MsgBox("Discover LibUSB")
                If bDiscoverLibUSB Then
                    If logFileDiscoverCount = 0 Then

                        outText = " "
                        SaveToLogFile(logFileName, outText)

                        outText = "Discover LibUSB devices."
                        SaveToLogFile(logFileName, outText)
                    End If
                    discoveredDevicesTemp = DiscoverLibUsb()
                    'Save to Log File
                    If logFileDiscoverCount = 0 Then
                        If discoveredDevicesTemp Is Nothing Then
                            outText = "Discover LibUSB found 0 device(s)."
                        Else
                            outText = "Discover LibUSB found " & discoveredDevicesTemp.Count & " device(s)."
                        End If
                        SaveToLogFile(logFileName, outText)
                    End If
                    If discoveredDevicesTemp IsNot Nothing Then
                        discoveredDevices.AddRange(discoveredDevicesTemp)
                    End If
                End If
                ''============== Ethernet devices ============================================
                'Search for ethernet devices
                If (debugLevel And 0) <> 0 Then MsgBox("Discover Ethernet")
                ' One call to DiscoverEthernetNew serves both Ethernet families, so the section
                ' runs when either flag is set.
                If bDiscoverTivaEthernet Or bDiscoverRabbit Then
                    If logFileDiscoverCount = 0 Then
                        outText = " "
                        SaveToLogFile(logFileName, outText)

                        outText = "Discover Ethernet devices."
                        SaveToLogFile(logFileName, outText)
                    End If
                    ' Whatever DiscoverEthernetNew returns is both counted in the log and appended
                    ' to the master list.
                    discoveredDevicesTemp = DiscoverEthernetNew()
                    'Save to Log File
                    If logFileDiscoverCount = 0 Then
                        If discoveredDevicesTemp Is Nothing Then
                            outText = "Discover Ethernet found 0 device(s)."
                        Else
                            outText = "Discover Ethernet found " & discoveredDevicesTemp.Count & " device(s)."
                        End If
                        SaveToLogFile(logFileName, outText)
                    End If
                    If discoveredDevicesTemp IsNot Nothing Then
                        discoveredDevices.AddRange(discoveredDevicesTemp)
                    End If
                End If

                ''============== XPORT devices ============================================
                'Search for XPORT devices
                If (debugLevel And 0) <> 0 Then MsgBox("Discover XPORT devices")
                If bDiscoverXPort Then
                    If logFileDiscoverCount = 0 Then

                        outText = " "
                        SaveToLogFile(logFileName, outText)
                        outText = "Discover XPORT devices."
                        SaveToLogFile(logFileName, outText)
                    End If
                    ' The return value here only feeds the log count. The XPORT devices actually
                    ' added come from the shared xportList below.
                    discoveredDevicesTemp = DiscoverXPORT()
                    'Save to Log File
                    If logFileDiscoverCount = 0 Then
                        'Save to Log File
                        If discoveredDevicesTemp Is Nothing Then
                            outText = "Discover XPORT found 0 device(s)."
                        Else
                            outText = "Discover XPORT found " & discoveredDevicesTemp.Count & " device(s)."
                        End If
                        SaveToLogFile(logFileName, outText)
                    End If
                    If xportList IsNot Nothing Then
                        ' Copying and clearing xportList under one lock makes the two steps atomic
                        ' with respect to any other code that locks the same list. Each device is
                        ' then handed out once, and the list starts empty for the next pass.
                        SyncLock xportList
                            discoveredDevices.AddRange(xportList)
                            xportList.Clear()
                        End SyncLock
                    End If
                End If


                'Save to Log File
                If logFileDiscoverCount = 0 Then
                    outText = " "
                    SaveToLogFile(logFileName, outText)
                End If


            Catch ex As Exception
                ' An exception in any section ends discovery for the remaining transports, but
                ' devices already collected are still returned below.
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                          ex.Message & vbCrLf & _
                          ex.StackTrace

                SaveToLogFile(logFileName, logText)
            End Try

            Return discoveredDevices.ToArray
        End Function

        ''' <summary>
        ''' Gets all the lower level FTDI Connection objects.
        ''' </summary>
        Public Shared Function DiscoverFTDI() As List(Of IDevice)
            Dim discoveredDevices As New List(Of IDevice)
            Dim result As StartResultCode
            Try

                ' The first key is the general device enumeration tree and the second is the
                ' FTSER2K driver's own enumeration list. Both are passed in, and
                ' UsbComEnumerateRegistry builds connections from them.
                Dim connections() As IConnection = UsbComEnumerateRegistry( _
                    My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\"), _
                    My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\FTSER2K\Enum\"))

                If connections Is Nothing Then Return discoveredDevices

                For Each connection In connections

                    Dim newDevice As IDevice
                    ' DI-145, DI-149, DI-155 and DI-245 all get a DI245 object over the connection
                    ' cast to UsbConnection. DI-710 gets a DI710 over the uncast connection, and
                    ' any other model is skipped without being returned.
                    Select Case connection.Model

                        Case "DI-145"
                            newDevice = New DI245(CType(connection, UsbConnection))

                        Case "DI-149"
                            newDevice = New DI245(CType(connection, UsbConnection))

                        Case "DI-155"
                            newDevice = New DI245(CType(connection, UsbConnection))

                        Case "DI-710"
                            newDevice = New DI710(connection)

                        Case "DI-245"
                            newDevice = New DI245(CType(connection, UsbConnection))

                        Case Else
                            Continue For

                    End Select

                    Try
                        'Get process if exists
                        Dim DaqProcess As Process
                        Dim PID As Integer
                        Dim comport As String
                        Dim deviceID As String = ""
                        Dim attachCount As Integer = 0
                        Try
                            ' ComportList is keyed by port name, and this method stores each
                            ' device's serial number under its port. The value read here is
                            ' therefore the serial recorded on an earlier successful pass. A
                            ' lookup failure leaves an empty string, and a Nothing result also
                            ' compares equal to "".
                            comport = ComportList.Item(CType(newDevice.Connection, UsbConnection).Port)
                        Catch ex As Exception
                            comport = ""
                        End Try

                        If comport = "" Then
                        Else
                            Try
                                ' WelrovanProcesses maps a comport to a process id. A missing entry
                                ' gives 0, which means no recording process is known.
                                PID = WelrovanProcesses.Item(comport)
                            Catch ex As Exception
                                PID = 0
                            End Try
                            ' A recorded PID only counts as busy if that process still exists.
                            ' GetProcessById throws for a process that has gone, so the stale
                            ' entry is removed and the device falls through to the attach-count
                            ' check.
                            If PID > 0 Then
                                Try
                                    DaqProcess = Process.GetProcessById(PID)
                                Catch ex As Exception
                                    WelrovanProcesses.Remove(comport)
                                    PID = 0
                                End Try
                            End If
                        End If
                        ' PID is still 0 when comport was empty, because the Integer defaults to
                        ' zero. Those devices also go through the attach-count check.
                        If PID = 0 Then
                            'Process not found so check if dll is attached
                            ' get DeviceId Name
                            Dim port As String = CType(newDevice.Connection, UsbConnection).Port
                            ' Strips the three-character port prefix and keeps the number. For
                            ' "COM7", ss is "7" and deviceID becomes "DI107NT.DLL"; for "COM12" it
                            ' becomes "DI112NT.DLL". A non-numeric suffix makes Val return 0,
                            ' giving "DI100NT.DLL".
                            Dim ss As String = port.Substring(3, port.Length - 3)
                            Dim ii As Integer = Val(ss)
                            deviceID = "DI1" & ii.ToString("D2") & "NT.DLL"
                            attachCount = GetAttachCount(deviceID)
                            ' More than one attachment counts as Busy; zero or one counts as
                            ' Success.
                            If attachCount > 1 Then
                                newDevice.Status = StartResultCode.Busy
                            Else
                                newDevice.Status = StartResultCode.Success

                            End If
                        Else
                            ' A live recording process owns the port, so the device is reported
                            ' Busy without opening a connection.
                            newDevice.Status = StartResultCode.Busy
                        End If

                        'connect only if not failed by process exist
                        If newDevice.Status = StartResultCode.Success Then
                            ' Only devices judged free are opened. A device that fails to connect
                            ' is dropped from the result entirely, not returned as busy.
                            newDevice.Connection.Connect()
                            If newDevice.Connection.IsConnected Then
                                result = StartResultCode.Success
                            Else
                                'Connection failed so go to next discovered device.
                                Continue For
                            End If

                            'Start was successful, connect serial number & comport.
                            Dim snTemp As String
                            ' The serial number is read while the connection is open, before the
                            ' port is closed again below.
                            snTemp = newDevice.SerialNumber(0)
                            Try
                                'Add comports in use to comport Lookup Table
                                ComportList.Add(CType(newDevice.Connection, UsbConnection).Port, newDevice.SerialNumber(0))
                            Catch ex As Exception
                                'comport already exists so don't add it again.
                            End Try
                            ' Both the device's connection and the enumerated connection are
                            ' closed, so discovery leaves no port open.
                            newDevice.Connection.Disconnect()
                            connection.Disconnect()


                        Else
                            ' A busy device cannot be queried, so it is labelled with the serial
                            ' remembered in ComportList, or an empty string if none was recorded.
                            newDevice.SerialNumber(0) = comport
                        End If


                        ' Reached for Success devices that connected and for Busy devices alike;
                        ' callers distinguish them by Status.
                        discoveredDevices.Add(newDevice)
                    Catch ex As Exception
                        Try
                            ' A failure partway through a device closes its connection if it is
                            ' still open and skips that device. Errors from the disconnect itself
                            ' are ignored so the loop can continue.
                            If newDevice.Connection.IsConnected Then newDevice.Connection.Disconnect()
                        Catch
                        End Try
                        result = StartResultCode.GeneralFailure
                    End Try

                Next

                Return discoveredDevices

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                          ex.Message & vbCrLf & _
                          ex.StackTrace

                SaveToLogFile(logFileName, logText)
                ' Returns an empty list rather than Nothing, so callers can use the result
                ' directly.
                Return New List(Of IDevice)
            End Try
        End Function
        ''' <summary>
        ''' Returns every connection found under the same registry keys with no model filtering,
        ''' busy check or connection test. It yields an empty array when none are found and Nothing
        ''' when an exception occurs.
        ''' </summary>
        Public Shared Function DiscoverFTDIOld() As IConnection()
            Dim discoveredConnections As New List(Of IConnection)
            Try
                Dim connections() As IConnection = UsbComEnumerateRegistry( _
                  My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\"), _
                  My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\FTSER2K\Enum\"))

                If connections IsNot Nothing Then
                    discoveredConnections.AddRange(connections)
                End If
                Return discoveredConnections.ToArray

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                          ex.Message & vbCrLf & _
                          ex.StackTrace

                SaveToLogFile(logFileName, logText)
                Return Nothing
            End Try
        End Function


    End Class
End Namespace
