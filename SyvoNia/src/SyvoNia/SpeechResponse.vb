' Holds the parts of a spoken reply (phrases, matched device or event, custom text, result type
' and flags) as public fields, mostly defaulted to empty or no result.
Imports HomeSeerAPI

Namespace SyvoNia
Friend Class SpeechResponse
    Public InitialPhrase As String = ""
    Public QualifyingPhrase_Pre As String = ""
    Public QualifyingPhrase_Post As String = ""
    Public CommandPhrase As String = ""
    ''' <summary>
    ''' Unlike the other string fields, this has no initializer, so it starts as Nothing rather than
    ''' an empty string.
    ''' </summary>
    Public DeviceName As String
    Public dv As Scheduler.Classes.DeviceClass = Nothing
    Public ev As Scheduler.Classes.EventClass = Nothing
    Public CustomResponse As String = ""
    Public ResponseType As eResponseType = eResponseType.NO_RESULT
    Public StatusOnly As Boolean
    Public Errored As Boolean = False
End Class
End Namespace
