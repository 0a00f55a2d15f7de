' Sets up a circular recording on a device. On load it reads the sample interval and the current
' pre- and post-trigger lengths, counts enabled channels, and shows the total scan count, its
' duration and an estimated file size. The focusLevel flag, set when a control is entered, decides
' whether the duration spinners or the scan-count box drive tempScanCount. UpdateTriggerGroups
' then refreshes the other controls and the size label. OK checks the byte size, stores the count
' as the pre-trigger length with the trigger disabled, and closes the form; Device must be set
' before the form loads.
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero.Trigger
Imports WindowsApplication1.Pribero.Channels

Public Class frmConfigureCircular
    Private currentDevice As IDevice
    Private tempDevice As IDevice
    Private currentChannel As IChannel
    Private preTriggerLength As Double = 0
    Private postTriggerLength As Double = 0
    Private samplingInterval As Double = 1
    Private preTimeSpan As TimeSpan
    Private postTimeSpan As TimeSpan
    Private enabledChannels As Integer = 0
    ''' <summary>
    ''' Working scan count, changed by the controls and copied to myScanCount only when OK is
    ''' clicked.
    ''' </summary>
    Private tempScanCount As Long

    ' Define the focusLevel as: 0 for default, 1 for seconds, 2 for samples.
    ' Precedence order is in the rank indicated above. 
    Private focusLevel As Integer = 0

    Friend Property Device() As IDevice
        Get
            Return currentDevice
        End Get
        Set(ByVal value As IDevice)
            currentDevice = value
        End Set
    End Property

    Private Sub frmConfigureCircular_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim mtyrow As Integer = -1
        Dim scanLength As Double = 0
        Dim minutes As Double = 0
        Dim sminutes As String = ""
        Dim tempTimespan As TimeSpan
        Dim myDays As Double = 0
        Dim myHours As Double = 0
        Try

            ' Configure preTrigger group.
            samplingInterval = currentDevice.SampleInterval
            ' A circular record uses the whole stored length, so the pre- and post-trigger lengths
            ' are added together.
            tempScanCount = CType(currentDevice, Pribero.Trigger.ITrigger).PreTriggerLength + CType(currentDevice, Pribero.Trigger.ITrigger).PostTriggerLength
            enabledChannels = 0

            ' Count enabled channels
            Dim ichannel As IChannel
            For Each ichannel In currentDevice.Channels
                If ichannel.Enabled Then
                    enabledChannels += 1
                End If
            Next

            ' A failure here is only logged, and the rest of the load still runs.
            Try
                scanLength = myScanCount * currentDevice.SampleInterval
            Catch exp As Exception
                Dim et As String = exp.Message

                logText = "Error in " & exp.TargetSite.Name & vbNewLine & exp.Message & vbNewLine & exp.StackTrace
                SaveToLogFile(logFileName, logText)
            End Try

            ' Size estimate is 2 bytes per scan per enabled channel plus 1536 bytes, so 10000
            ' scans on 4 channels gives 81536 bytes, which the integer division shows as 81 KB.
            minutes = tempScanCount * 2 * enabledChannels + 1536
            sminutes = String.Format((minutes \ 1000).ToString, "0") & " KB"
            lblFileSize.Text = sminutes

            ' Duration in seconds is scans times interval, so 90061 scans at 1 s show as 1 day 1 h
            ' 1 min 1 s; fractions of a second are dropped.
            tempTimespan = TimeSpan.FromSeconds(tempScanCount * currentDevice.SampleInterval)
            lblPreDays.Text = tempTimespan.Days.ToString
            lblPreHours.Text = tempTimespan.Hours.ToString
            lblPreMinutes.Text = tempTimespan.Minutes.ToString
            lblPreSeconds.Text = tempTimespan.Seconds.ToString
            txtScanCount.Text = tempScanCount

        Catch exp As Exception
            Dim et As String = exp.Message
            logText = "Error in " & exp.TargetSite.Name & vbNewLine & exp.Message & vbNewLine & exp.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim filesizetest As Long
        ' We are editing a circular record configuration.
        myScanCount = tempScanCount

        ' Bytes are scans times channels times 2. With 4 channels the lower bound of 2048 bytes
        ' gives a minimum of 256 scans, and 256 × 4 × 2 passes.
        filesizetest = myScanCount * enabledChannels * 2
        If filesizetest < 1024 * 2 Then
            MsgBox("The minimum number of Scans to record must be no less than " & Math.Ceiling(1024 / enabledChannels) & " with " & enabledChannels.ToString & " channels enabled.")
            Exit Sub
        ElseIf filesizetest > 4294967296 Then
            MsgBox("The maximum number of Scans to record must be no greater than " & Math.Floor(4294967296 / enabledChannels / 2) & " with " & enabledChannels.ToString & " channels enabled.")
            Exit Sub
        End If

        ' The whole count becomes pre-trigger data with no post-trigger part, and the trigger is
        ' disabled.
        With CType(currentDevice, ITrigger)
            .PreTriggerLength = myScanCount
            .PostTriggerLength = 0
            .Slope = 1
            .Level = 0
            .Enabled = 0
        End With
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Recomputes the size with the 1536-byte overhead and refuses sizes above 4294967296 bytes,
    ''' leaving the labels as they were. It skips whichever control the user is editing so typed
    ''' input is not overwritten. It has no Return, so it yields 0.
    ''' </summary>
    Private Function UpdateTriggerGroups() As Integer

        Dim tempTimespan As TimeSpan
        Dim sfiles As String = ""
        Dim files As Long = (2 * tempScanCount * enabledChannels) + 1536
        If files > 4294967296 Then
            MsgBox("Filesize exceeds the 4GB limit.")
            Exit Function
        Else
            ' CInt rounds the kilobyte value here, whereas the load code truncates it.
            sfiles = String.Format(CInt(files / 1000).ToString, "0") & " KB"
            lblFileSize.Text = sfiles
        End If

        ' Do not update the preData groupboxes if the user clicked in them.
        If focusLevel <> 1 Then
            preTimeSpan = TimeSpan.FromSeconds(tempScanCount * samplingInterval)
            lblPreDays.Text = preTimeSpan.Days.ToString
            lblPreHours.Text = preTimeSpan.Hours.ToString
            lblPreMinutes.Text = preTimeSpan.Minutes.ToString
            lblPreSeconds.Text = preTimeSpan.Seconds.ToString
        End If

        ' Leave the text alone while the user is typing in it.
        If focusLevel <> 3 Then
            txtScanCount.Text = tempScanCount
        End If

    End Function

    Private Sub txtPreTriggerLength_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtScanCount.Leave

    End Sub

    Private Sub lblPreSeconds_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPreSeconds.ValueChanged, lblPreMinutes.ValueChanged, lblPreHours.ValueChanged, lblPreDays.ValueChanged
        ' This runs only for user edits, so the spinner updates made by UpdateTriggerGroups do not
        ' feed back. For example, 1 min 30 s at a 0.5 s interval gives 90 / 0.5 = 180 scans.
        If focusLevel = 1 Then
            Dim preSeconds As Double
            preSeconds = ((lblPreDays.Value * 24 + lblPreHours.Value) * 60 + lblPreMinutes.Value) * 60 + lblPreSeconds.Value
            tempScanCount = preSeconds / samplingInterval
            UpdateTriggerGroups()
        End If
    End Sub

    Private Sub txtPreTriggerLength_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtScanCount.TextChanged
        If focusLevel = 3 Then
            Try
                ' Val reads the leading number, so "12abc" gives 12 and an empty box gives 0.
                tempScanCount = Val(txtScanCount.Text)
                UpdateTriggerGroups()
            Catch exp As Exception
                ' Do nothing to allow the user to complete typing a number. 
            End Try
        End If

    End Sub

    Private Sub lblPreSeconds_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblPreDays.Enter, lblPreHours.Enter, lblPreMinutes.Enter, lblPreSeconds.Enter
        ' Set the focusLevel given the focused control.
        focusLevel = 1
    End Sub

    Private Sub lblPostSeconds_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
        focusLevel = 2
    End Sub

    Private Sub txtPreTriggerLength_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtScanCount.Enter
        ' Makes text changes count as user input and stops UpdateTriggerGroups from rewriting the
        ' box.
        focusLevel = 3
    End Sub

    Private Sub txtPostTriggerLength_Enter(ByVal sender As Object, ByVal e As System.EventArgs)
        focusLevel = 4
    End Sub

End Class
