' Builds HTML fragments for a dashboard page and queues them by element id in divToUpdate, with
' page-level commands in pageCommands. Each fragment comes from a template file under the html
' folder of gExePath, rendered by gWebServer.TemplateFile with a query string that carries the
' device ref and the widget id. A widget card pairs its own CardFile template with the shared
' edit-controls template. Custom cards can be re-rendered with a caller-supplied query string. A
' separate helper lists the images and subfolders of one folder under html, after checking that
' the path stays inside it.
Imports System.Web
Imports Scheduler
Imports Scheduler.clsDeviceEnumeration
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports Scheduler.LogEngine
Imports Scheduler.clsPlugin
Imports HS_Service.Modules.InternalFeatures
Imports System.Web.UI.WebControls
Imports System.Web.HttpUtility
Imports Scheduler.clsJQuery.jqGridRequest
Imports System.Globalization.CultureInfo
Imports Scheduler.Enums
Imports Scheduler.clsCOBS
Imports Scheduler.clsUserManagement
Imports HomeSeerAPI
Imports Scheduler.clsProductInfo
Imports HomeSeerAPI.clsDeviceAPI 'Extension
Imports HomeSeerAPI.clsEventsCmds 'Extension
Imports HSCF.Communication.ScsServices.Communication
Imports HS_Service.Modules
Imports HS_Service.Modules.DevScript
Imports Scheduler.PageBuilder
Imports Scheduler.clsCurrentWeather
Imports Scheduler.clsForecast
Imports System.Web.Util.HttpEncoder
Imports System.Collections.Concurrent
Imports HomeSeerAPI.Enums
Imports Scheduler.clsJQuery
Imports Scheduler.clsPageBuilder
Imports Scheduler.clsJQuery.clsGridLastChanged
Imports System.Web.UI
Imports System.Text.RegularExpressions
Imports System.Web.HttpServerUtility
Imports ObbeRio.Model.Dashboards
Imports ObbeRio.Model.Dashboards.Widgets
Imports ObbeRio.Model
Imports System.Web.Script.Serialization
Imports SyvoNia.Global_UtilsVALBEDEX.functions


Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder
#Region "Dashboards"
    ''' <summary>
    ''' Renders dashboard_main.html with the request's query string; if reading or templating fails,
    ''' the error is logged and nothing is queued.
    ''' </summary>
    Private Sub UpdateDashboardMain(ByRef state As StateObject, querystring As String)
        Dim html As String = ""
        Try


            html = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\includes\dashboard_main.html")), querystring, "")

            'main html
            divToUpdate.Add("dashboard-main-html", html)
        Catch ex As Exception
            WriteMon(eLogType.Error, "Error loading dashboard page: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Errors here are swallowed silently, so a failure can leave the card updated but not its
    ''' controls.
    ''' </summary>
    Private Sub UpdateStatusDivsDashboard(state As StateObject, childcontrolref As Integer, w As Widget, update_status As Boolean)
        Dim result_html As String ' stores the card html
        Dim result_controls As String 'stores dashboard_card_edit_controls.html
        Dim ref_id As Integer

        Try
            result_html = ""
            result_controls = ""
            Dim dialogID As String = ""

            ' Only device and thermostat widgets set ref_id; the others keep 0, so camera widget 7
            ' gets "ref=0&widget_id=7&dialogid=edit_camera_card". Unlisted types leave dialogID
            ' empty.
            Select Case w.Type
                Case EWidgetType.device
                    ref_id = DirectCast(w, DeviceWidget).DeviceRef
                    dialogID = "edit_device_card"

                Case EWidgetType.thermostat
                    ref_id = DirectCast(w, DeviceWidget).DeviceRef
                    dialogID = "edit_thermostat_card"

                Case EWidgetType.media
                    dialogID = "edit_media_card"

                Case EWidgetType.camera
                    dialogID = "edit_camera_card"
                Case EWidgetType.custom
                    dialogID = "edit_custom_card"
            End Select

            ' The full card is rebuilt only on request, while the edit controls below are
            ' regenerated on every call.
            If update_status Then
                result_html = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\Dashboards\Cards\" & w.CardFile)),
                                                      "ref=" & ref_id.ToString & "&widget_id=" & w.Id, "")

                'full card update
                divToUpdate.Add("card_update_" & w.Id, result_html)

            End If

            'shared code
            result_controls = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\includes\dashboard_card_edit_controls.html")), "ref=" & ref_id.ToString & "&widget_id=" & w.Id & "&dialogid=" & dialogID, "")
            divToUpdate.Add("edit_controls_" & w.Id, result_controls)

        Catch ex As Exception
        End Try


    End Sub
