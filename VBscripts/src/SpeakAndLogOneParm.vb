' Passes its argument's text, unchanged and unparsed, to hs.Speak, hs.WriteLog and the console.
Imports Scheduler
Imports HomeSeerAPI
Class SpeakAndLogOneParm

    Public Sub Main(ByVal Parms As Object)

        hs.Speak(Parms.ToString, False)
        hs.WriteLog("SampleScript", Parms.ToString)
        Console.WriteLine("Parm:" & Parms.ToString)

    End Sub

End Class
