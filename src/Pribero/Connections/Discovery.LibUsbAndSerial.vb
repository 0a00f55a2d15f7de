' Finds attached data-acquisition devices through LibUsb and through USB serial ports listed in
' the Windows registry, and splits text replies from Ethernet devices into fields. DiscoverLibUsb
' joins two views of the same hardware. The first is the LibUSBDeviceInfo entries that
' GetLibUSBDevices puts in a dictionary. The second is the UsbRegistry entries that LibUsbDotNet
' returns. It pairs them by device ID text and builds one IDevice per pair from the model name.
' UsbComEnumerateRegistry reads a list of connected device instance paths and a tree of installed
' devices to produce UsbConnection objects that carry a COM port name. All methods log through the
' shared logText, logFileName and SaveToLogFile members; routine lines are written only while
' logFileDiscoverCount is 0, and error lines are written regardless.
Imports System.Collections.Generic
Imports System.Management
Imports WindowsApplication1.Pribero.Connections
Imports WindowsApplication1.Pribero.Devices
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports System.Net.NetworkInformation
Imports System.IO.Ports
Imports System.ComponentModel
Imports System.Globalization
Imports System.Net.Sockets
Imports LibUsbDotNet
Imports LibUsbDotNet.Main

Namespace Pribero.Connections

    Partial Public NotInheritable Class Discovery

        ''' <summary>
        ''' Returns the matched devices as a new list. The list is empty when LibUsbDotNet finds
        ''' nothing, and Nothing is returned when an exception reaches the outer Catch, so callers
        ''' must handle both an empty list and Nothing. Each IDevice wraps the UsbRegistry entry it
        ''' matched, and its LibUSBConnection receives the ID and group fields of the dictionary
        ''' entry.
        ''' </summary>
        Public Shared Function DiscoverLibUsb() As List(Of IDevice)
            Dim localDevices As New List(Of IDevice)
            Dim devicesDictionary As New Dictionary(Of String, LibUSBDeviceInfo)
            Dim usbDev As IDevice
            Dim usbRegDev As UsbRegistry
            Dim info As LibUSBDeviceInfo
            Dim devlist As UsbRegDeviceList
            Dim allDevices() As UsbDevice
            Dim devListLength As Integer
            Dim pID As Integer = 0
            Dim deviceIndex As Integer
            Dim replyString As String
            Dim pos As Integer
            Dim length As Integer = 500
            Dim desc(1000) As Byte
            Dim numDesc As Integer = 0
            Dim lockObject As Object = New Object

            Try
                If (debugLevel And 2) Then MsgBox("GetLibUSBDevices")
                ' A nonzero logFileDiscoverCount suppresses the routine diagnostic lines in this
                ' method; error lines and the no-device message are still written.
                If logFileDiscoverCount = 0 Then
                    logText = "GetLibUSBDevices"
                    SaveToLogFile(logFileName, logText)
                End If

                ' Dumps every value under the libusb0 Enum registry key to the log. If the key is
                ' missing, OpenSubKey gives Nothing and the call on theKey throws. That exception
                ' is logged here and discovery carries on.
                Try
                    If logFileDiscoverCount = 0 Then
                        Using theKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\services\libusb0\Enum\")
                            Dim names(), names2() As String
                            names = theKey.GetSubKeyNames()

                            For Each xName As String In names
                                replyString = xName
                            Next xName

                            names2 = theKey.GetValueNames()
                            For Each xName2 As String In names2

                                Dim objvalue As Object = theKey.GetValue(xName2)

                                replyString = objvalue.ToString


                                logText = "LibUSB\Enum key name:" + xName2 + "  value: " + replyString

                                SaveToLogFile(logFileName, logText)

                            Next xName2
                        End Using
                    End If
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                End Try

                ' Fills devicesDictionary with the entries that the matching pass below compares
                ' against each LibUsbDotNet registry entry.
                deviceIndex = GetLibUSBDevices(devicesDictionary)
                If logFileDiscoverCount = 0 Then
                    logText = "GetLibUSBDevices found " + devicesDictionary.Count.ToString + " device(s)"
                    SaveToLogFile(logFileName, logText)
                End If
                If logFileDiscoverCount = 0 Then
                    logText = " "
                    SaveToLogFile(logFileName, logText)
                    logText = "LibUSB devices: "
                    SaveToLogFile(logFileName, logText)
                    For Each info In devicesDictionary.Values
                        ' Val with an &H prefix reads the PID text as hexadecimal, so "2108" gives
                        ' 8456.
                        pID = Val("&H" + info.PID)
                        If logFileDiscoverCount = 0 Then
                            logText = "Device " + info.DeviceID + " pid: " + info.PID + " serial: " + info.SerialNumber(0)
                            SaveToLogFile(logFileName, logText)
                        End If
                    Next
                    logText = "End of LibUSB devices: "
                    SaveToLogFile(logFileName, logText)
                    logText = " "
                    SaveToLogFile(logFileName, logText)
                End If
                ' Asks LibUsbDotNet for every registered device that a finder built from 1667
                ' accepts.
                devlist = UsbDevice.AllLibUsbDevices.FindAll(New UsbDeviceFinder(1667))
                If logFileDiscoverCount = 0 Then
                    logText = "LibUsbDotNet.UsbDevice.AllLibUsbDevices.FindAll found " + devlist.Count.ToString + " device(s)"
                    SaveToLogFile(logFileName, logText)
                End If
                ' With no registry entries there is nothing to pair, so an empty list, not
                ' Nothing, is returned.
                If devlist.Count = 0 Then
                    logText = "LibUsbDotNet found no devices with VID 683"
                    SaveToLogFile(logFileName, logText)
                    Return localDevices
                End If
                usbRegDev = devlist(0)
                ' Opens each matched device, reads its device descriptor (type Device, index 0,
                ' language 1033) and closes it again before the matching pass. A device that
                ' cannot be opened is skipped here. desc and numDesc are overwritten on every pass.
                For Each usbRegDev In devlist

                    Dim isLibusbDevice, openStatus As Boolean
                    Dim libUsbDevice As UsbDevice
                    isLibusbDevice = False
                    pID = usbRegDev.Pid

                    ' Open hands back the UsbDevice through its ByRef argument. The Finally closes
                    ' the handle even when GetDescriptor throws, but such an exception still falls
                    ' through to the outer Catch and ends discovery with Nothing.
                    openStatus = usbRegDev.Open(libUsbDevice)
                    If openStatus AndAlso Not (libUsbDevice Is Nothing) Then
                        Try
                            replyString = CStr(libUsbDevice.GetDescriptor(CByte(LibUsbDotNet.Descriptors.DescriptorType.Device), 0, CShort(1033), desc, 10000, numDesc))
                        Finally
                            libUsbDevice.Close()
                        End Try
                    End If
                Next

                '
                '<Summary>
                ' LibUsbDotNet001. 
                ' Check for initial scan found any devices, determine if they 
                ' are Libusb devices and then match them to the device info list
                ' Build a list of all connected devices
                '</Summary>

                For Each usbRegDev In devlist
                    Dim aRegStr As String

                    If logFileDiscoverCount = 0 Then
                        ' The cast requires each entry from AllLibUsbDevices to be a
                        ' LibUsbRegistry. Any other kind throws InvalidCastException into the
                        ' outer Catch.
                        logText = "Symbolic name = " + usbRegDev.SymbolicName + "  Libusb Index = " + CStr(CType(usbRegDev, LibUsbDotNet.LibUsb.LibUsbRegistry).DeviceIndex)
                        SaveToLogFile(logFileName, logText)
                    End If
                    ' Every dictionary entry is compared with every registry entry, so an entry is
                    ' added once for each registry entry whose symbolic name contains its
                    ' normalized ID.
                    For Each info In devicesDictionary.Values
                        ' A failure while reading the serial number or the PID text is logged, and
                        ' only this dictionary entry is skipped.
                        Try
                            ' useful for debugging
                            If logFileDiscoverCount = 0 Then
                                logText = "Serial Number = " + info.SerialNumber(0) + "RegistryIndex = " + CType(info.RegistryIndex, String)
                                SaveToLogFile(logFileName, logText)
                            End If

                            pID = Val("&H" + info.PID)
                        Catch ex As Exception
                            logText = "Error in " & ex.TargetSite.Name & vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                            SaveToLogFile(logFileName, logText)
                            Continue For
                        End Try
                        ' Turns the dictionary DeviceID into text that can be found inside a
                        ' symbolic name. Doubled backslashes become #, everything up to and
                        ' including the nine characters of DeviceID= is dropped, and quotes are
                        ' removed. For example, DeviceID="USB\\VID_0683&PID_2108\\A1" becomes
                        ' USB#VID_0683&PID_2108#A1. Without DeviceID= the whole text is kept.
                        replyString = info.DeviceID.Replace("\\", "#")
                        pos = replyString.IndexOf("DeviceID=")
                        If pos >= 0 Then
                            replyString = replyString.Substring(pos + 9)
                        End If
                        replyString = replyString.Replace("""", "")
                        aRegStr = CType(usbRegDev, LibUsbDotNet.LibUsb.LibUsbRegistry).SymbolicName
                        ' String.IndexOf here is case-sensitive and culture-aware, so the
                        ' normalized ID must appear in the symbolic name with the same letter
                        ' case.
                        If CType(usbRegDev, LibUsbDotNet.LibUsb.LibUsbRegistry).SymbolicName.IndexOf(replyString) >= 0 Then
                            If logFileDiscoverCount = 0 Then
                                logText = "LibUsbDotNet.Main.UsbDeviceFinder found a device with PID: " + info.PID + " and serial number " + info.SerialNumber(0)
                                SaveToLogFile(logFileName, logText)
                            End If
                            usbDev = Nothing
                            ' The model name, not the PID, picks the device class; for example,
                            ' DI-2109 builds a DI2108P. Some constructors receive
                            ' info.SerialNumber whole and others receive SerialNumber(0), so a new
                            ' case must match the constructor of its class.
                            Select Case info.ModelName
                                Case "DI-1100"
                                    usbDev = New DI1100(usbRegDev, info.SerialNumber(0))
                                    If Not (usbDev Is Nothing) Then
                                        CType(usbDev, DI1100)._status = info.Status
                                    End If
                                    Exit Select

                                Case "DI-1110"
                                    usbDev = New DI1110(usbRegDev, info.SerialNumber)
                                    If Not (usbDev Is Nothing) Then
                                        CType(usbDev, DI1110)._status = info.Status
                                    End If
                                    Exit Select

                                Case "DI-1120"
                                    usbDev = New DI1120(usbRegDev, info.SerialNumber(0))
                                    If Not (usbDev Is Nothing) Then
                                        CType(usbDev, DI1120)._status = info.Status
                                    End If
                                    Exit Select

                                Case "DI-2008"
                                    usbDev = New DI2008(usbRegDev, info.SerialNumber(0))
                                    If Not (usbDev Is Nothing) Then
                                        CType(usbDev, DI2008)._status = info.Status
                                    End If
                                    Exit Select

                                Case "DI-2108-S"
                                    Try
                                        ' The class is looked up by name from the PID string, so
                                        ' PID "2108" needs a type named DI2108 in
                                        ' WindowsApplication1.Pribero.Devices with a constructor
                                        ' taking these two arguments. If the lookup or the
                                        ' constructor fails, the empty Catch leaves usbDev
                                        ' Nothing, and the entry is logged as a connection error
                                        ' below.
                                        usbDev = DirectCast(Activator.CreateInstance(Type.GetType("WindowsApplication1.Pribero.Devices.DI" + info.PID), New Object() {usbRegDev, info.SerialNumber}), IDevice)
                                        ' Status is set through the IDevice property here, while
                                        ' the other cases write the _status field of their
                                        ' concrete class.
                                        usbDev.Status = info.Status
                                    Catch
                                    End Try
                                    Exit Select

                                Case "DI-2160"
                                    usbDev = New DI2160(usbRegDev, info.SerialNumber(0))
                                    If Not (usbDev Is Nothing) Then
                                        CType(usbDev, DI2160)._status = info.Status
                                    End If
                                    Exit Select

                                Case "DI-2109"
                                    usbDev = New DI2108P(usbRegDev, info.SerialNumber(0))

                                    If Not (usbDev Is Nothing) Then
                                        CType(usbDev, DI2108P)._status = info.Status
                                    End If
                                    Exit Select

                                Case "DI-4008"
                                    usbDev = New DI4008(usbRegDev, info.SerialNumber(0))
                                    If Not (usbDev Is Nothing) Then
                                        CType(usbDev, DI4008)._status = info.Status
                                    End If
                                    Exit Select

                                Case "DI-4108"
                                    usbDev = New DI4108(usbRegDev, info.SerialNumber)
                                    If Not (usbDev Is Nothing) Then
                                        CType(usbDev, DI4108)._status = info.Status
                                    End If
                                    Exit Select

                                Case "DI-1210"
                                    usbDev = New DI1210(usbRegDev, info.SerialNumber)
                                    If Not (usbDev Is Nothing) Then
                                        CType(usbDev, DI1210)._status = info.Status
                                    End If
                                    Exit Select

                                Case "DI-4785"
                                    usbDev = New DI4785(usbRegDev, info.SerialNumber)
                                    If Not (usbDev Is Nothing) Then
                                        CType(usbDev, DI4785)._status = info.Status
                                    End If
                                    Exit Select

                                Case "DI-4718BX"
                                    usbDev = New DI4718bx(usbRegDev, info.SerialNumber)
                                    If Not (usbDev Is Nothing) Then
                                        CType(usbDev, DI4718bx)._status = info.Status
                                    End If
                                    Exit Select

                                Case "DI-5108"
                                    usbDev = New DI5108(usbRegDev, info.SerialNumber(0))
                                    If Not (usbDev Is Nothing) Then
                                        CType(usbDev, DI5108)._status = info.Status
                                    End If
                                    Exit Select

                                Case "DI-4208"
                                    usbDev = New DI4208(usbRegDev, info.SerialNumber(0))
                                    If Not (usbDev Is Nothing) Then
                                        CType(usbDev, DI4208)._status = info.Status
                                    End If
                                    Exit Select

                                Case "DI-4718"
                                    usbDev = New DI4718(usbRegDev, info.SerialNumber)
                                    If Not (usbDev Is Nothing) Then
                                        CType(usbDev, DI4718)._status = info.Status
                                    End If
                                    Exit Select

                                Case "DI-4730"
                                    usbDev = New DI4730(usbRegDev, info.SerialNumber(0))
                                    If Not (usbDev Is Nothing) Then
                                        CType(usbDev, DI4730)._status = info.Status
                                    End If
                                    Exit Select

                                ' An unknown model leaves usbDev Nothing, so besides this message
                                ' the entry is also logged below as a connection error and
                                ' skipped.
                                Case Else
                                    If logFileDiscoverCount = 0 Then
                                        logText = "Device with PID: " + info.PID + " is not supported"
                                        SaveToLogFile(logFileName, logText)
                                    End If
                                    Exit Select

                            End Select

                            ' Copies the identifying fields of the dictionary entry onto the
                            ' device's connection. The casts need that connection to be a
                            ' LibUSBConnection, otherwise the outer Catch returns Nothing.
                            If Not (usbDev Is Nothing) Then
                                CType(usbDev.Connection, LibUSBConnection).DeviceID = info.DeviceID
                                CType(usbDev.Connection, LibUSBConnection).ParentID = info.parentDeviceID
                                CType(usbDev.Connection, LibUSBConnection).ControllerName = info.ControllerName
                                CType(usbDev.Connection, LibUSBConnection).GroupName = info.GroupName
                                CType(usbDev.Connection, LibUSBConnection).GroupLabel = info.GroupLabel
                            Else
                                If logFileDiscoverCount = 0 Then
                                    logText = "Error connecting with device: " + info.SerialNumber(0)
                                    SaveToLogFile(logFileName, logText)

                                End If
                                Continue For
                            End If

                            localDevices.Add(usbDev)
                            If logFileDiscoverCount = 0 Then
                                logText = "Device with PID: " + info.PID + " and serial number: " + info.SerialNumber(0) + " was added to the list"
                                SaveToLogFile(logFileName, logText)
                            End If

                        End If
                    Next
                Next

                Return localDevices
            Catch ex As Exception
                ' Any failure that reaches here discards the devices found so far and returns
                ' Nothing instead of a partial list.
                logText = "Error in " & ex.TargetSite.Name & vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns Nothing when either key is missing, when the OS major version is 4 or lower, or
        ''' when an exception reaches the outer Catch; otherwise it returns an array, empty when no
        ''' entry qualifies. regKeyConnected must hold a Count value and values named 0 to Count-1,
        ''' each a device instance path that also names a subkey under regKeyInstalled.
        ''' </summary>
        Private Shared Function UsbComEnumerateRegistry(ByVal regKeyInstalled As RegistryKey, _
                                                 ByVal regKeyConnected As RegistryKey) As IConnection()
            Dim list As New List(Of IConnection)

            If regKeyConnected Is Nothing Or regKeyInstalled Is Nothing Then
                Return Nothing
            End If

            If Environment.OSVersion.Version.Major > 4 Then
                Try
                    Dim connection As UsbConnection = Nothing

                    ' build a list of USB com ports
                    Dim keyString As String
                    ' A missing Count value converts to 0, so i is -1 and the loop does not run.
                    Dim i As Integer = CType(regKeyConnected.GetValue("Count"), Integer) - 1
                    Dim regKeyComPort As RegistryKey
                    For index As Integer = 0 To i
                        ' An index with no value gives Nothing, and ToUpper on it then throws into
                        ' the outer Catch, which drops the whole list.
                        keyString = CType(regKeyConnected.GetValue(index.ToString), String)

                        ' determine if this is a VID_0683 device
                        If keyString.ToUpper.Contains("VID_0683") Then

                            ' error if key is too short
                            If keyString.Length < 21 Then
                                ' 21 is exactly the length of USB\VID_0683&PID_2450, so shorter
                                ' paths are passed over before any PID is read.
                                Continue For
                            End If

                            ' does key have a PID
                            If keyString.ToUpper.Contains("PID_") Then
                                ' get pid, strip off leading zeros. Will cause a Exception if invalid string for int32
                                Dim position As Integer = keyString.ToUpper.IndexOf("PID_") + 4
                                Dim pid As String = keyString.Substring(position, 4)
                                ' The four characters after PID_ are parsed as hexadecimal, and
                                ' position is reused to hold the result, so PID_2450 gives &H2450.
                                ' Non-hex text is logged here and skips only this entry. Fewer
                                ' than four characters already throws in the Substring on the line
                                ' above, outside this Try, and ends the scan with Nothing.
                                Try
                                    position = CType(UInt32.Parse(keyString.Substring(position, 4), Globalization.NumberStyles.HexNumber), Int32)
                                Catch ex As Exception
                                    logText = "Error in " & ex.TargetSite.Name & vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                                    SaveToLogFile(logFileName, logText)
                                    Continue For
                                End Try

                                ' Only PIDs &H710 and &H2450 yield a connection, typed DI710 and
                                ' DI245. Other VID_0683 entries are passed over.
                                Select Case position
                                    Case &H710
                                        connection = New UsbConnection(GetType(DI710))
                                        Exit Select

                                    Case &H2450
                                        connection = New UsbConnection(GetType(DI245))
                                        Exit Select

                                    ' insert Case statements as more devices are developed
                                    Case Else
                                        connection = Nothing
                                        Exit Select

                                End Select

                                If Not connection Is Nothing Then
                                    ' The port name is read from the installed-device tree under
                                    ' the same instance path. The first three characters are
                                    ' dropped and COM is put back in front, so PortName COM7 gives
                                    ' Port COM7. A missing subkey or PortName throws inside this
                                    ' Try, and the outer Catch turns that into Nothing.
                                    regKeyComPort = regKeyInstalled.OpenSubKey(keyString + "\Device Parameters")
                                    Try
                                        connection.Port = "COM" + CType(regKeyComPort.GetValue("PortName"), String).Substring(3)
                                    Finally
                                        If Not regKeyComPort Is Nothing Then regKeyComPort.Close()
                                    End Try
                                    list.Add(connection)
                                End If
                            End If
                        Else
                            Continue For
                        End If
                    Next
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    Return Nothing
                End Try
                Return list.ToArray()
            Else
                Return Nothing
            End If

        End Function


        ''' <summary>
        ''' Splits a space-separated reply into returnList, which is cleared first, and returns 0 on
        ''' success or -1 if parsing throws. The seventh field is a character count, and the next
        ''' that many characters, spaces included, become the eighth field. For example, "a b c d e
        ''' f 5 hello world" gives a, b, c, d, e, f, 5, hello, world.
        ''' </summary>
        Public Function parseEthernetReply(ByVal replyString As String, ByVal returnList As List(Of String)) As Integer

            Dim State As Integer
            Dim paramIndex As Integer
            Dim replyStringRemaining As String
            Dim nextPosition As Integer
            Dim fieldString As String
            Dim nextState As Integer

            Try
                State = 0
                paramIndex = 0
                replyStringRemaining = replyString
                nextPosition = 0
                fieldString = ""
                nextState = 0
                returnList.Clear()
                ' Each pass takes the text up to the next space. Consecutive spaces give empty
                ' fields, and a trailing space ends the loop without adding an empty field.
                While (replyStringRemaining.Length > 0)
                    nextPosition = replyStringRemaining.IndexOf(" ")
                    If nextPosition >= 0 Then       ' still more params found?
                        fieldString = replyStringRemaining.Substring(0, nextPosition)
                        replyStringRemaining = replyStringRemaining.Remove(0, nextPosition + 1)
                        returnList.Add(fieldString)
                        ' paramIndex counts the fields taken so far, so 6 means fieldString is the
                        ' seventh field, the length of the description that follows. Val returns 0
                        ' for non-numeric text, which gives an empty description.
                        If paramIndex = 6 Then  ' get description string?
                            If replyStringRemaining.Length > 0 Then
                                Try
                                    nextPosition = Val(fieldString)
                                Catch ex As Exception
                                    nextPosition = 0
                                    State = -2
                                End Try

                                ' A count larger than the remaining text makes Substring throw, so
                                ' the method logs and returns -1 with returnList holding only the
                                ' fields taken before. Math.Min lets the description end the reply
                                ' with no space after it.
                                fieldString = replyStringRemaining.Substring(0, nextPosition)
                                replyStringRemaining = replyStringRemaining.Remove(0, Math.Min(nextPosition + 1, replyStringRemaining.Length))
                                returnList.Add(fieldString)
                                ' This increment plus the one at the end of the loop keeps
                                ' paramIndex equal to the number of fields added, so the
                                ' description step runs at most once per reply.
                                paramIndex = paramIndex + 1
                            End If

                        End If
                    Else                ' build last parameter to end of string
                        fieldString = replyStringRemaining
                        replyStringRemaining = ""
                        returnList.Add(fieldString)
                    End If
                    paramIndex = paramIndex + 1
                End While
                Return State
            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & vbCrLf + ex.Message + vbCrLf + ex.StackTrace
                SaveToLogFile(logFileName, logText)
                Return -1
            End Try

        End Function

    End Class


End Namespace
