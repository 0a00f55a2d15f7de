' Builds lists of attached USB devices whose Windows Plug and Play identifiers carry vendor ID
' 0683, using WMI queries. GetCDCDevices reads serial-port instances and adds supported devices to
' the caller's collection, keyed by serial number. GetLibUSBDevices reads USB controller-device
' associations, then clears and refills its collection, keyed by device ID. It marks each device's
' status by matching against pipe names from GetListOfPipes. Both methods cut PID, serial and
' model out of the identifier text at fixed offsets, retry their WMI query until it stops
' throwing, and log each exception through SaveToLogFile.
Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.IO.Ports
Imports System.Management
Imports LibUsbDotNet
Imports LibUsbDotNet.Main
Imports System.Diagnostics

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'USB settings

    Function GetCDCDevices(ByRef dataqdevices As Collection) As Integer
        Try
            'Get list of comm ports for pribero serial devices        
            Dim dqDevices As New Collection
            Dim searcher As New ManagementClass("Win32_SerialPort")
            Dim success As Integer = 0
            Dim instance As ManagementObject
            Dim instances As ManagementObjectCollection
            Dim PnPDeviceID As String = ""
            Dim SplitString() As String
            Dim key As String
            Dim devicedetails As New Collection
            Dim di As New LibUSBDeviceInfo
            Dim index As Integer = 0
            Dim PortNameList As New List(Of String)


            ' The query is retried with no limit until one pass gets through without an exception;
            ' DoEvents between attempts keeps the form responsive while WMI keeps failing.
            While success = 0
                Try
                    instances = searcher.GetInstances()

                    ' Walking every property reads the query results inside the Try, so a failure
                    ' during enumeration is caught and retried here rather than escaping in the
                    ' parsing loop below.
                    For Each inst As ManagementObject In instances
                        For Each prop In inst.Properties
                            key = prop.Name
                            key = prop.Value
                        Next
                    Next
                    success = 1
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    Application.DoEvents()
                End Try

            End While


            For Each instance In instances
                key = instance.Properties("DeviceID").Value
                PnPDeviceID = instance.Properties("PNPDeviceID").Value

                ' Only vendor 0683 identifiers are parsed; for example
                ' USB\VID_0683&PID_1234\ABCD_MODEL gives PID 1234, serial ABCD and model MODEL.
                If PnPDeviceID.ToUpper.Contains("VID_0683") Then
                    'let's find the PID
                    index = PnPDeviceID.IndexOf("VID_0683")
                    ' PID_ is searched from the vendor position, and the four characters after it
                    ' are taken as the PID.
                    iTemp = PnPDeviceID.IndexOf("PID_", index)
                    Dim usbPID As String = PnPDeviceID.Substring(iTemp + 4, 4)
                    ' Adding nine skips PID_, the four PID digits and the following backslash,
                    ' landing on the first serial character.
                    iTemp = iTemp + 9
                    index = PnPDeviceID.IndexOf("_", iTemp)
                    Dim snString As String
                    Dim ModelNumber As String
                    If index > -1 Then
                        snString = PnPDeviceID.Substring(iTemp, index - iTemp)
                    Else
                        'no serial number?
                    End If

                    ' When no underscore follows the serial, index is -1 and Substring(0) makes
                    ' the whole identifier the model name.
                    ModelNumber = PnPDeviceID.Substring(index + 1)
                    di.PID = usbPID
                    di.ModelName = ModelNumber
                    di.SerialNumber.Add(snString)
                    ' Devices whose PID is not in SUPPORTED_DEVICES are parsed but not added.
                    If SUPPORTED_DEVICES.Contains(usbPID) Then
                        Try
                            ' Collection keys must be unique, so a second port with the same
                            ' serial throws here and is only logged.
                            dataqdevices.Add(di, snString)
                        Catch ex As Exception
                            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                            SaveToLogFile(logFileName, logText)
                        End Try

                    End If
                End If
            Next


        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Function

    Function GetLibUSBDevices(ByRef LibUSBdevices As Collection) As Integer
        'search the USB controller devices for any vid_0683
        'If found, move to the next level and get the serial
        'number, then the model number of the device.
        Dim DeviceID, Temp_Dependent, Temp_Ant As String
        Dim mo_Dependent As ManagementObject
        Dim myOneLinerConfig As Integer
        Dim DevNameValue As String
        Dim TempText As String
        Dim PortNameList As List(Of String)
        Dim Temp_idx, mcolStatus, objS, idx2 As Integer
        Dim sModel, TempPID, sPIPE As String
        Dim mcol_Elements As ManagementObjectCollection
        Dim di As LibUSBDeviceInfo
        Dim inst As Integer

        Try
            DeviceID = ""
            Temp_Dependent = ""
            Temp_Ant = ""
            DevNameValue = ""
            TempText = ""
            myOneLinerConfig = -1
            TempPID = ""
            PortNameList = New List(Of String)
            di = New LibUSBDeviceInfo
            inst = 0
            ' The caller's collection is emptied first, so the result holds only devices found in
            ' this pass.
            LibUSBdevices.Clear()

            Dim myKeys As New ManagementClass("Win32_USBControllerDevice")
            ' Same unbounded retry as in GetCDCDevices: GetInstances is called again until it
            ' returns without an exception.
            While inst = 0
                Try
                    mcol_Elements = myKeys.GetInstances
                    inst = 1
                Catch ex As Exception
                    logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                    SaveToLogFile(logFileName, logText)
                    Application.DoEvents()
                End Try
            End While
            myKeys = Nothing

            Dim myEnum As ManagementObjectCollection.ManagementObjectEnumerator = mcol_Elements.GetEnumerator
            'also get a list of pipe names
            objS = GetListOfPipes(PortNameList)

            Do While myEnum.MoveNext()
                'let's look for devices with VID = 0683
                mo_Dependent = myEnum.Current
                ' Dependent is the WMI object path of the device, in which backslashes appear
                ' doubled; that is why the searches below look for two of them and offset by two.
                Temp_Dependent = mo_Dependent.Item("Dependent")
                Temp_idx = Temp_Dependent.IndexOf("VID_0683")
                If Temp_idx > -1 Then
                    Try
                        Temp_Ant = mo_Dependent.Item("Antecedent")
                        idx2 = Temp_Dependent.IndexOf("PID_", Temp_idx)
                        TempPID = Temp_Dependent.Substring(idx2 + 4, 4)
                        'let's now get the serial number of this device
                        idx2 = Temp_Dependent.IndexOf("\\", idx2)
                        ' An underscore after the doubled backslash means a serial followed by a
                        ' model; for example ...PID_1234\\ABCDEFGH_MODEL" gives an eight-character
                        ' DeviceID ABCDEFGH and the model MODEL, read up to the closing quote.
                        myOneLinerConfig = Temp_Dependent.IndexOf("_", idx2)
                        If myOneLinerConfig > 0 Then
                            DeviceID = Temp_Dependent.Substring(idx2 + 2, 8)
                            di = New LibUSBDeviceInfo(Temp_Dependent, Temp_Ant, DeviceID)
                            idx2 = Temp_Dependent.IndexOf("""", myOneLinerConfig)
                            'idx2 should point to the closing quotes about here
                            sModel = Temp_Dependent.Substring(myOneLinerConfig + 1, idx2 - myOneLinerConfig - 1) 'end of string start of substring
                            'I got DeviceID with "+2" taking into account where I start the substring
                        Else
                            ' Without an underscore, DeviceID runs from just after the doubled
                            ' backslash to the closing quote, and the model is looked up with
                            ' GetModelNumber from the PID.
                            myOneLinerConfig = idx2
                            idx2 = Temp_Dependent.IndexOf("""", myOneLinerConfig)
                            DeviceID = Temp_Dependent.Substring(myOneLinerConfig + 2, idx2 - myOneLinerConfig - 2)
                            sModel = GetModelNumber(TempPID)
                        End If

                        di.ModelName = sModel
                        di.PID = TempPID
                        'don't forget to set the device status too
                        'if Pipe name exists in the PIPE's list
                        ' stts=1 else stts=0
                        mcolStatus = 0
                        ' Status becomes 1 if any pipe name contains pipe\ followed by DeviceID or
                        ' equals DeviceID exactly; otherwise it stays 0.
                        For Each sPIPE In PortNameList
                            If sPIPE.IndexOf("pipe\" & DeviceID) > -1 Then
                                mcolStatus = 1
                                Exit For
                            End If
                        Next
                        For Each sTempMO As String In PortNameList
                            If sTempMO = DeviceID Then
                                mcolStatus = 1
                                Exit For
                            End If
                        Next
                        di.Status = mcolStatus
                        ' Adding under a DeviceID already present throws; the inner Catch logs it
                        ' and the loop moves on to the next association.
                        LibUSBdevices.Add(di, DeviceID)

                    Catch ex As Exception
                        logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
                        SaveToLogFile(logFileName, logText)
                    End Try
                End If
            Loop

            TempText = "" : mo_Dependent.Dispose() : PortNameList = Nothing : di = Nothing : mcol_Elements.Dispose() : myEnum.Dispose()

            ' Returns 0 when the whole scan completes, and -1 if anything outside the per-device
            ' Try throws.
            Return (0) 'successful

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return (-1)
        End Try

    End Function
End Class
