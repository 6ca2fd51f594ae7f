' Holds the shared device and user lists, each a thread-synchronized wrapper over a private sorted
' list, and a list of strings.
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports HSCF.Communication.ScsServices.Service

Public Module Global_Lists

    Public DeviceListSync As New SortedList
    Public DeviceListSL As SortedList = SortedList.Synchronized(DeviceListSync)
    Private UserListSync As New SortedList
    Public UserList As SortedList = SortedList.Synchronized(UserListSync)
    Public gInHomeSeer As New List(Of String)

End Module
