Namespace SyvoNia.TriggerTypes
    Public Class clsTrigger
        ' The context a script run is started from; passed where TriggerRunScript takes its Phone_Line (0 = none).
        Public Enum TriggerContext As Integer
            Identification = 0
        End Enum
    End Class
End Namespace
