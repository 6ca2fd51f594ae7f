' Renders the devices page's main and filter HTML fragments by templating an include file with the
' request state and query string, then storing the result under a div id in divToUpdate.
Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    Private Sub UpdateDevicesMain(ByRef state As Scheduler.StateObject, ByVal querystring As String)
        Dim strList As String = ""
        Try
            ' If the read or templating throws, the exception is caught and nothing is added for
            ' this div.
            strList = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(Scheduler.Global_Vars2.gExePath & "\html\includes\devices_main.html")), querystring, "")
            divToUpdate.Add("devices-main-html", strList)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub UpdateDevicesFilters(ByRef state As Scheduler.StateObject, ByVal querystring As String)
        Dim strList As String = ""
        Try
            ' Same steps as UpdateDevicesMain, with a different include file and div key.
            strList = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(Scheduler.Global_Vars2.gExePath & "\html\includes\devices_filters.html")), querystring, "")
            divToUpdate.Add("devices-filters-html", strList)
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
