Namespace SyvoNia
''' <summary>
''' One event callback registration held in CBObjList: a plug-in (PIName/PIInstance or ID), a script
''' (Script/ScriptProc), a local object's method (LocalObject/LocalFunction) or a generic type.
''' </summary>
Public Class objcb
    Public PIName As String
    Public PIInstance As String
    Public ID As String
    Public Script As String
    Public ScriptProc As String
    Public evtype As HomeSeerAPI.Enums.HSEvent
    Public LocalObject As Object
    Public LocalFunction As String
    Public GenericType As String
    Public Strikes As Integer

    ' Counts a failed call; the registration stays in CBObjList.
    Public Sub AddStrike()
        Strikes += 1
    End Sub
End Class

''' <summary>
''' One event waiting in hsapplication's callback queue.
''' </summary>
Public Class objCallback
    Public Event_Type As HomeSeerAPI.Enums.HSEvent
    Public Parms As Object
End Class
End Namespace
