Namespace SyvoNia
Partial Friend Class Web_Server
    ''' <summary>
    ''' The security-check script object; StopHTTPServer releases it.
    ''' </summary>
    Friend SecCheckScript As Object
End Class
End Namespace