#End Region

    ''' <summary>
    ''' Passing an existing list lets callers append to it. Only one folder level is scanned, and a
    ''' path outside html returns the list unchanged.
    ''' </summary>
    Private Function GetAllFilesInDirectory(ByVal targetDirectory As String, Optional ByVal list As List(Of String) = Nothing) As List(Of String)


        If list Is Nothing Then
            list = New List(Of String)()
        End If

        ' Runs before any directory access, so a path such as "../x" never reaches GetFiles or
        ' GetDirectories.
        If Not IsInsideHtmlFolder(targetDirectory) Then
            Return list
        End If

        Dim listOfFiles As String() = IO.Directory.GetFiles(FixPath("html/" & targetDirectory))
        Dim listOfDirectorys As String()

        For Each listOfFile As String In listOfFiles

            filename = listOfFile

            Dim fext As String = IO.Path.GetExtension(filename).ToLower()

            ' The extension is lowercased first, so ".PNG" matches too. Files of other types are
            ' skipped.
            If (fext = ".jpg" OrElse fext = ".png" OrElse fext = ".gif" OrElse fext = ".bmp") Then

                ' Removing the text "html" from the path gives the value used as both the link rel
                ' and the image source.
                filename = filename.Replace("html", "")

                list.Add("<li class='file ext_txt list-group-item'><a href='#' rel='" & HttpUtility.HtmlAttributeEncode(filename) & "'><img src='" & HttpUtility.HtmlAttributeEncode(filename) & "' width='32' height='32'>&nbsp;&nbsp;" & HttpUtility.HtmlEncode(IO.Path.GetFileName(filename)) & "</a></li>")

            End If

        Next

        listOfDirectorys = IO.Directory.GetDirectories(FixPath("html/" & targetDirectory))

        For Each listOfDirectory As String In listOfDirectorys
            ' Folders are added after all files, each as a collapsed entry whose rel holds the
            ' path for a follow-up listing.
            listOfDirectory = listOfDirectory.Replace("html", "")

            list.Add("<li class='directory collapsed list-group-item'><a href='#?action=filelisting' rel='" & HttpUtility.HtmlAttributeEncode(listOfDirectory) & "'>" & HttpUtility.HtmlEncode(IO.Path.GetFileName(listOfDirectory)) & "</a></li>")

        Next


        Return list

    End Function

    ''' <summary>
    ''' Both paths are resolved to full form with trailing separators trimmed, then compared
    ''' case-insensitively. For example, "img" becomes ".../html\img" and passes, while "../x"
    ''' resolves beside html and fails. Requiring the separator after basePath stops a sibling such
    ''' as "html2" from matching.
    ''' </summary>
    Private Function IsInsideHtmlFolder(ByVal targetDirectory As String) As Boolean
        Dim basePath As String = IO.Path.GetFullPath(FixPath("html")).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Dim fullPath As String = IO.Path.GetFullPath(FixPath("html/" & targetDirectory)).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        Return fullPath.Equals(basePath, StringComparison.OrdinalIgnoreCase) OrElse
               fullPath.StartsWith(basePath & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Re-renders one custom card of the current user. Any non-empty querystring fully replaces the
    ''' default "widget_id=..." instead of being appended to it.
    ''' </summary>
    Private Sub UpdateCustomCardHTML(widget_id As String, force_layout As Boolean, querystring As String)
        Try
            Dim w = gDashboardManager.GetUserDashboards(GetUserID(user)).WidgetById(widget_id)

            Dim result_html As String = ""
            Dim temp_querystring As String = "widget_id=" & w.Id

            If querystring <> "" Then temp_querystring = querystring
            result_html = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\Dashboards\Cards\" & w.CardFile)),
                                                      temp_querystring, "")
            'full card update
            divToUpdate.Add("card_update_" & w.Id, result_html)

            ' Queues a FORCELAYOUT command so the page lays the cards out again after the replaced
            ' card changes size.
            If force_layout Then
                pageCommands.Add("FORCELAYOUT", "TRUE")

            End If
        Catch ex As Exception
        End Try

    End Sub

End Class
End Namespace
