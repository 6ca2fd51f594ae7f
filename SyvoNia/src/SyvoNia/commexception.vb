Namespace SyvoNia
''' <summary>
''' Carries only a reason message, passed unchanged to ApplicationException.
''' </summary>
Friend Class CommException
    Inherits System.ApplicationException

    Sub New(ByVal Reason As String)
        MyBase.new(Reason)
    End Sub

End Class
End Namespace
