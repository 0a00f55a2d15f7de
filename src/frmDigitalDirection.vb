' Lets the user view and set the direction (Input or Switch) of each bit on a device's plain
' digital channel. On load it finds the first digital channel that is neither a frequency nor a
' counter channel. It then reads the current direction mask with the "endo" command and sets each
' combo box whose Tag holds a bit index. The configure button rebuilds the mask from the combo
' boxes and sends it back. Device must be set before the form loads, and the click handler relies
' on tempChannel still holding the channel the load loop stopped on.
Imports WindowsApplication1.Pribero.Channels
Imports WindowsApplication1.Pribero.Devices
Imports WindowsApplication1.Pribero
Public Class frmDigitalDirection
    Private currentDevice As IDevice
    ''' <summary>
    ''' Serves as the load loop's variable, so after Exit For it keeps referring to the plain
    ''' digital channel, which the click handler reuses.
    ''' </summary>
    Private tempChannel As WindowsApplication1.Pribero.Channels.IChannel
    ''' <summary>
    ''' Bitmask read from the device, where a set bit means that bit is a Switch.
    ''' </summary>
    Private IODirection As Integer
    Private iDigitalBitCount As Integer = 0
    Private iFrequencyChannel As Integer = 0
    Private iCounterChannel As Integer = 0
    Private iDigitalChannel As Integer = 0
    Private frequencyRange As WindowsApplication1.Pribero.Range(Of Double)

    Friend Property Device() As IDevice
        Get
            Return Me.currentDevice
        End Get
        Set(ByVal value As IDevice)
            currentDevice = value
        End Set
    End Property

    Private Sub frmDigitalDirection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            For Each tempChannel In currentDevice.Channels
                If TypeOf tempChannel Is IDigital Then
                    If TypeOf tempChannel Is IFrequency Then
                        iFrequencyChannel = tempChannel.Number
                    ElseIf TypeOf tempChannel Is ICounter Then
                        iCounterChannel = tempChannel.Number
                    Else
                        iDigitalChannel = tempChannel.Number
                        ' Ports.Maximum is the highest bit index, so a maximum of 7 gives 8 bits.
                        iDigitalBitCount = CType(tempChannel, IDigital).Ports.Maximum + 1
                        Exit For
                    End If
                End If
            Next

            ' No plain digital channel was found, so there is nothing to configure and the form
            ' closes.
            If iDigitalBitCount = 0 Then
                Me.Close()
                Exit Sub
            End If

            Dim response As String
            response = currentDevice.SendCommandWithEcho("endo", 1, 200)
            ' Val takes the leading number of the reply, so a non-numeric reply gives 0 and every
            ' bit shows as Input.
            IODirection = CInt(Val(response))

            For Each ctrl As Control In Me.Controls

                If ctrl.GetType() Is GetType(ComboBox) Then
                    If CInt(ctrl.Tag) <= CType(tempChannel, IDigital).Ports.Maximum Then
                        ctrl.Enabled = True
                        CType(ctrl, ComboBox).Items.Clear()
                        CType(ctrl, ComboBox).Items.Add("Input")
                        CType(ctrl, ComboBox).Items.Add("Switch")

                        ' For Tag 2 the mask bit is 4, and with IODirection 5 (binary 101) the
                        ' result is 4, so the combo shows Switch.
                        Dim tmp As Integer = (2 ^ CInt(ctrl.Tag)) And IODirection

                        If tmp = 0 Then
                            CType(ctrl, ComboBox).SelectedIndex = 0
                        Else
                            CType(ctrl, ComboBox).SelectedIndex = 1
                        End If
                    Else
                        ' Combos for bits beyond the channel's width stay disabled.
                        ctrl.Enabled = False
                    End If
                End If
            Next
        Catch ex As Exception
            ' Logs the failing method, message and stack trace, then closes the form.
            logText = "Error in " & ex.TargetSite.Name & vbCrLf & _
                      ex.Message & vbCrLf & _
                      ex.StackTrace
            SaveToLogFile(logFileName, logText)
            Me.Close()
        End Try
    End Sub

    Private Sub btnConfigureDigitalIO_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnConfigureDigitalIO.Click
        Dim newDirection As Integer = 0
        Dim IODirectionString As String = ""

        For Each ctrl As Control In Me.Controls

            If ctrl.GetType() Is GetType(ComboBox) Then
                If CInt(ctrl.Tag) <= CType(tempChannel, IDigital).Ports.Maximum Then
                    If CType(ctrl, ComboBox).SelectedIndex = 1 Then
                        ' If bits 0 and 3 are set to Switch, the mask is 1 Or 8 = 9, which is sent
                        ' as "endo 9".
                        newDirection = newDirection Or (2 ^ CInt(ctrl.Tag))
                    End If
                End If
            End If
        Next

        IODirectionString = CStr(newDirection)
        IODirectionString = currentDevice.SendCommandWithEcho("endo " & IODirectionString, 1, 200)

        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class
