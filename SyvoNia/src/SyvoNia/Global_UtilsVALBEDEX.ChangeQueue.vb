Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX
Partial Public NotInheritable Class functions

    ''' <summary>Queues a changed device's ref for every web session; the pages dequeue it to refresh that device.</summary>
    Public Shared Sub AddDeviceToChangeQueue(ByVal dvRef As Integer)
        For Each s As SessionItem In SessionsList.Values
            If s IsNot Nothing AndAlso s.ChangeQueue IsNot Nothing Then s.ChangeQueue.Enqueue(dvRef)
        Next
    End Sub

End Class
End Module
End Namespace
