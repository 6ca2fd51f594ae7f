' Plain mutable holder for one record: Integer reference, Long, optional Double, text, flags.
Imports HomeSeerAPI

Namespace SyvoNia.AlvoTra
    Friend Class HistoryRecord
        Public [Ref] As Integer
        Public Ts As Long
        Public Value As Double?
        Public Str As String = Nothing
        Public Flags As Integer = 0
    End Class
End Namespace
