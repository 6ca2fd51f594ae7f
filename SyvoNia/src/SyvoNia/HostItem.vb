' Holds a host and instance pair, both starting as empty strings.
Namespace SyvoNia
Class HostItem
    Public host As String = ""
    Public instance As String = ""
End Class
End Namespace
