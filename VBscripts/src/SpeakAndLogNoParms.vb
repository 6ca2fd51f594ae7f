' Ignores its argument and passes the fixed text "Sample Script" to hs.Speak and hs.WriteLog, then
' shows a message box.
Imports Scheduler
Imports HomeSeerAPI
Class SpeakAndLogNoParms

    Public Sub Main(ByVal Parms As Object)

        hs.Speak("Sample Script", False)
        hs.WriteLog("SampleScript", "Sample Script")
        MsgBox("Simple Sample Script:  SpeakAndLogNoParms", 0, "tenScripting")

    End Sub

End Class
