Imports Scheduler
Imports HomeSeerAPI
Class SpeakAndLogMultipleParms

    Public Sub Main(ByVal Parms As Object)
        Dim parameterList() As String

        ' Note how we convert the parms object to a string and then split into the parameters.
        ' Delimiter between the parameters is | . This can be whatever you prefer.
        parameterList = Parms.ToString.Split(Convert.ToChar("|"))
        ' Part 0 is spoken and part 1 is logged. With no "|" in Parms, parameterList(1) is out of
        ' range.
        hs.Speak(parameterList(0), False)
        hs.WriteLog("SampleScript", parameterList(1))

    End Sub

End Class
