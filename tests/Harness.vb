' Test helpers: the Ethernet device stand-in started in the device namespace of the private network
' the tests run in (netns.sh, $DASH_NET), and pumping the program's window messages while a test waits.

''' <summary>
''' One running stubs/DeviceSim: New starts it, Dispose stops it.
''' </summary>
Public Class DeviceStandIn
    Implements IDisposable

    Public Shared ReadOnly RepoRoot As String =
        Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(DeviceStandIn).Assembly.Location), "..", "..", "..", ".."))
    Public ReadOnly IP As String
    Public ReadOnly Received As New Collections.Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly sim As Process

    ''' <param name="args">model, serial, files folder, address (10.77.0.2 or 10.77.0.3)</param>
    Public Sub New(Optional model As String = "4108", Optional serial As String = "0000A001",
                   Optional folder As String = "-", Optional address As String = "10.77.0.2")
        IP = address
        Dim exe As String = Path.Combine(RepoRoot, "stubs", "DeviceSim", "bin", "Debug", "net48", "DeviceSim.exe")
        Dim net As String = If(Environment.GetEnvironmentVariable("DASH_NET"), "welrovan")
        Dim psi As New ProcessStartInfo("ip", String.Join(" ", "netns exec", net & "-dev mono", exe, model, serial, folder, address))
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        sim = Process.Start(psi)
        sim.StandardOutput.ReadLine()
        ' The stand-in logs each command it gets ("<- ud_start"); the lines are kept in Received,
        ' which also keeps a long run (a 1536-byte header) from filling the pipe and stalling it.
        Dim reader As New Threading.Thread(
            Sub()
                Dim line As String = sim.StandardOutput.ReadLine()
                While line IsNot Nothing
                    Received.Enqueue(line)
                    line = sim.StandardOutput.ReadLine()
                End While
            End Sub) With {.IsBackground = True}
        reader.Start()
    End Sub

    Public Shared Function MakeSamples() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "welrovan-files-" & Guid.NewGuid().ToString("N"))
        Dim exe As String = Path.Combine(RepoRoot, "stubs", "DeviceSim", "bin", "Debug", "net48", "DeviceSim.exe")
        Process.Start("mono", exe & " --make-samples " & folder).WaitForExit()
        Return folder
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not sim.HasExited Then sim.Kill()
        sim.WaitForExit()
    End Sub
End Class

''' <summary>
''' Base of the test classes that open the program's windows: after each test it disposes the
''' dialogs the program keeps as default instances (My.Forms), while the window system still runs.
''' </summary>
Public MustInherit Class ProgramTest
    Implements IDisposable

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Dim forms As Object = WindowsApplication1.My.MyProject.Forms
        For Each p As Reflection.PropertyInfo In forms.GetType().GetProperties()
            If GetType(Form).IsAssignableFrom(p.PropertyType) AndAlso p.CanWrite Then p.SetValue(forms, Nothing)
        Next
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' A tick of a closed window's timer may have set the flag without running its pass.
        inTimer = 0
    End Sub
End Class

Public Module Ui

    ''' <summary>
    ''' Runs the window messages (the program's BeginInvoke'd discovery passes among them) until the
    ''' condition holds or the time is up; returns the condition.
    ''' </summary>
    Public Function PumpUntil(condition As Func(Of Boolean), Optional timeoutMs As Integer = 10000) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        Loop While watch.ElapsedMilliseconds < timeoutMs
        Return condition()
    End Function

    ''' <summary>
    ''' Once a form of type T is open (a modal dialog the program shows), runs the action on it.
    ''' </summary>
    Public Sub WhenShown(Of T As Form)(action As Action(Of T))
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim shown As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible)
                If shown IsNot Nothing Then
                    timer.Stop()
                    timer.Dispose()
                    action(shown)
                End If
            End Sub
        timer.Start()
    End Sub

    ''' <summary>
    ''' Answers the next file dialog shown (Mono's dialog form), once it has stood a tick: its file
    ''' name box gets answer(the name it offered), and its Save/Open button is clicked.
    ''' </summary>
    Public Sub AnswerFileDialog(answer As Func(Of String, String))
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Dim seen As Form = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim form As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(d) d.Visible AndAlso d.GetType().Name = "DialogForm")
                If form Is Nothing OrElse form IsNot seen Then
                    seen = form
                    Return
                End If
                timer.Dispose()
                Dim dialog As Object = form.GetType().GetField("owner", flags).GetValue(form)
                Dim name As ComboBox = CType(GetType(FileDialog).GetField("fileNameComboBox", flags).GetValue(dialog), ComboBox)
                name.Text = answer(name.Text)
                CType(GetType(FileDialog).GetField("openSaveButton", flags).GetValue(dialog), Button).PerformClick()
            End Sub
        timer.Start()
    End Sub

    ''' <summary>
    ''' A private field of the program's object, read as the program holds it.
    ''' </summary>
    Public Function Field(Of T)(owner As Object, name As String) As T
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public
        Return CType(owner.GetType().GetField(name, flags).GetValue(owner), T)
    End Function

    ''' <summary>
    ''' The main window as the program's start builds it (My.Application's OnCreateMainForm), shown.
    ''' </summary>
    Public Function StartMainWindow() As Form1
        Dim app As New WindowsApplication1.My.MyApplication()
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        app.GetType().GetMethod("OnCreateMainForm", flags).Invoke(app, Nothing)
        Dim main As Form1 = CType(GetType(Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase).GetProperty("MainForm", flags).GetValue(app), Form1)
        ' The program ends with its window; here the next test's window follows, so the closed
        ' window's discovery timer is stopped with it.
        AddHandler main.FormClosed, Sub() Field(Of Timers.Timer)(main, "Timer1").Dispose()
        main.Show()
        Return main
    End Function
End Module
