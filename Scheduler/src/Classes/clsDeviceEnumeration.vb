Namespace Classes
  ''' <summary>
  ''' Walks a snapshot of the device list taken by LoadIt. With filterByUser set, user holds a
  ''' comma-separated list of user names and only devices one of them may use are kept: an admin
  ''' sees every device, others those whose HSUserAccess (names joined by "|") holds "Any" or the
  ''' name. An empty user list keeps every device.
  ''' </summary>
  Public Class clsDeviceEnumeration
    Public user As String = ""
    Public filterByUser As Boolean
    Private mvarDevices As New List(Of DeviceClass)
    Private mvarIndex As Integer

    Public Sub LoadIt()
      Dim users As New List(Of String)
      If filterByUser AndAlso user IsNot Nothing Then
        For Each u As String In user.Split(","c)
          If u.Trim <> "" Then users.Add(u.Trim)
        Next
      End If
      mvarDevices.Clear()
      SyncLock Global_Lists.DeviceListSync.SyncRoot
        For Each de As DictionaryEntry In Global_Lists.DeviceListSync
          Dim dv As DeviceClass = TryCast(de.Value, DeviceClass)
          If dv Is Nothing Then Continue For
          If users.Count = 0 OrElse UserMayUse(dv, users) Then mvarDevices.Add(dv)
        Next
      End SyncLock
      mvarIndex = 0
    End Sub

    Private Function UserMayUse(ByVal dv As DeviceClass, ByVal users As List(Of String)) As Boolean
      Dim access As String = If(dv.HSUserAccess, "")
      For Each u As String In users
        If Global_Utils.CheckUserAccess(USER_ADMIN, u) Then Return True
        For Each a As String In access.Split("|"c)
          If a.Trim.ToLower = "any" OrElse a.Trim.ToLower = u.ToLower Then Return True
        Next
      Next
      Return False
    End Function

    Public ReadOnly Property Finished As Boolean
      Get
        Return mvarIndex >= mvarDevices.Count
      End Get
    End Property

    ''' <summary>
    ''' The next device, or Nothing once Finished.
    ''' </summary>
    Public Function GetNext() As DeviceClass
      If Finished Then Return Nothing
      mvarIndex += 1
      Return mvarDevices(mvarIndex - 1)
    End Function

    Public Sub Restart()
      mvarIndex = 0
    End Sub
  End Class
End Namespace
