Namespace SyvoNia
Partial Public Class eventsPageBuilder

    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

End Class
End Namespace
