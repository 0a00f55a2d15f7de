''' <summary>
''' Dialog that edits one analog channel: its input range and, for a sensor channel, the scaling
''' m and b and the sensor units. OK writes the values to the channel; Cancel writes nothing.
''' </summary>
Public Class frmConfigAnalogChannel

    ''' <summary>
    ''' Must be set before the form loads, since Load fills the controls from it.
    ''' </summary>
    Private currentChannel As Pribero.Channels.IChannel

    Friend Property Channel() As Pribero.Channels.IChannel
        Get
            Return currentChannel
        End Get
        Set(ByVal value As Pribero.Channels.IChannel)
            currentChannel = value
        End Set
    End Property

    Private Sub frmConfigAnalogChannel_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Channel numbers are shown one-based, as in the trigger dialog.
            Me.Text = "Configure Analog Channel " & (currentChannel.Number + 1).ToString

            ' The list position matches the position in PossibleInputRanges, which InputRangeIndex
            ' stores.
            cmbInputRange.Items.Clear()
            If TypeOf currentChannel Is Pribero.Channels.IIn Then
                For Each aRange As Pribero.Range(Of Double) In CType(currentChannel, Pribero.Channels.IIn).PossibleInputRanges
                    cmbInputRange.Items.Add(aRange.ToString)
                Next
                If CType(currentChannel, Pribero.Channels.IIn).InputRangeIndex < cmbInputRange.Items.Count Then
                    cmbInputRange.SelectedIndex = CType(currentChannel, Pribero.Channels.IIn).InputRangeIndex
                End If
            End If
            cmbInputRange.Enabled = (cmbInputRange.Items.Count > 0)

            If TypeOf currentChannel Is Pribero.Channels.ISensor Then
                txtM.Text = CType(currentChannel, Pribero.Channels.ISensor).m.ToString
                txtB.Text = CType(currentChannel, Pribero.Channels.ISensor).b.ToString
                txtUnits.Text = CType(currentChannel, Pribero.Channels.ISensor).SensorUnits
                txtM.Enabled = True
                txtB.Enabled = True
                txtUnits.Enabled = True
            Else
                txtM.Text = ""
                txtB.Text = ""
                txtUnits.Text = ""
                txtM.Enabled = False
                txtB.Enabled = False
                txtUnits.Enabled = False
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            ' Both numbers are checked before anything is written, so a bad entry leaves the
            ' channel unchanged and the dialog open.
            If TypeOf currentChannel Is Pribero.Channels.ISensor Then
                If Not (IsNumeric(txtM.Text) And IsNumeric(txtB.Text)) Then
                    MsgBox("Scale (m) and Offset (b) must be numbers.")
                    Exit Sub
                End If
            End If

            If TypeOf currentChannel Is Pribero.Channels.IIn And cmbInputRange.SelectedIndex >= 0 Then
                CType(currentChannel, Pribero.Channels.IIn).InputRangeIndex = cmbInputRange.SelectedIndex
            End If

            If TypeOf currentChannel Is Pribero.Channels.ISensor Then
                CType(currentChannel, Pribero.Channels.ISensor).m = CDbl(txtM.Text)
                CType(currentChannel, Pribero.Channels.ISensor).b = CDbl(txtB.Text)
                CType(currentChannel, Pribero.Channels.ISensor).SensorUnits = txtUnits.Text
                ' Configure Device writes the scaling from the sensor range: the values m * count + b
                ' at both ends of the channel's data range.
                CType(currentChannel, Pribero.Channels.ISensor).SensorInputRange.Maximum = CDbl(txtM.Text) * (currentChannel.DataRange.Maximum + 1) + CDbl(txtB.Text)
                CType(currentChannel, Pribero.Channels.ISensor).SensorInputRange.Minimum = CDbl(txtM.Text) * currentChannel.DataRange.Minimum + CDbl(txtB.Text)
            End If

            Me.DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & ControlChars.CrLf & ex.Message & ControlChars.CrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

End Class
