Imports System.IO
Imports Xunit

''' <summary>The service starts, makes its folders and settings, serves its ports, stops, and starts again.</summary>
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
            ' an energy reading starts the energy worker, which must not keep the process alive at the stop
            Using client = Connect(Of IHSApplication)()
                Dim ed As New EnergyAPIModule.EnergyData(EnergyAPIModule.enumEnergyDirection.Consumed)
                ed.dvRef = client.ServiceProxy.NewDeviceRef("Meter S1")
                ed.Amount = 1
                Assert.True(client.ServiceProxy.Energy_AddData(ed.dvRef, ed))
            End Using
            Assert.True(prog.Stop())
            Assert.Contains("gLastShutdownOK=True", File.ReadAllText(Path.Combine(prog.Folder, "Config", "shutdown.ini")))

            ' Started again with the same lock file; a mistyped port falls back to 80 and is written back.
            Dim ini As String = Path.Combine(prog.Folder, "Config", "settings.ini")
            File.WriteAllText(ini, File.ReadAllText(ini).Replace("gWebSvrPort=" & prog.WebPort, "gWebSvrPort=80a"))
            prog.Start(80)
            Using wc As New Net.WebClient()
                Assert.Contains("<html", wc.DownloadString("http://127.0.0.1/devices.html"))
            End Using
            Assert.Contains("gWebSvrPort=80", File.ReadAllLines(ini))
            Assert.True(prog.Stop())
        End Using
    End Sub

End Class
