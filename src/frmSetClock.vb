' Shows a device's clock on a form and sets it from the PC. The device must be assigned through
' Device before the form loads, because Load connects to it, reads its clock and starts a timer.
' Each tick reads the clock again. The Set Clock button writes the PC's timezone offset and the
' current UTC time. Clock reads are made of a "ymd" command and an "hms" command, joined with a
' space and parsed as one date. Closing the form stops the timer and then disconnects.
Imports System.Threading

Public Class frmSetClock

    Dim currentDevice As Pribero.Devices.IDevice


    ''' <summary>
    ''' utcFlag chooses how GetTime converts the device time: True treats it as UTC, False adds
    ''' localTimeOffset minutes instead.
    ''' </summary>
    Dim utcFlag As Boolean = True
    Dim utcFlagInitial As Boolean = True
    ''' <summary>
    ''' Holds the offset in minutes, taken from the device or, on timeout, from the PC.
    ''' </summary>
    Dim timezoneOffset As Integer

    Friend Property Device() As Pribero.Devices.IDevice
        Get
            Return currentDevice
        End Get
        Set(ByVal value As Pribero.Devices.IDevice)
            currentDevice = value
        End Set
    End Property

    ''' <summary>
    ''' The timer is stopped first so no tick sends a command after the connection is closed; any
    ''' failure is only logged.
    ''' </summary>
    Private Sub frmSetClock_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            tmrUpdateTime.Enabled = False
            currentDevice.Connection.Disconnect()
        Catch exThis As Exception
            logText = "Error in " & exThis.TargetSite.Name & ControlChars.CrLf & exThis.Message & ControlChars.CrLf & exThis.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub frmSetClock_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strTime As String = DateTime.UtcNow.ToString
        Dim timezoneString As String
        Dim nowUTC As Date = Now.ToUniversalTime
        Dim iniUTC As String

        Try
            ' A failed connect is logged and reported, but Load still goes on to query the device,
            ' and those failures land in the second Try's log.
            currentDevice.Connection.Connect()

            If currentDevice.Connection.IsConnected = False Then
                MsgBox("WelroVan Dashboard is not able to communicate with the selected device.  Confirm device is not being used by another application.")
            End If
        Catch exThis As Exception
            logText = "Error in " & exThis.TargetSite.Name & ControlChars.CrLf & exThis.Message & ControlChars.CrLf & exThis.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try

        Try

            If TypeOf currentDevice Is Pribero.Storage.ITimedStorage Then

                If (CType(currentDevice, Pribero.Storage.ITimedStorage)).UTCSupportFlag Then


                    ' NUL and carriage-return characters are stripped so the reply can be compared
                    ' as plain text; only the exact reply "1" clears the UTC flags.
                    iniUTC = currentDevice.SendCommandWithEcho("info L", 0, 100).Replace(Chr(0), "").Replace(Chr(13), "")

                    If iniUTC = "1" Then
                        utcFlag = False
                        utcFlagInitial = False
                        chkUTC.Checked = False
                    Else
                        utcFlag = True
                        utcFlagInitial = True
                        chkUTC.Checked = True
                    End If
                    chkUTC.Visible = True

                    timezoneString = currentDevice.SendCommandWithEcho("info Z", 0, 50).Replace(Chr(0), "").Replace(Chr(13), "")

                    ' A reply containing "timeout" falls back to the PC's own offset. For example,
                    ' at UTC-5 the difference between 15:00 UTC and 10:00 local gives -300.
                    If timezoneString.Contains("timeout") Then
                        timezoneOffset = DateDiff(DateInterval.Minute, nowUTC, nowUTC.ToLocalTime)
                    Else
                        ' Val reads the leading number of the reply; a reply with no leading
                        ' digits gives 0.
                        timezoneOffset = Val(timezoneString)
                    End If


                Else
                    chkUTC.Visible = False
                    chkUTC.Checked = True
                    utcFlag = True
                    utcFlagInitial = True
                End If
            Else
                chkUTC.Visible = False
                chkUTC.Checked = True
                utcFlag = True
                utcFlagInitial = True
            End If


            chkUTC.Visible = False
            chkUTC.Checked = True
            utcFlag = True
            utcFlagInitial = True

            ' GetTime returns an exception message instead of a date if the read fails, so the
            ' label shows that text.
            strTime = Me.GetTime

            lblDate.Text = strTime

            tmrUpdateTime.Enabled = True

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the clock with shorter timeouts than GetTime and always treats it as UTC. With Kind
    ''' Unspecified, ToLocalTime assumes UTC, so a device at 15:00 shows 10:00 on a PC at UTC-5.
    ''' </summary>
    Private Sub tmrUpdateTime_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrUpdateTime.Tick

        Dim yCommand As String
        Dim hmsCommand As String
        Dim strTime As String
        Dim strDate As String
        Dim newDateTime As DateTime
        Dim stopWatch As New Stopwatch
        Dim millisecs1 As Integer = 0
        Dim millisecs2 As Integer = 0

        Try
            stopWatch.Start()
            yCommand = "ymd"
            strDate = currentDevice.SendCommandWithEcho(yCommand, 10, 100)
            stopWatch.Stop()
            millisecs1 = stopWatch.ElapsedMilliseconds
            stopWatch.Reset()

            stopWatch.Restart()
            hmsCommand = "hms"
            strTime = currentDevice.SendCommandWithEcho(hmsCommand, 8, 100)
            stopWatch.Stop()
            millisecs2 = stopWatch.ElapsedMilliseconds

            strTime = strDate + " " + strTime

            Try
                ' Date.Parse uses the PC's current culture, so the device's date text must be
                ' readable in it.
                newDateTime = Date.Parse(strTime)
            Catch ex As Exception
                newDateTime = Date.Parse(strTime)
            End Try

            newDateTime = Date.Parse(strTime)

            lblDate.Text = newDateTime.ToLocalTime.ToString

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try

    End Sub

    ''' <summary>
    ''' One nowUTC value is used for both the offset and the clock, so both come from the same
    ''' instant.
    ''' </summary>
    Private Sub btnSetClock_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetClock.Click

        Try

            Dim nowUTC As Date = Now.ToUniversalTime
            Dim cmd As String
            Dim timezoneInts As Integer = 0

            btnSetClock.Enabled = False
            ' The timer is stopped so no tick queries the device between the set commands; if any
            ' step throws, the button and timer are enabled again.
            tmrUpdateTime.Enabled = False

            If TypeOf currentDevice Is Pribero.Storage.ITimedStorage Then

                ' The offset is local minus UTC in minutes. For example, at UTC+2 it is 120 and
                ' the command is "info Z 120". The offset is only sent when the device is
                ' ITimedStorage.
                timezoneInts = DateDiff(DateInterval.Minute, nowUTC, nowUTC.ToLocalTime)
                cmd = currentDevice.SendCommandWithEcho("info Z " & timezoneInts, 5, 600)


            End If

            ' SetTime returns 0 on success and a negative code otherwise, which is reported here;
            ' exceptions thrown here go to the Catch below.
            If Me.SetTime(nowUTC) <> 0 Then
                MsgBox("The device clock could not be set.")
            End If

            tmrUpdateTime.Enabled = True
            btnSetClock.Enabled = True

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            MsgBox("The device clock could not be set.")
            tmrUpdateTime.Enabled = True
            btnSetClock.Enabled = True
        End Try

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Uses longer timeouts than the tick. It returns the formatted local time, or the exception
    ''' message if sending or parsing fails.
    ''' </summary>
    Private Function GetTime() As String

        Dim yCommand As String
        Dim hmsCommand As String
        Dim strTime As String
        Dim strDate As String
        Dim newDateString As String
        Dim newDateTime As DateTime

        Try
            yCommand = "ymd"
            strDate = currentDevice.SendCommandWithEcho(yCommand, 10, 200)
            hmsCommand = "hms"
            strTime = currentDevice.SendCommandWithEcho(hmsCommand, 8, 200)
            strTime = strDate + " " + strTime
            newDateTime = Date.Parse(strTime)
            If utcFlag Then
                newDateString = newDateTime.ToLocalTime.ToString
            Else
                ' localTimeOffset is added as minutes to the parsed device time when the device is
                ' not in UTC mode.
                newDateString = newDateTime.AddMinutes(localTimeOffset).ToString
            End If

        Catch exThis As Exception
            logText = "Error in " & exThis.TargetSite.Name & ControlChars.CrLf & exThis.Message & ControlChars.CrLf & exThis.StackTrace
            SaveToLogFile(logFileName, logText)
            newDateString = exThis.Message
        End Try

        Return newDateString

    End Function

    ''' <summary>
    ''' Returns 0 on success, -1 if formatting the time failed and -2 if sending either command
    ''' failed. The date is sent before the time.
    ''' </summary>
    Private Function SetTime(ByVal currentTime As DateTime) As Integer
        Dim retString As String
        Dim returnCode As Integer = 0
        Dim ySetString As String
        Dim hmsSetString As String

        Try
            ' The invariant culture keeps "/" and ":" as the separators, so the command text does
            ' not depend on the PC's regional settings.
            ySetString = currentTime.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
            hmsSetString = currentTime.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture)

        Catch exThis As Exception
            logText = "Error in " & exThis.TargetSite.Name & ControlChars.CrLf & exThis.Message & ControlChars.CrLf & exThis.StackTrace
            SaveToLogFile(logFileName, logText)
            retString = exThis.Message
            returnCode = -1
        End Try


        Try
            ' The send step is skipped when formatting already failed, so the -1 code is kept.
            If returnCode = 0 Then
                Dim cmd = "ymd " & ySetString
                Dim rcvString As String = currentDevice.SendCommandWithEcho(cmd, 0, 600)
                ' A short pause separates the date command from the time command.
                Thread.Sleep(100)
                cmd = "hms " & hmsSetString
                rcvString = currentDevice.SendCommandWithEcho(cmd, 0, 600)
            End If

        Catch exThis As Exception
            logText = "Error in " & exThis.TargetSite.Name & ControlChars.CrLf & exThis.Message & ControlChars.CrLf & exThis.StackTrace
            SaveToLogFile(logFileName, logText)
            retString = exThis.Message
            returnCode = -2
        End Try

        Return returnCode

    End Function

    Private Sub chkUTC_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUTC.CheckedChanged

        ' CheckState is converted to Boolean: Unchecked gives False, while Checked and
        ' Indeterminate give True.
        utcFlag = chkUTC.CheckState


    End Sub
End Class
