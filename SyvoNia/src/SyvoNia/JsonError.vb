Namespace SyvoNia
''' <summary>
''' The JSON body sent back for a failed request: {"error":"message"}.
''' </summary>
Friend Class JsonError
    Public Shared Function CreateJson(ByVal message As String) As String
        Return "{""error"":" & Newtonsoft.Json.JsonConvert.ToString(message) & "}"
    End Function
End Class
End Namespace
