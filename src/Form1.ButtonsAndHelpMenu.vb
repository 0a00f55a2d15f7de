Imports System.IO
Imports System.Collections.Generic
Imports System.Threading
Imports WindowsApplication1.Pribero.Devices


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer


#Region "Control Event Handlers"

    Private Sub btnStartRecording_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartRecording.Click
        Dim Response As String
        Dim bfound As Boolean
        Try
            'Start or terminate autonomous (host PC independent) recording.  
            bfound = False

            'Get selected device
            If ListView1.CheckedItems.Count < 1 Then
                MsgBox("Please select a device and try again.")
                Exit Sub
            End If
            If ListView1.CheckedItems.Count > 1 Then
                MsgBox("Please select only 1 device and try again.")
                Exit Sub
            End If
            ' IndexOf must be greater than zero, so the first column needs an "E" after its first
            ' character. An "E" at position 0 returns 0 and is rejected like a missing one.
            If ListView1.CheckedItems(0).SubItems(0).Text.IndexOf("E") > 0 Then
                'Continue
            Else
                MsgBox("This feature is only supported by devices using an ethernet connection.")
                Exit Sub
            End If
            ' The first device whose SerialNumber(0) equals the second column's text wins. Later
            ' matches are never reached.
            For Each kvp As KeyValuePair(Of String, IDevice) In myDevices
                Dim device As IDevice = kvp.Value
                If device.SerialNumber(0) = ListView1.CheckedItems(0).SubItems(1).Text Then
                    ' This sets the shared myDevice that the menu handlers below pass to their
                    ' dialogs.
                    myDevice = device
                    bfound = True
                    Exit For
                End If
            Next
            If bfound Then
                'Connect to device if not already connected.
                If myDevice.Connection.IsConnected Then
                Else
                    myDevice.Connection.Connect()
                    If myDevice.Connection.IsConnected = False Then
                        MsgBox("WelroVan Dashboard is not able to communicate with the selected device.  Confirm device is not being used by another application.")
                        Exit Sub
                    End If
                End If

                ' The button caption is the only record of recording state. Any caption other than
                ' this exact text sends ud_stop.
                If btnStartRecording.Text = "Start Stand Alone Recording" Then
                    Response = myDevice.SendCommandWithEcho("ud_start", 1, 200)
                    ' The caption flips only when the device answered. An empty or timed-out
                    ' reply leaves it, and the user is told below.
                    If Response <> "" AndAlso Response <> "timeout" Then btnStartRecording.Text = "Stop Stand Alone Recording"
                Else
                    Response = myDevice.SendCommandWithEcho("ud_stop", 1, 200)
                    If Response <> "" AndAlso Response <> "timeout" Then
                        btnStartRecording.Text = "Start Stand Alone Recording"
                        ' Live viewing is only offered while recording, so stopping turns it off.
                        btnViewLiveData.Enabled = False
                    End If
                End If
                If Response = "" OrElse Response = "timeout" Then
                    MsgBox("WelroVan Dashboard is not able to communicate with the selected device.  Confirm device is not being used by another application.")
                End If
                ' The device is disconnected after every command, even if it was connected before
                ' the click.
                myDevice.Connection.Disconnect()
            Else
                'No device received - cannot continue
                MsgBox("Please select a device and try again.")
            End If
        Catch ex As Exception
            ' Errors here are written to the log file and shown to the user.
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            If bfound AndAlso myDevice.Connection.IsConnected Then myDevice.Connection.Disconnect()
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub btnViewLiveData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewLiveData.Click
        Dim Path As String


        'Only want to execute if Recording

        If ListView1.CheckedItems.Count = 1 Then
            If ListView1.CheckedItems(0).SubItems(0).Text.IndexOf("E") > 0 Then
                'Continue
            Else
                MsgBox("This feature is only supported by devices using an ethernet connection.")
                Exit Sub
            End If
            ' The third column must read exactly "Recording". Any other status text is refused.
            If ListView1.CheckedItems(0).SubItems(2).Text = "Recording" Then
                'Continue
            Else
                MsgBox("This feature is only supported by devices while recording to onboard USB.")
                Exit Sub
            End If
            ' The fifth column's text goes to LiveViewer.exe unchanged.
            Path = ListView1.CheckedItems(0).SubItems(4).Text
            Call StartViewer("LiveViewer.exe", Path)
        Else
            'Disable button if more than one checkbox checked
            btnViewLiveData.Enabled = False
        End If
    End Sub

    Private Sub AssignIPAddressToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AssignIPAddressToolStripMenuItem.Click
        'Set Devices on Ethernet with new IP address
        With frmNetworkConfiguration

            ' No checked-item test here, so the dialog gets whatever myDevice holds, which may be
            ' Nothing.
            .Device = myDevice
            .ShowDialog()
        End With
    End Sub

    Private Sub SelectNetworkAdapterToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectNetworkAdapterToolStripMenuItem.Click
        'Select the network adapter (of multiple) to be used for recording on LAN
        With frmChangeAdapter
            .Device = myDevice
            .ShowDialog()
        End With
    End Sub
    Private Sub CheckForUpgradeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckForUpgradeToolStripMenuItem.Click
        'Allow user to change various device settings
        If ListView1.CheckedItems.Count > 1 Then
            MsgBox("Select only 1 device to configure")
            Exit Sub
        ElseIf ListView1.CheckedItems.Count = 0 Then
            Exit Sub
        Else
            'Continue…
        End If

        ' This only tests myDevice, not that it matches the checked row.
        If IsNothing(myDevice) Then
            Exit Sub
        End If
        ' Timer1 stays stopped while the modal dialog is open. It restarts only when
        ' bDiscoverDevicesButton is False.
        Timer1.Stop()
        With frmEventRecorderSetup
            .Device = myDevice                      '<- here is what we pass to the form. calling form according to name          
            .ShowDialog()
            ' The device reference is cleared before Dispose, so the form keeps no reference to
            ' the device. The next use of the form name creates a fresh default instance.
            .Device = Nothing
            .Dispose()
        End With
        If bDiscoverDevicesButton = False Then
            Timer1.Start()
        End If
    End Sub

  
    Private Sub DiscoverySubroutine()

    End Sub
    
    ''' <summary>
    ''' Same body as DeviceInfoMenuItem_Click, except that here zero checked devices exits silently.
    ''' </summary>
    Private Sub DeviceInfoToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DeviceInfoToolStripMenuItem.Click
        'Using the Device Info Menu Item available from the Dashboard Tool Strip, display information back the device that was selected in the List View Grid.
        Try
            If ListView1.CheckedItems.Count > 1 Then
                MsgBox("Select only 1 device")
                Exit Sub
            ElseIf ListView1.CheckedItems.Count = 0 Then
                Exit Sub
            Else
                'Continue…
            End If

            If IsNothing(myDevice) Then
            Else
                Timer1.Stop()
                With frmDeviceInfo
                    .Device = myDevice                      '<- here is what we pass to the form. calling form according to name          
                    .ShowDialog()
                    .Device = Nothing
                    .Dispose()
                End With
                If bDiscoverDevicesButton = False Then
                    Timer1.Start()
                End If
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim msg As String = ex.Message
        End Try
    End Sub


    ''' <summary>
    ''' Same body as DeviceInfoToolStripMenuItem_Click, but zero checked devices shows a message.
    ''' </summary>
    Private Sub DeviceInfoMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeviceInfoMenuItem.Click
        'Using the Device Info Menu Item available from the Dashboard Tool Strip, display information back the device that was selected in the List View Grid.
        Try
            If ListView1.CheckedItems.Count > 1 Then
                MsgBox("Select only 1 device")
                Exit Sub
            ElseIf ListView1.CheckedItems.Count = 0 Then
                MsgBox("No device selected.  Please select a device and try again.")
                Exit Sub
            Else
                'Continue…
            End If


            If IsNothing(myDevice) Then
            Else
                Timer1.Stop()
                With frmDeviceInfo
                    .Device = myDevice                      '<- here is what we pass to the form. calling form according to name          
                    .ShowDialog()
                    .Device = Nothing
                    .Dispose()
                End With
                If bDiscoverDevicesButton = False Then
                    Timer1.Start()
                End If
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim msg As String = ex.Message
        End Try
    End Sub


    Private Sub EnterUnlockCodeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EnterUnlockCodeToolStripMenuItem.Click
        'Sets activated flag in Dashboard Database once activation code is correct.
        Try
            If ListView1.CheckedItems.Count > 1 Then
                MsgBox("Select only 1 device")
                Exit Sub
            ElseIf ListView1.CheckedItems.Count = 0 Then
                MsgBox("No device selected.  Please select a device and try again.")
                Exit Sub
            Else
                'Continue…
            End If

            If IsNothing(myDevice) Then
            Else
                Timer1.Stop()
                ' As with the other dialogs, the form is disposed after closing, so each unlock
                ' attempt starts from a new form.
                With frmUnlockCode
                    .Device = myDevice                      '<- here is what we pass to the form. calling form according to name          
                    .ShowDialog()
                    .Device = Nothing
                    .Dispose()
                End With
                If bDiscoverDevicesButton = False Then
                    Timer1.Start()
                End If
            End If
        Catch ex As Exception
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & ex.Message & vbCrLf & ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Dim msg As String = ex.Message
        End Try
    End Sub


    Private Sub ExpertModeToolStripMenuItem_CheckedChanged(sender As Object, e As EventArgs) Handles ExpertModeToolStripMenuItem.CheckedChanged
        ' bExpertMode always mirrors the menu item's checked state.
        bExpertMode = ExpertModeToolStripMenuItem.Checked
    End Sub

    Private Sub Form1_Leave(sender As Object, e As EventArgs) Handles Me.Leave

    End Sub


#End Region

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
