Imports System.IO
Imports Xunit

''' <summary>S1: the service starts, makes its folders and settings, serves its ports, and stops.</summary>
Public Class StartTests

    <Fact>
    Public Sub ServiceStartsServesAndStops()
        Using prog As New RunningProgram()
            Assert.True(File.Exists(Path.Combine(prog.Folder, "Config", "settings.ini")))
            For Each d As String In {"Data", "Logs", "scripts", Path.Combine("html", "backups")}
                Assert.True(Directory.Exists(Path.Combine(prog.Folder, d)), d)
            Next
            Assert.Contains("<html", prog.Http("/devices.html"))
            Assert.True(RunningProgram.PortOpen(10400))
            Assert.True(prog.Stop())
            Assert.Contains("gLastShutdownOK=True", File.ReadAllText(Path.Combine(prog.Folder, "Config", "shutdown.ini")))
        End Using
    End Sub

End Class
