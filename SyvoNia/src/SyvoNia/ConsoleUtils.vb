Imports System.IO

Namespace SyvoNia
Friend Class ConsoleUtils

    Friend Shared Function SendConsoleCtrlC(p As Process, ffmpegToolPath As String) As Boolean
        Dim processId As UInteger = CUInt(p.Id())
        Using sendCtrlCProcess As Process = Process.Start(New ProcessStartInfo(Path.Combine(ffmpegToolPath, "NReco.VideoConverter.SendCtrlC.exe"), processId.ToString()) _
        With {.WindowStyle = ProcessWindowStyle.Hidden, .CreateNoWindow = True, .UseShellExecute = False, .WorkingDirectory = ffmpegToolPath})
        ' Blocks until SendCtrlC.exe exits; only an exit code of 0 counts as the Ctrl+C having been
        ' sent.
        sendCtrlCProcess.WaitForExit()
        Return sendCtrlCProcess.ExitCode = 0
        End Using
    End Function
End Class
End Namespace
