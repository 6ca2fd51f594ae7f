Namespace SyvoNia
    Public Module SpeechFiles
        ''' <summary>
        ''' Speaks txt into the wave file fname through the connected speaker clients (clsSpeech).
        ''' True when the file is there afterwards.
        ''' </summary>
        Public Function SpeakToFilelocal(ByVal txt As String, ByVal voice As String, ByVal fname As String) As Boolean
            Try
                If gSpeech Is Nothing Or fname Is Nothing Then Return False
                If txt Is Nothing Then txt = ""
                If voice Is Nothing Then voice = ""
                gSpeech.SpeakToFile(txt, fname, voice)
                Return IO.File.Exists(fname)
            Catch ex As Exception
                Global_Utils.WriteMon("Speech", "Error speaking to file " & fname & ": " & ex.Message)
            End Try
            Return False
        End Function
    End Module
End Namespace
