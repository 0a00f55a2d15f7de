' Drives a DI-245 data-acquisition device over a UsbConnection and exposes it through the IDevice
' and IWelrovan interfaces. Identity values (key, serial number, firmware and hardware revision)
' are read from the device the first time they are requested and then cached in fields. Simple
' queries send a NUL-prefixed two-letter code, sleep for a fixed time and parse whatever the
' serial port has buffered. The "info" queries go through SendCommandWithEcho, which hands off to
' Module1. The sample interval is derived from the burst-rate divider, the decimation factor and
' the base clock, and the description is written to device flash with a sequence of "ewrite"
' commands.
Imports System.Threading
Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.Pribero.Connections

Namespace Pribero.Devices
    Public Class DI245
        Implements IDevice
        Implements IWelrovan
        Friend Const ModelName As String = "DI-245"

#Region "Private Data"
        Private _Description As String
        Private _Running As Boolean ' Indicates if device is busy  running
        Public _Connection As UsbConnection
        Friend _commandBuffer() As Byte

        Private _acquiring As Boolean = False
        Private _DataBuffer() As Int16
        Private _asciData As String = ""
        Private _serialNumber As List(Of String)
        Private _dllName As String
        ''' <summary>
        ''' Status codes set in this class: 0 after a successful connect or serial-number read, 1
        ''' when the serial-number exchange throws, and 2 when Connect fails or throws.
        ''' </summary>
        Friend _status As Integer = 0
        Private _ModelNumber As String = ModelName
        Friend _key As String = ""
        Private _Channels As New List(Of IChannel)
        Private _HardwareRev As String = ""
        Private _StandAloneFlag As Boolean = False
        Private _ethernetSupportedFlag As Boolean = False
        Private _recordOnPUSupportedFlag As Boolean = False
        Private _syncSupportedFlag As Boolean = False
        Private _baseClockFrequency As Double = 8000
        Private _sampleInterval As Double = 0.1
        Private _decimationFactor As Integer = 1
        Private _burstrateDivider As Integer = 9
        ''' <summary>
        ''' Upper limit for DecimationFactor; larger values are clamped to it, not rejected.
        ''' </summary>
        Friend Const _maxDecimationFactor As Integer = 15
        Friend _burstRateDividerRange As Range(Of Integer)
        Private _averagingCounter As Integer = 1
        Private _maxAveragingCounter As Integer = 1
        Private _codasparDirectory As String = ""
        Private _defaultCodasparFilename As String = ""
        Private _welrovanAppName As String = ""
        Private _appDirectory As String = ""
        ''' <summary>
        ''' Filled in by the constructor with bounds 0 to 31.
        ''' </summary>
        Private _dllRange As New Range(Of Integer)
        Private _firwareRev As String = ""
        Private _sampleIntervalMode As Integer = 1

        ''' <summary>
        ''' Flash byte offset at which the 16-character description is stored; StoreToFlash splits
        ''' it into a 512-byte block and an offset within that block.
        ''' </summary>
        Private Const DI245_DESCRIPTION_OFFSET = 1024
        Friend Const FIRMWARE_REV_UTC_SUPPORTED As Single = 255
#End Region

