' LiveViewer: a stand-in for the outside LiveViewer.exe program that the dashboard starts from
' "View Live Data" (Form1.12 btnViewLiveData_Click -> Form1.5 StartViewer). The real viewer can't
' be had, so this only opens a window showing the device address it was started with, e.g.
'   mono LiveViewer.exe 10.77.0.2
Module Program

    Sub Main(ByVal args() As String)
        Dim address As String = If(args.Length > 0, String.Join(" ", args), "(no address given)")
        Dim form As New Form()
        form.Text = "LiveViewer (stand-in)"
        form.ClientSize = New Size(360, 120)
        Dim label As New Label()
        label.Dock = DockStyle.Fill
        label.TextAlign = ContentAlignment.MiddleCenter
        label.Text = "Live data stand-in" & vbCrLf & "Device address: " & address
        form.Controls.Add(label)
        Application.Run(form)
    End Sub

End Module
