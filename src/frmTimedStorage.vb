' Lets the user view and synchronise a device's clock and set a timed recording window. On load
' the form reads the start time, end time and daily flag from the shared myHeader object and shows
' them in local time. It then starts a timer that polls the device clock with the ymd and hms
' commands. SetTime writes the PC's UTC time back with the same commands. btnOK joins the date and
' time pickers, checks the range and writes it back to myHeader in UTC before closing; errors in
' each handler are logged through SaveToLogFile rather than shown.
Option Explicit On
Imports WindowsApplication1.Pribero.Storage

Public Class frmTimedStorage
    Private Enum TimeVariable
        ClockTime
        StartRecordTime
        StopRecordTime
    End Enum

    ''' <summary>
    ''' Must be assigned through Device before the form loads, because Load calls GetTime, which
    ''' sends commands on it; a failure there is caught and logged.
    ''' </summary>
    Private currentDevice As Pribero.Devices.IDevice

    ''' <summary>
    ''' Hold the picked window in UTC; they are set and read only in btnOK.
    ''' </summary>
    Private endDateTime As DateTime
    Private startDateTime As DateTime

    Friend Property Device As Pribero.Devices.IDevice
        Get
            Return currentDevice
        End Get
        Set(ByVal value As Pribero.Devices.IDevice)
            currentDevice = value
        End Set
    End Property

    Private Sub frmTimedStorage_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Stops polling so that no tick sends device commands while the form closes.
        tmrUpdateTime.Enabled = False
    End Sub

    Private Sub frmTimedStorage_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sTime As String
        Try
            dtpStartDate.CustomFormat = "'Start Time:' hh:mm:ss MM/d/yyyy"
            dtpEndDate.CustomFormat = "'End Time:' hh:mm:ss MM/d/yyyy"

            lblDate.Text = ""

            ' In daily mode only the time of day matters, so the end date picker is disabled.
            If myHeader.DailyRecordFlag = True Then
                chkDailyRecording.Checked = True
                dtpEndDate.Enabled = False
            Else
                chkDailyRecording.Checked = False
                dtpEndDate.Enabled = True
            End If

            ' myHeader keeps its times in UTC; they are shown here in local time and converted
            ' back to UTC in btnOK.
            dtpStartDate.Value = myHeader.StartDateTime.ToLocalTime()
            dtpStartTime.Value = myHeader.StartDateTime.ToLocalTime()
            dtpEndDate.Value = myHeader.endDateTime.ToLocalTime()
            dtpEndTime.Value = myHeader.endDateTime.ToLocalTime()
            sTime = GetTime()
            lblDate.Text = sTime

            ' Reached only if nothing above throws, so an error while loading leaves the clock
            ' label unpolled.
            tmrUpdateTime.Enabled = True

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub btnSyncTime_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSyncTime.Click
        Try
            Dim CurrentTime As DateTime

            ' Now.ToUniversalTime gives a Utc-kind value, which the second ToUniversalTime in
            ' SetTime leaves unchanged.
            CurrentTime = Now.ToUniversalTime

            SetTime(CurrentTime)

        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try

    End Sub

    Private Sub tmrUpdateTime_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrUpdateTime.Tick
        Dim ClockTime, ymd, hms As String
        Dim myDate As DateTime

        Try
            ymd = "ymd"

            ymd = currentDevice.SendCommandWithEcho(ymd, 10, 200)
            hms = "hms"

            hms = currentDevice.SendCommandWithEcho(hms, 8, 200)

            ClockTime = hms & " " & ymd

            ' Date.Parse yields an Unspecified kind, which ToLocalTime treats as UTC, so the
            ' device clock is read as UTC and shown in local time.
            myDate = Date.Parse(ymd + " " + hms)
            lblDate.Text = Date.Parse(myDate).ToLocalTime.ToShortDateString & " " & Date.Parse(myDate).ToLocalTime.ToLongTimeString



        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Function GetTime() As String
        Dim ymd, hms, ClockTime As String
        Dim myDate As DateTime

        Try
            ymd = "ymd"

            ymd = currentDevice.SendCommandWithEcho(ymd, 10, 200)
            hms = "hms"

            hms = currentDevice.SendCommandWithEcho(hms, 8, 200)

            ClockTime = ymd & " " & hms

            ' Same read as the timer tick; on failure the exception message is returned instead,
            ' so Load shows the error text in the label.
            myDate = Date.Parse(ClockTime)
            Return Date.Parse(myDate).ToLocalTime.ToShortDateString & " " & Date.Parse(myDate).ToLocalTime.ToLongTimeString


        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Return ex.Message

        End Try
    End Function

    ''' <summary>
    ''' Returns 0 on success, -1 if formatting failed and nothing was sent, and -2 if a send threw.
    ''' InvariantCulture keeps the slashes and colons whatever the PC's regional settings; for
    ''' example, a UTC time of 2:05:09 PM sends hms 14:05:09.
    ''' </summary>
    Private Function SetTime(ByVal currentTime As DateTime) As Integer
        Dim ymd, hms As String
        Dim msg As String
        Dim returnCode As Integer = 0

        Try
            ymd = currentTime.ToUniversalTime.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture)
            hms = currentTime.ToUniversalTime.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim sMsg As String = ex.Message
            returnCode = -1
        End Try

        Try
            ' The send step runs only when formatting succeeded, and the device replies are not
            ' examined.
            If returnCode = 0 Then
                msg = "ymd " & ymd
                Dim ymdReply As String = currentDevice.SendCommandWithEcho(msg, 10, 200)


                msg = "hms " & hms
                Dim hmsReply As String = currentDevice.SendCommandWithEcho(msg, 8, 200)

            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim sMsg As String = ex.Message
            returnCode = -2
        End Try


        Return returnCode
    End Function

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub


    Private Sub chkDailyRecording_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDailyRecording.Click
        ' Repeats the rule from Load so that the end date picker follows the checkbox.
        If chkDailyRecording.CheckState = CheckState.Checked Then
            dtpEndDate.Enabled = False
        Else
            dtpEndDate.Enabled = True
        End If

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim timeRange As Double = 0
        Try   ''combine user input date times
            ' Each pair of pickers gives the date from one control and the time of day from the
            ' other, and the joined local time is converted to UTC.
            startDateTime = Date.Parse(dtpStartDate.Value.ToShortDateString & " " & dtpStartTime.Value.ToLongTimeString).ToUniversalTime
            endDateTime = Date.Parse(dtpEndDate.Value.ToShortDateString & " " & dtpEndTime.Value.ToLongTimeString).ToUniversalTime

            If chkDailyRecording.CheckState = CheckState.Checked Then ''in daily record mode the date is irrelevant just the time
                Dim DIFF_IN_SECONDS As Integer = 9
                ' Parsing only the time strings puts both on today's date, so the gap is measured
                ' within one day and its sign is ignored. For example, start 23:30:00 and end
                ' 00:10:00 give 84000 s and are accepted, while 08:00:00 and 08:00:30 give 30 s
                ' and are rejected.
                timeRange = Math.Abs(DateDiff(DateInterval.Second, Date.Parse(dtpEndTime.Value.ToLongTimeString), Date.Parse(dtpStartTime.Value.ToLongTimeString)))
                If timeRange < 60 Then
                    MsgBox("End time must be at least 1 minute before or after Start time.")
                    Exit Sub
                End If
            Else
                ' An end less than a minute after the start is rejected.
                timeRange = DateDiff(DateInterval.Second, startDateTime, endDateTime)
                ' An end before the start gives a negative value and is rejected as well.
                If timeRange < 60 Then
                    MsgBox("End time must be at least 1 minute after Start time.")
                    Exit Sub
                End If
            End If
            ' startDateTime already has Utc kind, so this ToUniversalTime leaves it unchanged.
            myHeader.StartDateTime = startDateTime.ToUniversalTime
            myHeader.endDateTime = endDateTime.ToUniversalTime
            ' CheckState is assigned as its enum value, where Unchecked is 0 and Checked is 1.
            myHeader.DailyRecordFlag = chkDailyRecording.CheckState
            ' The form closes only once the checks pass; a rejected range returns early and leaves
            ' the form open.
            Me.Close()
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbNewLine & ex.Message & vbNewLine & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

End Class
