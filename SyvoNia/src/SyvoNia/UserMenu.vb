' Holds one user menu entry as plain fields: the top-level label, name, link and index.
Namespace SyvoNia
Public Class UserMenu
    Public TopLevel As String
    Public Name As String
    Public Link As String
    Public index As Integer
End Class
End Namespace
