Imports Xunit

''' <summary>The desktop start (VALBEDEX.exe under mono) creates the core and sets it going.</summary>
Public Class DesktopStartTests

    <Fact>
    Public Sub DesktopStartServesTheWebUi()
        Using prog As RunningProgram = RunningProgram.Desktop()
            Assert.Contains("<html", prog.Http("/devices.html"))
            Assert.True(RunningProgram.PortOpen(10400))
        End Using
    End Sub

End Class
