' Pairs a display name with a value, both defaulting to empty strings.
Namespace SyvoNia
Public Class dropPair
    Public name As String = ""
    Public value As String = ""

    Public Sub New(p_name As String, p_value As String)
        name = p_name
        value = p_value
    End Sub
End Class
End Namespace