#Region "Public Device-level Methods and Properties"

        ''' <summary>
        ''' The connection is only stored here; nothing is sent to the device until a lazily loaded
        ''' property or a command method is used.
        ''' </summary>
        Sub New(ByVal connection As UsbConnection)

            Me._Connection = connection

            Me._Description = ""
            Me._Running = False
            Me._acquiring = False
            Me._serialNumber = New List(Of String)

            Dim devicePortNumber As Integer
            ' Drops the first three characters of the port name and uses the rest as a number. For
            ' "COM5", Val gives 5, and the "D2" format pads it to "DI105NT.DLL"; "COM12" gives
            ' "DI112NT.DLL".
            Dim portString As String = Me._Connection.Port.Substring(3)
            If Val(portString) >= 0 Then
                devicePortNumber = Val(portString)
                Me._dllName = "DI1" & devicePortNumber.ToString("D2") & "NT.DLL"
            Else
                _dllName = ""
            End If
            Me._dllRange.Maximum = 31
            Me._dllRange.Minimum = 0
            _welrovanAppName = "di100ant.exe"
            _appDirectory = "newsk710"
            _defaultCodasparFilename = "codas245.bin"
            _codasparDirectory = "newsk710\drivers"
            ' BurstRateDivider accepts only values inside this range; the default divider of 9
            ' lies within it.
            _burstRateDividerRange = New Range(Of Integer)(3, 123)
        End Sub

        Public ReadOnly Property IsRunning As Boolean Implements IDevice.IsRunning
            Get
                Return Me._Running
            End Get
        End Property

        ''' <summary>
        ''' The capability flags below are initialised to False and are not changed anywhere in this
        ''' class.
        ''' </summary>
        Public ReadOnly Property StandaloneSupported As Boolean Implements IDevice.StandaloneSupported
            Get
                Return Me._StandAloneFlag
            End Get
        End Property

        Public ReadOnly Property EthernetSupported As Boolean Implements IDevice.EthernetSupported
            Get
                Return Me._ethernetSupportedFlag
            End Get
        End Property

        Public Property SyncSupported As Boolean
            Get
                Return _syncSupportedFlag
            End Get
            Set(value As Boolean)
            End Set
        End Property

        Public ReadOnly Property RecordOnPUSupported As Boolean Implements IDevice.RecordOnPUSupported
            Get
                Return Me._recordOnPUSupportedFlag
            End Get
        End Property

        Public ReadOnly Property Key As String Implements IDevice.Key
            Get
                ' An empty cached key triggers a device query. Because GetKey returns "" on a
                ' short or failed reply, the next read will ask the device again.
                If Me._key = "" Then
                    Me._key = Me.GetKey()
                End If
                Return Me._key
            End Get
        End Property

        ''' <summary>
        ''' Numerical value that indicates any 'sticky' errors set since the last DIO_GetStausDevice() call
        ''' </summary>
        ''' <value>value indicating error</value>
        ''' <returns>Integer indicating value of status variable</returns>
        ''' <remarks>a non-zero value indicates an error occurred
        ''' requires: status property
        ''' </remarks>
        Public Property Status As Integer Implements IDevice.Status
            Get
                Return _status
            End Get
            Set(value As Integer)
                _status = value
            End Set
        End Property

        ''' <summary>
        ''' Get the Firmware revision from the device
        ''' </summary>
        ''' <value>A string containing the current firmware revision for a device</value>
        ''' <returns>String with a two place decimal</returns>
        Public Property FirmwareRev As String Implements IDevice.FirmwareRev
            Get
                ' Same lazy pattern as Key. GetFirmwareRev returns "" on error, so a failed read
                ' is retried on the next access.
                If _firwareRev = "" Then
                    _firwareRev = Me.GetFirmwareRev()
                End If
                Return _firwareRev
            End Get
            Set(value As String)
                _firwareRev = value
            End Set
        End Property

        ''' <summary>
        ''' Current hardware revision of the device
        ''' </summary>
        ''' <value>"A" to "H"</value>
        ''' <returns>String containing hardware revision of device represented by a letter ranging
        ''' from "A" to "H". An empty string is returned in the event of an error.</returns>
        ''' <remarks>Revision is represented by 32-bit hex value that is returned. If "FFFFFFFF"
        ''' is returned from the device then "H" is stored to this property.</remarks>
        Public ReadOnly Property HardwareRev As String Implements IDevice.HardwareRev
            Get
                ' GetHardwareRev returns "" on error, so an empty cache sends "info 8" again on
                ' the next read.
                If _HardwareRev = "" Then
                    _HardwareRev = Me.GetHardwareRev()
                End If
                Return _HardwareRev
            End Get
        End Property

        ''' <summary>
        ''' Device model number
        ''' </summary>
        ''' <value>DI-245</value>
        ''' <returns>DI-245</returns>
        Public ReadOnly Property ModelNumber As String Implements IDevice.ModelNumber
            Get
                Return _ModelNumber
            End Get
        End Property

        ''' <summary>
        ''' Device serial number
        ''' </summary>
        ''' <value>Serial number of device</value>
        ''' <returns>Serial number of device.
        ''' An empty string indicates a device with no serial number or an error.</returns>
        Public Property SerialNumber As List(Of String) Implements IDevice.SerialNumber
            Get
                ' Queries the device only while the list is empty. The result is added even when
                ' it is "", so after one attempt the count is 1 and a blank serial number is never
                ' re-queried.
                If Me._serialNumber.Count = 0 Then
                    Me._serialNumber.Add(Me.GetSerialNumber)
                End If
                Return Me._serialNumber

            End Get
            Set(ByVal Value As List(Of String))
                Me._serialNumber = Value
            End Set
        End Property
        ''' <summary>
        ''' Device connection
        ''' </summary>
        ''' <value>Class derived from IConnection interface</value>
        ''' <returns>Class containing relevant information allowing an app to connect to the device</returns>
        Public Property Connection As IConnection Implements IDevice.Connection
            Get
                Return Me._Connection
            End Get
            Set(value As IConnection)
                ' The setter takes an IConnection but stores it in a UsbConnection field, so the
                ' assignment relies on a runtime conversion, and any other connection type throws
                ' InvalidCastException here.
                Me._Connection = value
            End Set
        End Property
        ''' <summary>
        ''' Connect device to app
        ''' </summary>
        ''' <returns>StartResultCode indicating success or failure</returns>
        ''' <remarks>Method only used under command and control application for incremental connect</remarks>
        Public Function Connect() As StartResultCode
            ' Success depends on IsConnected after the call rather than on Connect returning
            ' normally. Both the failure branch and an exception leave status 2.
            Try
                Me._Connection.Connect()
                If Me._Connection.IsConnected Then
                    Me._status = 0
                    Return StartResultCode.Success
                Else
                    Me._status = 2
                    Return StartResultCode.GeneralFailure
                End If
            Catch ex As Exception
                Me._status = 2
                Return StartResultCode.GeneralFailure
            End Try

        End Function
        ''' <summary>
        ''' Disconnect device from app
        ''' </summary>
        ''' <returns>StartResultCode indicating success or failure</returns>
        ''' <remarks>Method only used under command and control application for incremental connect</remarks>
        Public Function Disconnect() As StartResultCode
            ' Reports success only when the connection says it is no longer connected. Unlike
            ' Connect, this does not touch _status.
            Try
                Me._Connection.Disconnect()
                If Me._Connection.IsConnected Then
                    Return StartResultCode.GeneralFailure
                Else
                    Return StartResultCode.Success
                End If
            Catch ex As Exception
                Return StartResultCode.GeneralFailure
            End Try
        End Function
        ''' <summary>
        ''' Because it is Private, this value can only be read through an IDevice reference.
        ''' </summary>
        Private ReadOnly Property sampleIntervalMode As Integer Implements IDevice.sampleIntervalMode
            Get
                Return _sampleIntervalMode
            End Get
        End Property

        ''' <summary>
        ''' Sample interval
        ''' </summary>
        ''' <value>sample interval in seconds</value>
        ''' <returns>sample interval in seconds based on current baseClock, burstRateDivider and decimationFactor settings</returns>
        Public Property SampleInterval As Double Implements IDevice.SampleInterval
            Get
                ' Recomputed on every read from the divider, decimation factor and clock, so a
                ' value stored through the setter does not change what is read back.
                Return GetSampleInterval()

            End Get
            Set(ByVal Value As Double)
                Me._sampleInterval = Value
            End Set
        End Property
        ''' <summary>
        ''' Sample interval range
        ''' </summary>
        ''' <returns>range indicating minimum and maximum values for sample interval</returns>
        Public ReadOnly Property SampleIntervalRange As Range(Of Double) Implements IDevice.SampleIntervalRange
            Get

            End Get
        End Property

        Public Property DecimationFactor As Integer Implements IDevice.DecimationFactor
            Get
                Return _decimationFactor
            End Get
            Set(value As Integer)
                ' Clamps rather than rejects: setting 20 stores 15, while any value up to 15 is
                ' stored as given.
                If value <= _maxDecimationFactor Then
                    _decimationFactor = value
                Else
                    _decimationFactor = _maxDecimationFactor
                End If
            End Set
        End Property

        Public Property BurstRateDivider As Integer
            Get
                Return _burstrateDivider
            End Get
            Set(value As Integer)
                ' Values that ContainsValue rejects are ignored silently, and the previous divider
                ' stays in effect.
                If _burstRateDividerRange.ContainsValue(value) Then
                    _burstrateDivider = value
                End If

            End Set
        End Property


        Public Property AveragingCounter As Integer Implements IDevice.AveragingCounter
            Get
                Return _averagingCounter

            End Get
            Set(value As Integer)
                ' With the maximum fixed at 1, any value above 1 is stored as 1.
                If value <= _maxAveragingCounter Then
                    _averagingCounter = value
                Else
                    _averagingCounter = _maxAveragingCounter
                End If

            End Set
        End Property

        ReadOnly Property BaseClockFrequency As Double Implements IDevice.BaseClockFrequency
            Get
                Return _baseClockFrequency
            End Get
        End Property

        ''' <summary>
        ''' Device description
        ''' </summary>
        ''' <value>A device text string that can be programmed by the user
        ''' and is stored in non-volatile memory in the device.</value>
        ''' <returns>Text string containing user defined descriptor of device.
        ''' Returns an empty string if an error occurs. The string can store up
        ''' to 16 characters.</returns>
        Public Property Description As String
            Get
                ' Always asks the device; the _Description field written by the setter is not
                ' consulted here.
                Return GetDescription()
            End Get
            Set(ByVal Value As String)
                Dim temp As String = ""

                ' Forces exactly 16 characters so every write fills the same flash span. "Lab"
                ' becomes "Lab" followed by 13 spaces, and a 20-character value keeps its first 16
                ' characters.
                If Value.Length > 16 Then
                    temp = Value.Substring(0, 16)
                ElseIf Value.Length < 16 Then
                    temp = Value & Space(16 - Value.Length)
                Else
                    temp = Value
                End If
                ' StoreToFlash returns 0 on success and -1 on any error.
                Dim result As Integer = StoreToFlash(temp, DI245_DESCRIPTION_OFFSET)
                Me._Description = temp
            End Set
        End Property

        ''' <summary>
        ''' A list containing the device channel information for a specific device
        ''' </summary>
        ''' <returns>Read only collection containing device channels</returns>
        Public ReadOnly Property Channels As System.Collections.Generic.List(Of IChannel) Implements IDevice.Channels
            Get
                ' Returns a new list each time, so adding or removing items does not affect the
                ' device's own channel list; the channel objects themselves are shared.
                Return New List(Of IChannel)(Me._Channels)
            End Get
        End Property

#End Region

#Region "Private Device-level Methods and Properties"
        Private Function GetDescription() As String
            ' Sends NUL + "A9" and waits 100 ms for the whole reply before reading the buffered
            ' text, so a slower device reply is missed and treated as empty.
            Dim cmd As String = vbNullChar & "A9"
            Dim cmdAsc As Byte() = System.Text.Encoding.ASCII.GetBytes(cmd)
            Me._Connection.Write(cmdAsc, 0, Len(cmd))
            Thread.Sleep(100)
            cmd = Me._Connection._SerialPort.ReadExisting
            If Len(cmd) >= 19 Then
                Try
                    Dim pos As Integer = cmd.IndexOf("A9")
                    ' The description is the 16 characters that follow the "A9" echo. If too
                    ' little text follows the marker, Substring throws and the result is "".
                    cmd = cmd.Substring(pos + 2, 16)
                Catch ex As Exception
                    cmd = ""
                End Try

            Else
                cmd = ""
            End If
            Return cmd
        End Function

        Private Function GetSerialNumber() As String
            Dim cmd As String = ""
            Dim cmdReturn As String = ""

            Try
                ' Same request/sleep/read pattern with code "NZ", but with a 50 ms wait and an
                ' 8-character payload after the echo.
                cmd = vbNullChar & "NZ"
                Dim cmdAsc As Byte() = System.Text.Encoding.ASCII.GetBytes(cmd)
                Me._Connection.Write(cmdAsc, 0, Len(cmd))
                Thread.Sleep(50)
                cmd = Me._Connection._SerialPort.ReadExisting
                If Len(cmd) >= 12 Then
                    Try
                        Dim pos As Integer = cmd.IndexOf("NZ")
                        ' A reply without the "NZ" marker yields "" instead of throwing.
                        If pos >= 0 Then cmd = cmd.Substring(pos + 2, 8) Else cmd = ""
                    Catch ex As Exception
                        cmd = ""
                    End Try

                Else
                    cmd = ""
                End If
                cmdReturn = cmd
                ' Status is 0 whenever the port exchange itself completes, even when parsing
                ' produced an empty serial number.
                Me._status = 0
                Return cmdReturn
            Catch ex As Exception
                Me._status = 1
                Return cmdReturn
            End Try
        End Function

        Public Function SendCommandWithEcho(ByVal command As String, ByVal returnLength As Integer, ByVal timeout As Integer) As String Implements IDevice.SendCommandWithEcho

            Dim returnString As String = ""
            Try
                ' Only USB connections are handled; any other connection type returns Nothing, not
                ' "".
                If TypeOf (Me._Connection) Is UsbConnection Then
                    returnString = Module1.SendCommandEcho(Me._Connection, command, returnLength, timeout)
                Else : returnString = Nothing
                End If
            Catch ex As Exception
                ' Errors are logged through Module1 and swallowed, so callers receive the initial
                ' "" and must treat it as failure.
                Module1.logText = "Error in " & ex.TargetSite.Name & Chr(13) & Chr(10) & ex.Message & Chr(13) & Chr(10) & ex.StackTrace
                Module1.SaveToLogFile(Module1.logFileName, logText)

            End Try
            Return returnString

        End Function

        Private Function GetKey() As String
            ' Key read: code "A4", 100 ms wait, reply of at least 16 characters, and the 16
            ' characters after the marker are returned.
            Dim cmd As String = vbNullChar & "A4"
            Dim cmdAsc As Byte() = System.Text.Encoding.ASCII.GetBytes(cmd)
            Me._Connection.Write(cmdAsc, 0, Len(cmd))
            Thread.Sleep(100)
            cmd = Me._Connection._SerialPort.ReadExisting
            If Len(cmd) >= 16 Then
                Try
                    Dim pos As Integer = cmd.IndexOf("A4")
                    cmd = cmd.Substring(pos + 2, 16)
                Catch ex As Exception
                    cmd = ""
                End Try
            Else
                cmd = ""
            End If
            Return cmd
        End Function

        Private Function StoreToFlash(Data As String, ByVal offset As Integer) As Integer
            ' Any runtime error in the body jumps to L0, so the function returns -1 instead of
            ' throwing.
            On Error GoTo L0

            Dim command As String
            Dim userDataAsc() As Byte = System.Text.Encoding.ASCII.GetBytes(Data)
            Dim Buffer As Byte()


            ' For the description offset 1024: Fineoffset = 1024 Mod 512 = 0 and StartBlock =
            ' 1024, so byte i is written to position i of that block.
            Dim Fineoffset As Integer = offset Mod 512
            Dim StartBlock As Integer = offset - Fineoffset

            'Unlock locked address space
            command = "ewrite -1 " & StartBlock.ToString & vbCr
            Buffer = System.Text.Encoding.ASCII.GetBytes(command)
            Me._Connection.Write(Buffer, 0, Buffer.GetUpperBound(0) + 1)
            Thread.Sleep(100)
            Dim i As Integer

            For i = 0 To Len(Data) - 1

                ' Str adds a leading space to non-negative numbers, which is why "ewrite" has no
                ' trailing space. Byte 0 holding "L" (ASCII 76) becomes "ewrite 0 76" followed by
                ' CR.
                command = "ewrite" & Str(i + Fineoffset) & " " & userDataAsc(i).ToString & vbCr
                Buffer = System.Text.Encoding.ASCII.GetBytes(command)
                Me._Connection.Write(Buffer, 0, Buffer.GetUpperBound(0) + 1)
                ' Each write is followed by a 100 ms pause, so a 16-byte description takes about
                ' 1.7 seconds including the unlock command.
                Thread.Sleep(100)
            Next i
            ' set register to all "x's" so register can then be filled with all data bytes

            command = "ewrite -1 -1" & vbCr
            Buffer = System.Text.Encoding.ASCII.GetBytes(command)
            Me._Connection.Write(Buffer, 0, Buffer.GetUpperBound(0) + 1)
            ' In an Integer function, Return Nothing yields 0, which is the success value.
            Return Nothing
L0:
            Return -1
        End Function


        Private Function GetSampleInterval() As Double Implements IDevice.GetSampleInterval
            Dim SampleInterval As Double = 0
            Dim SampleRate As Double = 0
            Try


                ' Interval in seconds = divider × decimation ÷ clock. The defaults give 9 × 1 ÷
                ' 8000 = 0.001125 s; the extremes allowed by the setters give 3 × 1 ÷ 8000 =
                ' 0.000375 s and 123 × 15 ÷ 8000 = 0.230625 s.
                SampleRate = (_burstrateDivider * _decimationFactor) / _baseClockFrequency
                ' The rate variable already holds seconds per sample, so it is returned unchanged.
                SampleInterval = SampleRate
            Catch ex As Exception
                Dim msg As String = ex.Message
            End Try
            Return SampleInterval
        End Function

        Public Function SetSampleInterval(Interval As Double) As Double Implements IDevice.SetSampleInterval

        End Function

        ''' <summary>
        ''' The IWelrovan members below only read and write the names and paths that the constructor
        ''' set up.
        ''' </summary>
        Public Property CodasparDirectory As String Implements IWelrovan.CodasparDirectory
            Get
                Return _codasparDirectory
            End Get
            Set(value As String)
                _codasparDirectory = value
            End Set
        End Property

        Public ReadOnly Property DefaultCodasparFilename As String Implements IWelrovan.DefaultCodasparFilename
            Get
                Return _defaultCodasparFilename
            End Get
        End Property

        Public Property WelrovanAppName As String Implements IWelrovan.WelrovanAppName
            Get
                Return _welrovanAppName
            End Get
            Set(value As String)
                _welrovanAppName = value
            End Set
        End Property

        Public Property AppDirectory As String Implements IWelrovan.AppDirectory
            Get
                Return _appDirectory
            End Get
            Set(value As String)
                _appDirectory = value
            End Set
        End Property

        Public ReadOnly Property DllRange As Range(Of Integer) Implements IWelrovan.DllRange
            Get
                Return _dllRange
            End Get
        End Property

        Public Property DllName As String Implements IWelrovan.DllName
            Get
                Return _dllName
            End Get
            Set(value As String)
                _dllName = value
            End Set
        End Property

        Private Function GetFirmwareRev() As String


            Dim cmd As String
            Dim cmdBuffer(512) As Byte
            ' "info 2" asks for the firmware revision; the reply is read back through
            ' SendCommandWithEcho.
            cmd = "info 2"
            Dim cmddata As Byte() = System.Text.Encoding.ASCII.GetBytes(cmd)
            Dim wasConnected As Boolean = False
            Try
                ' send the command

                If Not Me._Connection.IsConnected Then
                    Me._Connection.Connect()
                Else
                    wasConnected = True
                End If
                cmd = SendCommandWithEcho(cmd, 2, 200)
                ' Strips whitespace, NULs and CRs so that only the hex digits reach Val.
                cmd = cmd.Trim
                cmd = cmd.Replace(vbNullChar, "")
                cmd = cmd.Replace(vbCr, "")

                ' The reply is read as hex and divided by 100. "FF" gives 255, which is formatted
                ' as "2.55"; an empty reply makes Val return 0, giving "0.00".
                cmd = (Val("&H" + cmd) / 100).ToString("F2")
                If Not wasConnected Then
                    Me._Connection.Disconnect()
                End If

            Catch ex As Exception
                ' A Nothing reply from a non-USB connection makes Trim throw, and it ends here
                ' with "" returned.
                logText = "Error in " & ex.TargetSite.Name & Chr(13) & Chr(10) & ex.Message & Chr(13) & Chr(10) & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                cmd = ""
            End Try

            Return cmd
        End Function


        Private Function GetHardwareRev() As String


            Dim cmd As String
            Dim cmdBuffer(512) As Byte
            ' "info 8" asks for the hardware revision; the connect and disconnect handling matches
            ' GetFirmwareRev.
            cmd = "info 8"
            Dim cmddata As Byte() = System.Text.Encoding.ASCII.GetBytes(cmd)
            Dim wasConnected As Boolean = False
            Try
                ' send the command

                If Not Me._Connection.IsConnected Then
                    Me._Connection.Connect()
                Else
                    wasConnected = True
                End If
                cmd = SendCommandWithEcho(cmd, 2, 200)
                cmd = cmd.Trim
                cmd = cmd.Replace(vbNullChar, "")
                cmd = cmd.Replace(vbCr, "")
                ' Only the all-F reply is mapped to a letter; any other cleaned reply is returned
                ' exactly as the device sent it.
                If cmd = "FFFFFFFF" Then
                    cmd = "H"
                End If
                If Not wasConnected Then
                    Me._Connection.Disconnect()
                End If

            Catch ex As Exception
                logText = "Error in " & ex.TargetSite.Name & Chr(13) & Chr(10) & ex.Message & Chr(13) & Chr(10) & ex.StackTrace
                SaveToLogFile(logFileName, logText)
                ' Any exception, including a Nothing reply from a non-USB connection, results in
                ' "", which leaves the HardwareRev cache empty so the next read asks again.
                cmd = ""
            End Try

            Return cmd
        End Function


#End Region

    End Class
End Namespace
