''' <summary>
''' Opens the main window, checks its title and that its private Timer1 is enabled with a 500
''' millisecond interval, and closes the window even when an assertion fails.
''' </summary>
Public Class StartTests
    Inherits ProgramTest

    <Fact>
    Public Sub MainWindowOpensAndStartsTheHalfSecondDiscovery()
        Dim main As Form1 = StartMainWindow()
        Try
            Assert.Equal("WelroVan Dashboard", main.Text)
            Dim timer1 As Timers.Timer = Field(Of Timers.Timer)(main, "Timer1")
            Assert.True(timer1.Enabled)
            Assert.Equal(500.0, timer1.Interval)
        Finally
            main.Close()
        End Try
    End Sub
End Class
