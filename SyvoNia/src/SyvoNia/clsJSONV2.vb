Imports System.Web
Imports Newtonsoft.Json
Imports Scheduler

Namespace SyvoNia
''' <summary>
''' JSON requests outside "/json?request=..." (see Web_UI_JSON): "/json/plugins" lists the
''' plug-ins; "/json/plugins/{id}/{page}" hands the query (GET) or body (POST) to that plug-in's
''' PostBackProc for a page it registered, as the default page does for plug-in page posts.
''' </summary>
Public Class clsJSONV2

    Public Shared Function HandleV2Query(ByRef state As StateObject, ByVal queryString As String) As String
        Return Handle(state, If(queryString, ""))
    End Function

    Public Shared Function HandleV2Post(ByRef state As StateObject, ByVal Data As String) As String
        Return Handle(state, If(Data, ""))
    End Function

    Private Shared Function Handle(ByRef state As StateObject, ByVal data As String) As String
        Dim path As String = state.Link
        If path.Contains("?") Then path = path.Substring(0, path.IndexOf("?"))
        Dim parts() As String = HttpUtility.UrlDecode(path).Trim("/"c).Split("/"c)

        If parts.Length < 2 OrElse parts(1).ToLower <> "plugins" Then
            Return "{ ""Response"":""Error, unknown request"" }"
        End If

        If parts.Length = 2 Then
            Dim plugList As New PluginList
            For i As Integer = 0 To gHSPI.TifList.Count - 1
                Dim oPlug As Scheduler.Classes.clsPlugInfo = CType(gHSPI.TifList.GetByIndex(i), Scheduler.Classes.clsPlugInfo)
                plugList.Plugins.Add(New PluginInfo With {.Name = oPlug.PluginName, .Version = oPlug.PlugVersion})
            Next
            Return JsonConvert.SerializeObject(plugList)
        End If

        Dim plugId As String = parts(2)
        Dim page As String = String.Join("/", parts, 3, parts.Length - 3)
        Dim plug As HomeSeer.PluginSdk.IPlugin = Nothing
        Try
            plug = gHSPI.GetV2PluginByID(plugId).GetInterface
        Catch ex As Exception
        End Try
        If plug Is Nothing Then Return "{ ""Response"":""Error, plugin not found"" }"

        Try
            If Not gWebServer.CheckPluginPageRegistered(plug.Id, page) Then
                state.returnErrorCode = "404"
                Return "{ ""Response"":""Error, page not registered"" }"
            End If
            Return plug.PostBackProc(page, data, state.UserName, state.UserRights)
        Catch ex As Exception
            Return gWebServer.PluginPostBackError(plugId, page, ex)
        End Try
    End Function

End Class
End Namespace
