Imports System.IO
Imports System.Web

Imports HomeSeer.PluginSdk.Logging
Imports HSCF.Communication.ScsServices.Service
Imports HomeSeer.Web
Imports Scheduler
Imports System.IO.Compression
Imports System.Text
Imports System.Globalization
Imports System.Threading
Imports HomeSeerAPI
Imports ObbeRio
Imports ObbeRio.Model.Dashboards
Imports Newtonsoft.Json
Imports Scriban
Imports Scriban.Runtime

Imports HSCF.Communication.Scs.Communication.Messages
Imports ZenmeTo


Namespace SyvoNia
    Partial Public Class Web_UI_BootstrapDefault

        Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder


#Region "Dashboard Post"

        Private Sub DashboardPost(ByRef state As StateObject, querystring As String)

            Dim CurrentDashboardRef As Integer

            Dim sSessionLocal As String = ""
            Try
                sSessionLocal = gWebServer.GetHeaderByName(state, "sessionlocal")
                Global_UtilsVALBEDEX.functions.current_session = sSessionLocal

            Catch ex As Exception
            End Try

            Dim parts As Collections.Specialized.NameValueCollection = Nothing
            parts = HttpUtility.ParseQueryString(querystring)

            If Not parts("ref") Is Nothing Then
                Try
                    CurrentDashboardRef = Convert.ToInt32(parts("ref"))
                Catch ex As Exception

                End Try
            End If

            Dim action = parts("action")

            Select Case action

                Case "card_div_card_details"

                    Try
                        Dim html As String = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\includes\card_info.html")), querystring, "")
                        divToUpdate.Add("card_details_content", html)

                    Catch ex As Exception

                    End Try

                Case "build_html_from_file"
                    Try
                        Dim rparms As String = "widget_id=" & parts("widget_id")
                        Dim sFile As String = parts("file")
                        Dim html As String = gWebServer.TemplateFile(state, File.ReadAllText(PathWithin(gExePath, sFile)), rparms, "")
                        pageCommands.Add("data", html)

                    Catch ex As Exception
                        Console.WriteLine("Error in DahboardPost action build_html_from_file: " & ex.Message)

                    End Try

                Case "delete_card_file"
                    Try
                        Dim sCardFile As String = parts("card_file")
                        Dim dbid As String = parts("dbid")

                        Dim targetCustomCardFile = PathWithin(gExePath & "\html\Dashboards\Cards\Custom\", sCardFile & ".html")

                        If System.IO.File.Exists(targetCustomCardFile) Then
                            System.IO.File.Delete(targetCustomCardFile)

                            pageCommands.Add("popsuccessmessage", "Card has been deleted successfully")

                        Else

                            pageCommands.Add("popwarningmessage", "Card was not found in the Custom folder")

                        End If

                        Dim html As String = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\includes\cards_list.html")), "dashboardid=" & dbid, "")
                        divToUpdate.Add("cards-list", html)

                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "There was an error deleting the card: " & ex.Message)

                    End Try

                Case "run_event"
                    Try
                        RunEvent(Convert.ToInt32(parts("ref")), "dashboard")
                    Catch ex As Exception

                    End Try

                Case "mark_all_read"
                    Call gNotificationManager.MarkAllRead()

                Case "mark_read"
                    Call gNotificationManager.MarkRead(parts("guid"))

                Case "show_read"
                    gNotificationManager.ShowingRead = True

                Case "show_unread"
                    gNotificationManager.ShowingRead = False

                Case "copy_card"
                    Try

                        Dim widgetid As String = parts("widget_id")
                        Dim dashboard = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))

                        Dim origWidget = dashboard.WidgetById(widgetid)

                        If origWidget.Type = Model.Dashboards.Widgets.EWidgetType.CUSTOM_WIDGET Then
                            'To make a copy of a custom widget, we copy the custom widget, then make a new widget, copy its settings from
                            'the original, then save the changes. Finally, add the widget to the dashboard so that the client picks up the
                            'change.
                            Dim srcWidget As Model.Dashboards.Widgets.CustomWidget = dashboard.WidgetById(widgetid)
                            Dim trgWidget = New Model.Dashboards.Widgets.CustomWidget(srcWidget)
                            trgWidget.Left = 0
                            trgWidget.Top = 0
                            dashboard.SaveWidget(trgWidget)
                            trgWidget.Order = dashboard.WidgetsForDashboard(trgWidget.DashboardId()).Count()
                            pageCommands.Add("popsuccessmessage", "A copy of the card has been created")
                            pageCommands.Add("REFRESH", "TRUE")

                        ElseIf (origWidget.Type() = Model.Dashboards.Widgets.EWidgetType.DEVICE_WIDGET) Then

                            Dim srcWidget As Model.Dashboards.Widgets.DeviceWidget = dashboard.WidgetById(widgetid)

                            'Note this is the copy constuctor for the device card, it  creates a copy of the source device card but 
                            'makes a copy with a new dashboard ID and creates a new card id. This was done because a card is related to a particular
                            'device, thus it's possible that a copy of a card would not be on the same dashboard as the original.
                            Dim trgWidget = New Model.Dashboards.Widgets.DeviceWidget(srcWidget, srcWidget.DashboardId())
                            trgWidget.Left = 0
                            trgWidget.Top = 0

                            dashboard.SaveWidget(trgWidget)

                            trgWidget.Order = dashboard.WidgetsForDashboard(trgWidget.DashboardId()).Count()
                            pageCommands.Add("popsuccessmessage", "A copy of the card has been created")
                            pageCommands.Add("REFRESH", "TRUE")

                        End If

                    Catch ex As Exception

                    End Try

                Case "controlsbyref"

                    Try
                        Dim controls = Global_UtilsVALBEDEX.functions.controlsbyref(CStr(CurrentDashboardRef))

                        Dim json_serializer_settings = New Newtonsoft.Json.JsonSerializerSettings With {
                            .TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto
                        }
                        Dim strControls As String = Newtonsoft.Json.JsonConvert.SerializeObject(controls)
                        pageCommands.Add("data", strControls)
                    Catch ex As Exception
                        pageCommands.Add("data", "error")
                    End Try

                Case "add_dashboard"

                    Dim sNewDashboard As String = ""
                    Dim success As Boolean

                    If Not StringIsNullOrEmpty(parts("new_dashboard")) Then

                        Try
                            If gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).DashboardNameExists(parts("new_dashboard")) Then
                                pageCommands.Add("popwarningmessage", "Unable to create dashboard as a dashboard with the choosen name already exists")

                                Exit Sub
                            End If
                            Dim result As String = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).NewDashboard(parts("new_dashboard"), GetUserID(Global_UtilsVALBEDEX.functions.user))
                            If result <> "" Then
                                pageCommands.Add("popwarningmessage", result)
                                Exit Sub
                            End If
                            sNewDashboard = parts("new_dashboard")
                            success = True
                        Catch ex As Exception
                            pageCommands.Add("popwarningmessage", "Unable to create new dashboard: " & ex.Message)
                        End Try
                    End If

                    If Not success Then
                        Exit Sub
                    End If

                    pageCommands.Add("newpage", "/dashboard.html?dashboard=" & sNewDashboard)

                Case "ms_since_change"

                    Try
                        Dim refs As String() = parts("refs").Split(",")
                        Dim str As String = ""
                        For Each s As String In refs
                            Dim dev As Scheduler.Classes.DeviceClass = Nothing
                            Try
                                If Not StringIsNullOrEmpty(s) Then dev = GetDeviceByRef(Convert.ToInt32(s))
                            Catch ex As Exception

                            End Try
                            If dev IsNot Nothing Then
                                Dim lasttime As System.TimeSpan = dev.HSTimeSinceChange
                                Dim mstime As Integer = CInt(lasttime.TotalMilliseconds())
                                If mstime <> 0 Then str &= mstime.ToString & ","
                            End If
                        Next
                        pageCommands.Add("data", "ms_since_change," & str)
                    Catch ex As Exception

                    End Try

                Case "device_status_info"

                    Try
                        Dim refs As String = parts("refs")
                        If Not StringIsNullOrEmpty(refs) Then

                            Dim refList As New refsList
                            Dim result As StringBuilder = New StringBuilder
                            Dim refarray As String() = refs.Split(",")

                            For Each ref As String In refarray
                                Try
                                    Dim dev As Scheduler.Classes.DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))
                                    Dim ref1 As New refItem
                                    ref1.ref = ref
                                    ref1.value = dev.HSdevValue.ToString(CultureInfo.InvariantCulture)
                                    ref1.status = Global_UtilsVALBEDEX.functions.status_text(ref)
                                    ref1.last_change = Global_UtilsVALBEDEX.functions.last_change(ref)
                                    ref1.last_change_dt = Global_UtilsVALBEDEX.functions.last_change_date(ref)
                                    ref1.image_file = Global_UtilsVALBEDEX.functions.status_image_file(ref)

                                    refList.refs.Add(ref1)
                                Catch ex As Exception

                                End Try

                            Next
                            Dim json_serializer_settings = New Newtonsoft.Json.JsonSerializerSettings With {
                            .TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto
                            }
                            Dim sjson As String = Newtonsoft.Json.JsonConvert.SerializeObject(refList, json_serializer_settings)
                            pageCommands.Add("data", sjson)
                        End If
                        pageCommands.Add("data", "")
                    Catch ex As Exception

                    End Try

                Case "device_status_text"
                    Try

                        If CurrentDashboardRef <> 0 Then
                            pageCommands.Add("data", Global_UtilsVALBEDEX.functions.status_text(CurrentDashboardRef.ToString))
                            Exit Sub
                        End If
                    Catch ex As Exception

                    End Try
                    pageCommands.Add("data", "")

                Case "device_status_image_file"
                    Try
                        If CurrentDashboardRef <> 0 Then
                            pageCommands.Add("data", Global_UtilsVALBEDEX.functions.status_image_file(CurrentDashboardRef.ToString))
                            Exit Sub
                        End If
                    Catch ex As Exception

                    End Try
                    pageCommands.Add("data", "")

                Case "control_device_by_controluse"
                    Dim response As String = ""
                    Dim controluse As String = parts("controluse")
                    Dim devValue As Double = Convert.ToDouble(parts("value"))
                    Dim controlString As String = parts("control_string")
                    Try
                        Dim device As Scheduler.Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & CurrentDashboardRef.ToString)
                        Dim controls_list As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(device, True)
                        For Each capi_control In controls_list
                            Dim currentControlUse As String = capi_control.ControlUse.ToString
                            If currentControlUse = controluse And controluse <> ePairControlUse.Not_Specified.ToString() Then
                                Dim currentvalue As Double = device.HSdevValue()

                                Select Case CInt(capi_control.ControlUse)
                                    Case 3, 33, 23 ' ePairControlUse.Dim
                                        If capi_control.Range.RangeStart >= 0 Then
                                            Try
                                                capi_control.ControlValue = (devValue / 100) * (capi_control.Range.RangeEnd - capi_control.Range.RangeStart) + capi_control.Range.RangeStart
                                            Catch ex As Exception

                                            End Try

                                        End If

                                    Case 5, 6 ' ePairControlUse._HeatSetPoint, _CoolSetPoint
                                        If gGlobalTempScaleF Then
                                            capi_control.ControlValue = System.Math.Round(Convert_C_to_F(devValue, ""))

                                        Else
                                            capi_control.ControlValue = devValue
                                        End If

                                    Case 22
                                        capi_control.ControlString = controlString

                                End Select

                                Dim ret As HomeSeerAPI.CAPI.CAPIControlResponse = CAPICode.CAPIControlHandler(capi_control)
                                If ret = HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then

                                Else
                                    response = "{ ""Response"":""Error, controlling device"" }"
                                End If

                                Exit For

                            End If
                        Next

                        If response <> "" Then
                            pageCommands.Add("popwarningmessage", response)
                        End If

                    Catch ex As Exception
                        WriteMon(ELogType.Warning, "HomeSeer", "Error in control_device_by_controluse: " & ex.Message)

                    End Try


                Case "control_device_by_value"


                    ' control_device_by_value
                    Try
                        Dim devValue As Double = Convert.ToDouble(parts("value"))
                        Dim msg As String = ""
                        If CurrentDashboardRef <> 0 Then
                            Dim device As Scheduler.Classes.DeviceClass = Scheduler.Global_Lists.DeviceListSync("K" & CurrentDashboardRef.ToString)
                            If device IsNot Nothing Then
                                If Not CheckUserHasAccess(Global_UtilsVALBEDEX.functions.user, device.HSUserAccess) Then
                                    msg = "Error, controlling device, user does not have access to device"
                                Else
                                    Dim capi_control As HomeSeerAPI.CAPI.CAPIControl = GetDeviceCAPIControlMatch(device, devValue)
                                    If capi_control IsNot Nothing Then

                                        capi_control.ControlValue = devValue
                                        Dim ret As HomeSeerAPI.CAPI.CAPIControlResponse = CAPICode.CAPIControlHandler(capi_control)
                                        If ret <> HomeSeerAPI.CAPI.CAPIControlResponse.All_Success Then
                                            msg = "Error, unable to control device"
                                        End If
                                    Else
                                        WriteMon("Warning", "Dashboard controldevicebyvalue ref " & CurrentDashboardRef.ToString & " value " & devValue.ToString & " not found", "", 0, "HomeSeer", 0, True, 0, 0)
                                    End If
                                End If
                            Else
                                WriteMon("Warning", "Dashboard controldevicebyvalue ref " & CurrentDashboardRef.ToString & " not found", "", 0, "HomeSeer", 0, True, 0, 0)
                                msg = "Error, controlling device, not found"
                            End If

                        End If
                        If msg <> "" Then
                            pageCommands.Add("popwarningmessage", msg)
                        End If
                    Catch ex As Exception

                    End Try

                Case "dashboard_main_html"

                    Try
                        Dim screenwidth As String = parts("screenwidth")
                        UpdateDashboardMain(state, querystring)
                    Catch ex As Exception

                    End Try

                Case "update_custom_card"

                    Dim forcelayout As Boolean = False

                    If parts("forcelayout").ToLower() = "true" Then
                        forcelayout = True
                    End If

                    UpdateCustomCardHTML(parts("widget_id"), forcelayout, querystring)
                    Exit Sub

                Case "add_custom_card"

                    'Create a new widget using the custom card specs

                    Try
                        Dim dashboardid As String = parts("dashboard_id")
                        Dim card_file As String = parts("file")
                        Dim targetCustomCardFile = PathWithin(gExePath & "\html\Dashboards\Cards\Custom\", card_file)
                        Dim dashboard = Global_UtilsVALBEDEX.functions.dashboard_by_id(dashboardid)

                        Dim widget_id As String = ""
                        If File.Exists(targetCustomCardFile) = False Then
                            ' Try internal

                            Dim sourceInternalCardFile = PathWithin(gExePath & "\html\Dashboards\Cards\Internal\", card_file)

                            If File.Exists(sourceInternalCardFile) Then
                                Dim source_card As Global_UtilsVALBEDEX.functions.cards_list_item = Global_UtilsVALBEDEX.functions.read_single_card_file(sourceInternalCardFile)

                                Dim arDevices() As Integer = {}
                                'Create a new widget in the dashboard based on the details of the card file
                                Select Case source_card.internal_type.ToLower()
                                    Case "device"
                                        widget_id = gDashboardManager.GetUserDashboards(dashboard.UserID).AddDeviceToDashboard("", dashboard.Name, arDevices)

                                    Case "thermostat"
                                        widget_id = gDashboardManager.GetUserDashboards(dashboard.UserID).AddThermostatToDashboard("", dashboard.Name, arDevices)

                                    Case "media"
                                        widget_id = gDashboardManager.GetUserDashboards(dashboard.UserID).AddMediaToDashboard("", dashboard.Name, arDevices)

                                    Case "camera"
                                        widget_id = gDashboardManager.GetUserDashboards(dashboard.UserID).AddCameraToDashboard("", dashboard.Name)


                                End Select
                            Else
                                ''POSTBACK A ERROR MESSAGE 

                                pageCommands.Add("popwarningmessage", "Card Not found, Try a refresh Of the page.")
                                Exit Sub

                            End If
                        Else

                            widget_id = gDashboardManager.GetUserDashboards(dashboard.UserID).AddCustomCardToDashboard(dashboardid, card_file)

                        End If
                        Dim dashboards As ZenmeTo.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(dashboard.UserID)
                        Dim new_widget As Model.Dashboards.Widgets.Widget

                        If dashboard.Layout = Model.Dashboards.DASHBOARD_LAYOUT.FIXED Then
                            new_widget = dashboards.WidgetById(widget_id)
                            new_widget.Top = 300
                            new_widget.Left = 300

                        ElseIf dashboard.Layout = Model.Dashboards.DASHBOARD_LAYOUT.ROWCOL Then
                            new_widget = dashboards.WidgetById(widget_id)
                            new_widget.Top = 0
                            new_widget.Left = 0

                        Else

                            new_widget = dashboards.WidgetById(widget_id)

                        End If

                        new_widget.BorderSize = dashboard.FormatBorderSize

                        new_widget.BorderSize = dashboard.FormatBorderSize
                        new_widget.BorderRadius = dashboard.FormatBorderRadius
                        new_widget.BorderColor = dashboard.FormatBorderColor
                        new_widget.BackgroundColor = dashboard.FormatBackgroundColor
                        new_widget.BackgroundImage = dashboard.FormatBackgroundImage
                        new_widget.BackgroundOpacity = dashboard.FormatBackgroundOpacity
                        new_widget.BackgroundImage = dashboard.FormatBackgroundImage
                        new_widget.StretchBackground = dashboard.FormatStretchBackground

                        Dim html As String = ""

                        html = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\includes\dashboard_grid_item.html")), "widget_id=" & widget_id & "&dashboard=" & dashboard.Name, "")
                        If dashboard.Layout = Model.Dashboards.DASHBOARD_LAYOUT.FIXED Then
                            pageCommands.Add("ADD_GRID_ITEM_FIXED", html)
                        ElseIf dashboard.Layout = Model.Dashboards.DASHBOARD_LAYOUT.ROWCOL Then
                            pageCommands.Add("ADD_GRID_ITEM_ROWCOL", html)
                        Else
                            pageCommands.Add("ADD_GRID_ITEM", html)
                        End If
                        pageCommands.Add("popsuccessmessage", "Card added")


                    Catch ex As Exception

                    End Try

                Case "save_custom_card_edits"

                    Try

                        Dim wid As String = parts("wid")

                        Dim dashboard = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))

                        Dim widget As Model.Dashboards.Widgets.CustomWidget = dashboard.WidgetById(wid)

                        If widget IsNot Nothing Then

                            Global_UtilsVALBEDEX.functions.remove_all_saved_values(wid)

                            'handle common settings
                            Dim updateAllCards As Boolean = False
                            HandleCardCommonSettings(widget, updateAllCards, parts)


                            For Each thisParam As String In parts.Keys()
                                If thisParam.StartsWith("save_") Then 'save_ preceeds save values
                                    'add a new saved value to the card
                                    widget.SaveSavedValue(thisParam, parts(thisParam))
                                End If
                            Next

                            dashboard.SaveWidget(widget)

                            'copy to other cards
                            If parts("copy_display") = "on" Then
                                CopyDisplaySettingsToAllCards(widget)
                                updateAllCards = True
                            End If

                            If updateAllCards Then
                                pageCommands.Add("REFRESH", "True")
                            Else
                                UpdateCustomCardHTML(wid, False, "")
                            End If

                        End If

                    Catch ex As Exception

                    End Try
                Case "upload_card_file_action"

                    Try
                        Dim uploadFileName As String = parts("qqfile")
                        Dim dbid As String = parts("dbid")
                        Dim uploadedFile As String = parts("_Temp_File")

                        Try
                            If Not PathIsUnderFolder(FixPath(gExePath & "\Temp\"), uploadedFile) Then Throw New ArgumentException("Invalid file name.")
                            ''Check if this is a zip file

                            If Path.GetExtension(uploadFileName).ToLower() = ".zip" Then
                                'Extract the zip to a the custom card folder and remove the zip file.

                                Dim extractPath As String = FixPath(gExePath & "\html\Dashboards\Cards\Custom\TempExtract")

                                If Directory.Exists(extractPath) Then
                                    Directory.Delete(extractPath, True)

                                End If
                                Directory.CreateDirectory(extractPath)

                                ZipFile.ExtractToDirectory(uploadedFile, extractPath)

                                ''Check for a install.json file

                                Dim installInfo As UploadControlFile = JsonConvert.DeserializeObject(Of UploadControlFile)(File.ReadAllText(FixPath(extractPath & "\install.json")))

                                Dim targetCardFile As String = PathWithin(gExePath & "\html\Dashboards\Cards\Custom\", installInfo.CardFile)

                                'Check if the card already exists, check if we are overwriting
                                If File.Exists(targetCardFile) And installInfo.OverWrite = False Then
                                    'Report an error to the user here.
                                    divToUpdate.Add("card_upload_message", "<b>Unable To upload card, a card With the same name already exists. Please delete the existing card first.</b>")
                                    Exit Sub
                                End If

                                'Copy the card file
                                File.Copy(PathWithin(extractPath, "\" & installInfo.CardFile), targetCardFile, True)

                                'Copy any files to the content folder
                                For Each contentFile As ContentFile In installInfo.ContentFiles

                                    Dim contentTargetPath As String = PathWithin(gExePath & "\html\Dashboards\Cards\Custom\Content\" & Path.GetFileNameWithoutExtension(installInfo.CardFile) & "\", contentFile.FileName)

                                    'check if the file exists
                                    If File.Exists(contentTargetPath) And contentFile.OverWrite = False Then
                                        'skip to next file
                                    Else
                                        'Check if the sub-folder exists in the content path, if not create it, copy the file
                                        Dim contentSubpath As String = Path.GetDirectoryName(contentTargetPath)
                                        If Not Directory.Exists(contentSubpath) Then
                                            Directory.CreateDirectory(contentSubpath)
                                        End If

                                        'copy the file with overwrite on
                                        File.Copy(PathWithin(extractPath & "\Content\", contentFile.FileName), contentTargetPath, True)

                                    End If
                                Next

                                'Delete the extract folder and contents
                                Directory.Delete(extractPath, True)

                            Else
                                'Just a single file to copy
                                Dim targetCustomCardFile = PathWithin(gExePath & "\html\Dashboards\Cards\Custom\", uploadFileName)

                                If File.Exists(targetCustomCardFile) Then
                                    'Report an error to the user here.
                                    divToUpdate.Add("card_upload_message", "<b>Unable To upload card, a card With the same name already exists. Please delete the existing card first.</b>")
                                    Exit Sub
                                End If

                                File.Copy(uploadedFile, targetCustomCardFile, True)

                                'Now check if the card is formatted correctly
                                Dim upload_card As Global_UtilsVALBEDEX.functions.cards_list_item = Global_UtilsVALBEDEX.functions.read_single_card_file(targetCustomCardFile)
                                If Not ((upload_card.name <> "") And (upload_card.file <> "") And (upload_card.version <> "") And (upload_card.author <> "")) Then
                                    'Report an error to the user here.

                                    File.Delete(targetCustomCardFile)
                                    divToUpdate.Add("card_upload_message", "<b>Unable To upload card, card Is Not formatted correctly</b>")
                                    Exit Sub

                                End If

                            End If

                            divToUpdate.Add("card_upload_message", "<b>Card uploaded successfully</b>")

                            'Reload the AJAX layout
                            Dim html As String = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\includes\cards_list.html")), "dashboardid=" & dbid, "")
                            divToUpdate.Add("cards-list", html)

                        Catch ex As Exception
                            divToUpdate.Add("card_upload_message", "<b>Error uploading card, check zip file format, more info: </b>" & ex.Message)

                        End Try
                    Catch ex As Exception
                    End Try

                Case "upload_image_file_action"

                    Try
                        Dim uploadFileName As String = parts("qqfile")
                        Dim widget_id As String = parts("widget_id")

                        Dim uploadedFile As String = parts("ImageFileUpload" & widget_id & "_Temp_File")

                        Try
                            If Not PathIsUnderFolder(FixPath(gExePath & "\Temp\"), uploadedFile) Then Throw New ArgumentException("Invalid file name.")
                            File.Copy(uploadedFile, PathWithin(gExePath & "\html\images\Dashboards\Uploaded\", uploadFileName), True)

                        Catch ex As Exception
                            pageCommands.Add("popwarningmessage", "Error uploading image file: " & " " & ex.Message)

                        End Try
                    Catch ex As Exception

                    End Try

                Case "upload_dashboard_image_set_file"

                    Try
                        Dim uploadFileName As String = parts("qqfile")

                        Dim uploadedFile As String = parts("ImageFileUpload" & "_Temp_File")

                        If uploadedFile Is Nothing Then
                            uploadedFile = parts("FormatImageFileUpload" & "_Temp_File")
                        End If

                        Try
                            If Not PathIsUnderFolder(FixPath(gExePath & "\Temp\"), uploadedFile) Then Throw New ArgumentException("Invalid file name.")
                            File.Copy(uploadedFile, PathWithin(gExePath & "\html\images\Dashboards\Uploaded\", uploadFileName))

                        Catch ex As Exception
                            WriteMon(ELogType.Error, "HomeSeer", "Error uploading image file: " & ex.Message)

                        End Try
                    Catch ex As Exception

                    End Try


                Case "filelisting"

                    Try
                        Dim rawdir = parts("dir")

                        Dim listing As List(Of String) = GetAllFilesInDirectory(rawdir, Nothing)

                        Dim list As String = "<ul class='jqueryFileTree list-group'>"

                        For Each listEntry As String In listing
                            list &= listEntry
                        Next

                        list &= "</ul>"

                        RawData = list
                    Catch ex As Exception

                    End Try

                Case "reset_locations"

                    Try
                        Dim widgets As List(Of Model.Dashboards.Widgets.Widget) = Global_UtilsVALBEDEX.functions.widgets_for_dashboard(parts("dashboard_name"))

                        If widgets IsNot Nothing Then
                            For Each widget As Model.Dashboards.Widgets.Widget In widgets
                                widget.Top = -1
                                widget.Left = -1
                            Next
                            pageCommands.Add("REFRESH", "TRUE")
                        Else
                            pageCommands.Add("popwarningmessage", "Unable to reset dashboard, is a valid dashboard displayed?")

                        End If

                    Catch ex As Exception

                    End Try

                Case "cardsetlocation"

                    Try

                        Dim left, top As Integer
                        left = Convert.ToInt32(parts("left"))
                        top = Convert.ToInt32(parts("top"))

                        Dim widget As Model.Dashboards.Widgets.Widget = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).WidgetById(parts("cardid"))

                        widget.Left = left
                        widget.Top = top
                        gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).SaveDashboards()

                    Catch ex As Exception

                    End Try

                Case "new_card_size"


                    Try


                        Dim widget As Model.Dashboards.Widgets.Widget = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).WidgetById(parts("cardid"))

                        Dim str_width As String = parts("width")
                        Dim str_height As String = parts("height")


                        If str_height IsNot Nothing Then
                            widget.Height = Convert.ToInt32(str_height)
                        End If

                        If str_width IsNot Nothing Then
                            widget.Width = Convert.ToInt32(str_width)
                        End If
                        Try
                            gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).SaveDashboards()
                        Catch ex As Exception

                        End Try


                        If parts("refresh") = "true" Then
                            pageCommands.Add("REFRESH", "TRUE")
                        Else
                            Dim step_html As String = ""
                            step_html = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\Dashboards\Cards\" & widget.CardFile())), "widget_id=" & widget.Id(), "")
                            divToUpdate.Add("card_update_" & widget.Id, step_html)

                        End If

                    Catch ex As Exception

                    End Try

                Case "cardreorder"

                    Try
                        Dim dashboards = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))
                        Dim widgets As String() = parts("order").Split(",")


                        Dim widget As Model.Dashboards.Widgets.Widget
                        Dim count As Integer = 1
                        For Each widgetid As String In widgets

                            widget = dashboards.WidgetById(widgetid)

                            If widget IsNot Nothing Then

                                widget.Order = count
                                count += 1

                                'We  may need to force a refresh on the dashboard for each of the widgets on the page to make sure they 
                                'get reloaded in order.
                                UpdateStatusDivsDashboard(state, 0, widget, False)

                            End If

                        Next
                        Try
                            gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).SaveDashboards()
                        Catch ex As Exception

                        End Try

                    Catch ex As Exception

                    End Try

                Case "pollbackdb"
                    Try

                        pollth.Abort()

                    Catch ex As Exception
                    End Try
                    Dim dashboard_name = parts("dashboard_name")
                    pageCommands.Add("newpage", "/dashboard.html?dashboard=" & HttpUtility.UrlEncode(dashboard_name, System.Text.Encoding.UTF8))

                Case "polldb"
                    Dim dashboard_name = parts("dashboard_name")

                    If Not pollth Is Nothing Then
                        Try
                            pollth.Abort()
                        Catch ex As Exception

                        End Try
                    End If
                    pollth = New Thread(AddressOf PollThreadDB)
                    pollth.Start(dashboard_name)
                    pageCommands.Add("newpage", "/poll.html")

                Case "record"

                    ''''''''''''' RECORD BUTTON IS IN FOSCAM LIVE VIDEO CONTROL
                    Try
                        If Not gKeepRecordings And Not gUploadRecordings Then
                            pageCommands.Add("popwarningmessage", "Cannot record, enable 'Save Recordings Locally' in Setup")
                            Exit Sub
                        End If

                        Dim camid As String = parts("camid")

                        HST_Server.FoscamAccess.StartVideoCapture(parts("camid"), HISTORY_MAX_REFS, "From Dashboard View")

                        pageCommands.Add("popsuccessmessage", "10 Second recording started...")
                    Catch ex As Exception

                    End Try

                Case "delete_dashboard"

                    Try
                        Dim dashboard_id As String = parts("dashboard_id")
                        gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).DeleteDashboard(dashboard_id)
                    Catch ex As Exception

                    End Try

                    pageCommands.Add("newpage", "devices.html")

                Case "delete_card_template"
                    Try

                        Dim delete_card_template = parts("delete_card_file_name")
                        Dim dbid = parts("dashboardid") 'DashboardID 

                        Dim targetCustomCardFile = PathWithin(gExePath & "\html\Dashboards\Cards\Custom\", delete_card_template)

                        If File.Exists(targetCustomCardFile) Then


                            File.Delete(targetCustomCardFile)

                            Dim contentPath As String = PathWithin(gExePath & "\html\Dashboards\Cards\Custom\Content\", delete_card_template.Replace(".html", ""))

                            If Directory.Exists(contentPath) Then
                                'Delete the content folder and all of its contents

                                Directory.Delete(contentPath, True)

                            End If


                            Dim html As String = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\includes\cards_list.html")), "dashboardid=" & dbid, "")
                            divToUpdate.Add("cards-list", html)


                            pageCommands.Add("popsuccessmessage", "Card has been deleted successfully")

                        Else

                            pageCommands.Add("popwarningmessage", "Card was not found in the Custom folder")

                        End If
                    Catch ex As Exception

                    End Try

                Case "copy_card_template"

                    Try

                        Dim dbid = parts("dashboardid") 'DashboardID 
                        Dim source_card_file = parts("source_card_file")

                        Dim new_card_name As String = parts("new_card_name")

                        Dim srcCustomCardFile = PathWithin(gExePath & "\html\Dashboards\Cards\Custom\", source_card_file)
                        Dim targetCustomCardFile = PathWithin(gExePath & "\html\Dashboards\Cards\Custom\", new_card_name & ".html")

                        If File.Exists(targetCustomCardFile) Then
                            pageCommands.Add("popwarningmessage", "A card with that name already exists in the Custom folder, please choose another name")
                            Exit Sub
                        Else
                            'It's ok to copy
                            File.Copy(srcCustomCardFile, targetCustomCardFile)

                            ''Set all CanBeDeleted to true
                            ReplaceLineInFile(targetCustomCardFile, "{{#CanBeDeleted", "{{#CanBeDeleted=True}}")

                            'Set the new name at the top of the file
                            ReplaceLineInFile(targetCustomCardFile, "{{#Name=", "{{#Name=" & new_card_name & "}}")

                            Dim srcCustomCardContent As String = PathWithin(gExePath & "\html\Dashboards\Cards\Custom\Content\", source_card_file.Replace(".html", ""))
                            Dim targetCustomCardContent As String = PathWithin(gExePath & "\html\Dashboards\Cards\Custom\Content\", new_card_name)

                            If Directory.Exists(srcCustomCardContent) Then
                                CopyDirectory(srcCustomCardContent, targetCustomCardContent, True)
                            End If

                            Dim html As String = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\includes\cards_list.html")), "dbid=" & dbid, "")
                            divToUpdate.Add("cards-list", html)

                            pageCommands.Add("popsuccessmessage", "A copy of the card template has been created in the html\Dashboards\Custom folder")
                        End If



                    Catch ex As Exception

                    End Try

                Case "save_dashboard_settings"
                    Dim dbname = parts("dashboard_name")


                    Try
                        Dim dashboard As Model.Dashboards.Dashboard = Global_UtilsVALBEDEX.functions.dashboard_by_id(parts("dashboard_id"))
                        Dim dashboards = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))
                        If dashboard IsNot Nothing Then

                            'Deal with shared users
                            Dim shared_users As String = parts("shared_users")
                            If Not StringIsNullOrEmpty(shared_users) Then
                                Dim arrShared As String() = shared_users.Split(",")
                                dashboard.SharedUsers.Clear()
                                For Each user_id As String In arrShared
                                    dashboard.SharedUsers.Add(Convert.ToInt32(user_id))
                                Next
                                ZenmeTo.DashboardManager.DashboardManager.UpdateSharedDashboards()
                            Else
                                dashboard.SharedUsers.Clear()
                                ZenmeTo.DashboardManager.DashboardManager.UpdateSharedDashboards()
                            End If

                            'Get background color
                            Dim str_background_color As String = parts("background_color")
                            dashboard.BackgroundColor = str_background_color

                            'Get background image
                            Dim str_background_image As String = parts("background_image")
                            str_background_image = str_background_image.Replace("\", "/")
                            If str_background_image.StartsWith("/") Then
                                str_background_image = str_background_image.Substring(1)
                            End If
                            dashboard.BackgroundImage = str_background_image

                            dashboard.StretchBackground = False
                            If parts("stretch_background") = "on" Then dashboard.StretchBackground = True

                            Dim str_background_opacity As String = parts("background_opacity")
                            If StringIsNullOrEmpty(str_background_opacity) Then str_background_opacity = ""
                            dashboard.BackgroundOpacity = str_background_opacity

                            Dim renaming_dashboard As String = parts("rename_dashboard")
                            If Not StringIsNullOrEmpty(renaming_dashboard) Then
                                If dbname.ToLower <> renaming_dashboard.ToLower Then

                                    If dashboards.DashboardNameExists(renaming_dashboard) Then
                                        pageCommands.Add("popwarningmessage", "Dashboard name already exists, please choose another")
                                        Exit Sub
                                    Else
                                        dashboard.Name = renaming_dashboard
                                        dbname = renaming_dashboard
                                    End If

                                End If

                            End If

                            Dim p_dashboard_layout As Integer = Convert.ToInt32(parts("dashboard_layout"))

                            If p_dashboard_layout < 0 Then
                                pageCommands.Add("popwarningmessage", "Invalid dashboard layout selected")
                                Exit Sub

                            End If

                            If p_dashboard_layout <> dashboard.Layout() Then

                                'Go through and set all widget positions to invalid (-1), so that we then "reset" the locations
                                'to a strictly flowing layout. If we don't do this then the locations of the widgets will be "in the way"
                                'of the positions on a flowing layout, which could lead to odd placement.
                                If p_dashboard_layout = 0 Or p_dashboard_layout = 1 Then
                                    Dim widgets As List(Of Model.Dashboards.Widgets.Widget) = Global_UtilsVALBEDEX.functions.widgets_for_dashboard(parts("dashboard_name"))

                                    For Each x In widgets
                                        x.Left = -1
                                        x.Top = -1
                                        x.Width = 0 'This will reset the widgets to their softcoded values
                                        x.Height = 0
                                    Next

                                End If

                            End If

                            dashboard.Layout = p_dashboard_layout

                            dashboard.Default = False
                            If parts("default_dashboard") = "on" Then
                                dashboards.ClearDefaultDashboard()
                                dashboard.Default = True
                            End If

                            Dim headerHidden As Boolean = dashboard.HideHeader
                            Dim navbarHidden As Boolean = dashboard.HideNavbar

                            dashboard.HideHeader = False
                            dashboard.HideNavbar = False

                            If parts("hide_header") = "on" Then
                                dashboard.HideHeader = True
                            End If
                            If parts("hide_navbar") = "on" Then
                                dashboard.HideNavbar = True
                            End If

                            Dim verticalAdjustment As Integer = 0
                            If headerHidden <> dashboard.HideHeader Then
                                If dashboard.HideHeader Then verticalAdjustment = -40 Else verticalAdjustment = 40
                            End If
                            If navbarHidden <> dashboard.HideNavbar Then
                                If dashboard.HideNavbar Then verticalAdjustment -= 60 Else verticalAdjustment += 60
                            End If
                            If verticalAdjustment <> 0 Then
                                Dim widgets As List(Of Model.Dashboards.Widgets.Widget) = Global_UtilsVALBEDEX.functions.widgets_for_dashboard(parts("dashboard_name"))

                                For Each i In widgets
                                    i.Top += verticalAdjustment
                                Next
                            End If

                            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                            dashboard.FormatBorderSize = Convert.ToInt32(parts("format_border_size"))
                            dashboard.FormatBorderRadius = parts("format_border_radius")
                            dashboard.FormatBorderColor = parts("format_border_color")

                            dashboard.FormatBackgroundColor = parts("format_background_color")
                            dashboard.FormatBackgroundImage = parts("format_background_image")

                            dashboard.FormatBackgroundOpacity = parts("format_background_opacity")

                            'Get background image
                            If dashboard.FormatBackgroundImage <> "" Then
                                dashboard.FormatBackgroundImage = dashboard.FormatBackgroundImage.Replace("\", "/")
                            End If

                            dashboard.FormatStretchBackground = False
                            If parts("format_stretch_background") = "on" Then dashboard.FormatStretchBackground = True

                            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                            Try
                                gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).SaveDashboards()
                            Catch ex As Exception
                                pageCommands.Add("popwarningmessage", "Unable to save dashboard settings: " & ex.Message)
                                Exit Sub
                            End Try
                        End If

                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Unable to save dashboard settings: " & ex.Message)
                        Exit Sub
                    End Try

                    pageCommands.Add("newpage", "dashboard.html?dashboard=" & HttpUtility.UrlEncode(dbname, System.Text.Encoding.UTF8))

                Case "control"

                    ControlDeviceLocal(state, CurrentDashboardRef, parts, sSessionLocal)

                Case "card_up", "card_down"

                    Console.WriteLine("card up/down")

                    Try

                        Dim dashboards = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))
                        Dim widgetid As String = parts("widget_id")
                        Dim widget = dashboards.WidgetById(widgetid)
                        Dim next_widget As Model.Dashboards.Widgets.Widget = Nothing
                        If parts("action") = "card_up" Then
                            If dashboards.WidgetOrderUp(widgetid, next_widget) = True Then

                            End If
                        Else
                            dashboards.WidgetOrderDown(widgetid, next_widget)

                        End If

                        UpdateDashboardMain(state, "dashboard=" & dashboards.DashboardNameById(widget.DashboardId))
                        pageCommands.Add("FORCELAYOUT", "TRUE")
                    Catch ex As Exception

                    End Try

                Case "card_device_select_feature"

                    Try
                        Dim widgetid As String = parts("widget_id")
                        Dim newref As String = parts("newref")
                        Dim widget As Model.Dashboards.Widgets.DeviceWidget = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).WidgetById(widgetid)

                        widget.DeviceRef = newref
                        Dim dev As Scheduler.Classes.DeviceClass = GetDeviceByRef(CInt(newref))
                        Dim fcount As Integer = 0
                        widget.AllFeatures.Clear() 'Make sure that their are no features currently held by the widget

                        For Each fref As Integer In dev.HSAssociatedDevices

                            Dim fp As New Model.Dashboards.Widgets.DeviceWidget.FeatureProperties
                            fp.Order = fcount
                            fcount = fcount + 1
                            fp.Ref = fref
                            widget.AllFeatures.Add(fref.ToString(), fp)

                        Next

                        Dim rparms As String = "widget_id=" & parts("widget_id")
                        Dim html = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\Dashboards\Cards\Internal\card_device_dialogs_features.html")), rparms, "")
                        divToUpdate.Add("edit_device_dialog_features_" & widgetid, html)

                    Catch ex As Exception

                    End Try

                Case "card_thermostat_select_feature"

                    Try
                        Dim widgetid As String = parts("widget_id")
                        Dim newref As String = parts("newref")
                        Dim widget As Model.Dashboards.Widgets.ThermostatWidget = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).WidgetById(widgetid)

                        widget.DeviceRef = newref
                        Dim dev As Scheduler.Classes.DeviceClass = GetDeviceByRef(CInt(newref))
                        Dim fcount As Integer = 0
                        widget.AllFeatures.Clear() 'Make sure that their are no features currently held by the widget

                        For Each fref As Integer In dev.HSAssociatedDevices

                            Dim fp As New Model.Dashboards.Widgets.DeviceWidget.FeatureProperties
                            fp.Order = fcount
                            fcount = fcount + 1
                            fp.Ref = fref
                            widget.AllFeatures.Add(fref.ToString(), fp)

                        Next

                        Dim rparms As String = "widget_id=" & parts("widget_id")
                        Dim html = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\Dashboards\Cards\Internal\card_device_dialogs_features.html")), rparms, "")
                        divToUpdate.Add("edit_device_dialog_features_" & widgetid, html)

                    Catch ex As Exception

                    End Try

                Case "card_media_select_feature"

                    Try
                        Dim widgetid As String = parts("widget_id")
                        Dim newref As String = parts("newref")
                        Dim widget As Model.Dashboards.Widgets.MediaWidget = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).WidgetById(widgetid)
                        widget.DeviceRef = newref

                    Catch ex As Exception

                    End Try

                Case "card_camera_select_camera"

                    Try
                        Dim widgetid As String = parts("widget_id")
                        Dim cameraid As String = parts("cameraid")

                        Dim widget As Model.Dashboards.Widgets.CameraWidget = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).WidgetById(widgetid)
                        widget.CameraId = cameraid

                    Catch ex As Exception

                    End Try


                Case "edit_media_card"

                    Try

                        Dim widget_id As String = parts("widget_id")
                        Dim widget As Model.Dashboards.Widgets.MediaWidget = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).WidgetById(widget_id)

                        'Store a temporary origianl reference in case the device is re-assigned.
                        widget.DeviceRefTemp() = widget.DeviceRef()

                    Catch ex As Exception

                    End Try

                Case "edit_camera_card"

                    Try

                        Dim widget_id As String = parts("widget_id")
                        Dim widget As Model.Dashboards.Widgets.CameraWidget = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).WidgetById(widget_id)

                        'Store a temporary original camera id reference in case the camera is re-assigned.
                        widget.CameraIdTemp() = widget.CameraId()

                    Catch ex As Exception

                    End Try

                Case "edit_thermostat_card", "edit_device_card"

                    Dim widget_id As String
                    Try


                        widget_id = parts("widget_id")

                        Dim dashboards = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))
                        Dim rparms As String = "widget_id=" & parts("widget_id")


                        Dim widget As Model.Dashboards.Widgets.DeviceWidget = dashboards.WidgetById(widget_id)

                        widget.DeviceRefTemp = widget.DeviceRef

                        'Make a copy of the feature list so if the use already edited the 

                        widget.AllFeaturesTemp() = widget.AllFeatures.Values.ToList()

                        widget.AllFeaturesTemp() = widget.AllFeaturesTemp().Select(Function(x) x).OrderBy(Function(p) p.Order).ToList()

                        Dim html = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\Dashboards\Cards\Internal\card_device_dialogs_features.html")), rparms, "")
                        divToUpdate.Add("edit_device_dialog_features_" & widget_id, html)

                    Catch ex As Exception

                    End Try

                Case "delete_card"
                    Dim widgetid As String = ""

                    Try
                        widgetid = parts("widget_id")

                        gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).DeleteWidget(widgetid)
                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "There was an error deleting the card: " & ex.Message)
                        Exit Sub
                    End Try

                    'Delete the div on the client and refresh the client to get rid of gaps
                    pageCommands.Add("DELETEDIV", "id_" & widgetid)
                    pageCommands.Add("FORCELAYOUT", "TRUE")

                Case "clear_all"
                    Dim deviceCardWidgetID As String

                    For Each key As String In parts.Keys() 'Should only have one key, we go through it in complete but it should not find second
                        If key.StartsWith("device_card_widget_id_") Then

                            deviceCardWidgetID = parts(key)
                            Exit For

                        End If
                    Next

                    Dim widget As Model.Dashboards.Widgets.DeviceWidget = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user)).WidgetById(deviceCardWidgetID)

                    If widget IsNot Nothing Then
                        widget.ShowName = False
                        widget.ShowLocation2() = False
                        widget.ShowLocation1() = False
                        widget.ShowFeatureBar = False

                        For Each feature As Model.Dashboards.Widgets.DeviceWidget.FeatureProperties In widget.AllFeatures.Values()
                            feature.ShowName() = False
                            feature.ShowStatusText() = False
                            feature.ShowControls() = False

                        Next

                    End If

                    pageCommands.Add("REFRESH", "TRUE")


                Case "toggle_dashboard_edit"

                    Try
                        Dim dashboards = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))
                        dashboards.EditMode = Not dashboards.EditMode()
                    Catch ex As Exception

                    End Try

                    pageCommands.Add("REFRESH", "TRUE")

                Case "save_device_card_edits"

                    Try

                        Dim deviceCardWidgetID As String

                        For Each key As String In parts.Keys() 'Should only have one key, we go through it in complete but it should not find second
                            If key.StartsWith("device_card_widget_id_") Then

                                deviceCardWidgetID = parts(key)
                                Exit For

                            End If
                        Next

                        Dim dashboards = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))
                        Dim widget As Model.Dashboards.Widgets.DeviceWidget = dashboards.WidgetById(deviceCardWidgetID)
                        If widget IsNot Nothing Then
                            'handle common settings
                            Dim updateAllCards As Boolean = False

                            HandleCardCommonSettings(widget, updateAllCards, parts)
                            'The order for the features can be feature_item_1,feature_item_2,....
                            'show_feature!3=on
                            'show_feature!4=on
                            widget.ShowName = False
                            widget.ShowLocation2() = False
                            widget.ShowLocation1() = False
                            widget.ShowFeatureBar = False '0 is off, 1 is on
                            widget.ShowLastChange = False

                            If parts("show_feature_bar") = "on" Then
                                widget.ShowFeatureBar = True
                            End If
                            If parts("show_name") = "on" Then
                                widget.ShowName = True
                            End If
                            If parts("show_location2") = "on" Then
                                widget.ShowLocation2() = True
                            End If
                            If parts("show_location1") = "on" Then
                                widget.ShowLocation1() = True
                            End If
                            If parts("show_last_change") = "on" Then
                                widget.ShowLastChange() = True
                            End If

                            widget.LocationColor() = parts("location_color")
                            widget.LocationSize() = parts("location_size")

                            widget.NameColor = parts("name_color") '
                            widget.NameSize = parts("name_size") '

                            widget.FeatureNameColor() = parts("feature_name_color")
                            widget.FeatureNameSize() = parts("feature_name_size")

                            widget.FeatureStatusColor() = parts("feature_status_color")
                            widget.FeatureStatusSize() = parts("feature_status_size")

                            widget.LastChangeColor() = parts("last_change_color")
                            widget.LastChangeSize() = parts("last_change_size")

                            If widget.DeviceRefTemp <> widget.DeviceRef() Then
                                'The config has been changed, force an update to all cards.
                                updateAllCards = True
                            End If
                            'Make a copy of the current device ref, in case the user changes it
                            widget.DeviceRefTemp() = widget.DeviceRef()

                            For Each feature As Model.Dashboards.Widgets.DeviceWidget.FeatureProperties In widget.AllFeatures.Values()

                                feature.ShowFeature() = False

                                'Get the device ref
                                'Get the show through the PGF
                                Dim deviceKey As String = ""
                                For Each key_string As String In parts.Keys()
                                    If key_string.Contains("!") Then
                                        ' Has "!" and after be the device ref
                                        Try

                                            deviceKey = key_string.Split("!")(1)
                                            If deviceKey = feature.Ref.ToString() Then
                                                Exit For
                                            Else
                                                deviceKey = 0
                                            End If

                                        Catch ex As Exception

                                        End Try
                                    End If

                                Next
                                If deviceKey <> "" Then

                                    If parts("show_feature!" & deviceKey) = "on" Then
                                        feature.ShowFeature() = True

                                    End If

                                End If


                            Next

                            Dim forder As Integer = 0

                            For Each key As String In parts.Keys

                                'The feature order is defined by the order of the rows in the html with the feature_item_1,feature_item_2,....
                                If key.StartsWith("save_feature_item") Then
                                    Dim reorderDeviceFeature = parts(key)
                                    Try
                                        widget.AllFeatures(reorderDeviceFeature).Order = forder

                                        forder = forder + 1

                                    Catch ex As Exception

                                    End Try

                                End If

                            Next
                            Dim tempList As List(Of Model.Dashboards.Widgets.DeviceWidget.FeatureProperties) = widget.AllFeatures.Values().ToList
                            'sort into some kind of order
                            tempList = tempList.Select(Function(x) x).OrderBy(Function(p) p.Order).ToList()

                            'The widget features dictionary has been updated so remove and re-add them in order so they get enumerated in the correct order for cshtml 
                            widget.AllFeatures.Clear()
                            For Each pp As Model.Dashboards.Widgets.DeviceWidget.FeatureProperties In tempList
                                widget.AllFeatures.Add(pp.Ref.ToString, pp)

                            Next
                            dashboards.SaveWidget(widget)

                            'Copy to all cards
                            If parts("copy_display") = "on" Then
                                CopyDisplaySettingsToAllCards(widget)
                                updateAllCards = True
                            End If

                            If updateAllCards Then
                                pageCommands.Add("REFRESH", "TRUE")
                            Else

                                Dim step_html = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\Dashboards\Cards\Internal\card_device.html")), "ref=" & widget.DeviceRef().ToString & "&widget_id=" & widget.Id, "")
                                divToUpdate.Add("card_update_" & widget.Id(), step_html)

                            End If

                        End If

                    Catch ex As Exception

                    End Try

                Case "save_thermostat_card_edits"

                    Dim deviceCardWidgetID As String

                    For Each key As String In parts.Keys() 'Should only have one key, we go through it in complete but it should not find second
                        If key.StartsWith("thermostat_card_widget_id_") Then

                            deviceCardWidgetID = parts(key)
                            Exit For

                        End If
                    Next

                    Dim dashboards = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))
                    Dim widget As Model.Dashboards.Widgets.ThermostatWidget = dashboards.WidgetById(deviceCardWidgetID)
                    If widget IsNot Nothing Then

                        'Make a copy of the original device ref, in case the user changes it
                        widget.DeviceRefTemp() = widget.DeviceRef()

                        'handle common settings
                        Dim updateAllCards As Boolean = False

                        HandleCardCommonSettings(widget, updateAllCards, parts)

                        widget.ShowName = False
                        widget.ShowLocation2() = False
                        widget.ShowLocation1() = False
                        widget.ShowFeatureBar = False '0 is off, 1 is on

                        widget.ShowTemperature = False
                        widget.ShowHeatControls = False
                        widget.ShowCoolControls = False
                        widget.ShowModeControls = False
                        widget.ShowFanModeControls = False

                        If parts("show_feature_bar_" & deviceCardWidgetID) = "on" Then

                            widget.ShowFeatureBar = True

                        End If
                        If parts("show_name_" & deviceCardWidgetID) = "on" Then
                            widget.ShowName = True
                        End If
                        If parts("show_temperature_" & deviceCardWidgetID) = "on" Then
                            widget.ShowTemperature = True
                        End If
                        If parts("show_location2_" & deviceCardWidgetID) = "on" Then
                            widget.ShowLocation2() = True
                        End If
                        If parts("show_location1_" & deviceCardWidgetID) = "on" Then
                            widget.ShowLocation1() = True
                        End If
                        If parts("show_heat_controls_" & deviceCardWidgetID) = "on" Then
                            widget.ShowHeatControls = True
                        End If
                        If parts("show_cool_controls_" & deviceCardWidgetID) = "on" Then
                            widget.ShowCoolControls = True
                        End If
                        If parts("show_mode_controls_" & deviceCardWidgetID) = "on" Then
                            widget.ShowModeControls = True
                        End If
                        If parts("show_fan_mode_controls_" & deviceCardWidgetID) = "on" Then
                            widget.ShowFanModeControls = True
                        End If

                        For Each feature As Model.Dashboards.Widgets.DeviceWidget.FeatureProperties In widget.AllFeatures.Values()

                            feature.ShowFeature() = False

                            'Get the device ref
                            'Get the show through the PGF
                            Dim deviceKey As String = ""
                            For Each key_string As String In parts.Keys()
                                If key_string.Contains("!") Then
                                    ' Has "!" and after be the device ref
                                    Try

                                        deviceKey = key_string.Split("!")(1)
                                        If deviceKey = feature.Ref.ToString() Then
                                            Exit For
                                        Else
                                            deviceKey = 0
                                        End If

                                    Catch ex As Exception

                                    End Try
                                End If

                            Next
                            If deviceKey <> "" Then

                                If parts("show_feature!" & deviceKey) = "on" Then
                                    feature.ShowFeature() = True

                                End If

                            End If


                        Next

                        Dim forder As Integer = 0

                        For Each key As String In parts.Keys

                            'The feature order is defined by the order of the rows in the html with the feature_item_1,feature_item_2,....
                            If key.StartsWith("save_feature_item") Then
                                Dim reorderDeviceFeature = parts(key)
                                Try
                                    widget.AllFeatures(reorderDeviceFeature).Order = forder

                                    forder = forder + 1

                                Catch ex As Exception

                                End Try

                            End If

                        Next

                        If widget.AllFeatures().Count > 0 Then
                            'sort into some kind of order
                            Dim widget_all_devices_sorted As New Dictionary(Of String, Model.Dashboards.Widgets.DeviceWidget.FeatureProperties)
                            For Each pair As KeyValuePair(Of String, Model.Dashboards.Widgets.DeviceWidget.FeatureProperties) In widget.AllFeatures.OrderBy(Function(x) x.Value.Order())
                                widget_all_devices_sorted.Add(pair.Key, pair.Value)
                            Next
                            widget.AllFeatures = widget_all_devices_sorted
                        End If
                        dashboards.SaveWidget(widget)


                        If updateAllCards Then
                            pageCommands.Add("REFRESH", "TRUE")

                        Else

                            Dim step_html = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\Dashboards\Cards\Internal\card_thermostat.html")), "ref=" & widget.DeviceRef().ToString & "&widget_id=" & widget.Id, "")
                            divToUpdate.Add("card_update_" & widget.Id, step_html)


                        End If

                    End If


                Case "save_media_card_edits"

                    Dim deviceCardWidgetID As String

                    For Each key As String In parts.Keys() 'Should only have one key, we go through it in complete but it should not find second
                        If key.StartsWith("media_card_widget_id_") Then

                            deviceCardWidgetID = parts(key)
                            Exit For

                        End If
                    Next

                    Dim dashboards = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))
                    Dim widget As Model.Dashboards.Widgets.MediaWidget = dashboards.WidgetById(deviceCardWidgetID)
                    If widget IsNot Nothing Then
                        'handle common settings
                        Dim updateAllCards As Boolean = False

                        HandleCardCommonSettings(widget, updateAllCards, parts)

                        widget.ShowName = False
                        widget.ShowLocation2() = False
                        widget.ShowLocation1() = False
                        widget.ShowFeatureBar = False '0 is off, 1 is on

                        widget.ShowArtwork = False
                        widget.ShowPlayerControls = False
                        widget.ShowPlayerStatus = False
                        widget.ShowVolume = False

                        If parts("show_feature_bar_" & deviceCardWidgetID) = "on" Then

                            widget.ShowFeatureBar = True

                        End If
                        If parts("show_name_" & deviceCardWidgetID) = "on" Then
                            widget.ShowName = True
                        End If
                        If parts("show_location2_" & deviceCardWidgetID) = "on" Then
                            widget.ShowLocation2() = True
                        End If
                        If parts("show_location1_" & deviceCardWidgetID) = "on" Then
                            widget.ShowLocation1() = True
                        End If
                        If parts("show_artwork_" & deviceCardWidgetID) = "on" Then
                            widget.ShowArtwork = True
                        End If
                        If parts("show_player_controls_" & deviceCardWidgetID) = "on" Then
                            widget.ShowPlayerControls = True
                        End If
                        If parts("show_player_status_" & deviceCardWidgetID) = "on" Then
                            widget.ShowPlayerStatus = True
                        End If
                        If parts("show_volume_" & deviceCardWidgetID) = "on" Then
                            widget.ShowVolume = True
                        End If

                        widget.LocationColor() = parts("location_color")
                        widget.LocationSize() = parts("location_size")

                        widget.NameColor = parts("name_color") '
                        widget.NameSize = parts("name_size") '

                        widget.StatusColor = parts("status_color")
                        widget.StatusSize = parts("status_size")

                        dashboards.SaveWidget(widget)

                        Try
                            If updateAllCards Then

                                pageCommands.Add("REFRESH", "TRUE")

                            Else

                                Dim step_html = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\Dashboards\Cards\Internal\card_media.html")), "ref=" & widget.DeviceRef().ToString & "&widget_id=" & widget.Id, "")
                                divToUpdate.Add("card_update_" & widget.Id, step_html)

                            End If
                        Catch ex As Exception
                            WriteMon(ELogType.Error, "HomeSeer", "Page error with dashboard media card: " & ex.Message)
                        End Try
                    End If

                Case "save_camera_card_edits"

                    Dim cameraCardWidgetID As String

                    For Each key As String In parts.Keys() 'Should only have one key, we go through it in complete but it should not find second
                        If key.StartsWith("edit_camera_card_widget_id_") Then

                            cameraCardWidgetID = parts(key)
                            Exit For

                        End If
                    Next

                    Dim dashboards = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))
                    Dim widget As Model.Dashboards.Widgets.CameraWidget = dashboards.WidgetById(cameraCardWidgetID)

                    If widget IsNot Nothing Then
                        'handle common settings
                        Dim updateAllCards As Boolean = False

                        HandleCardCommonSettings(widget, updateAllCards, parts)

                        'Save all the properties related to a camera


                        widget.ShowName = False
                        If parts("show_name_" & cameraCardWidgetID) = "on" Then
                            widget.ShowName = True
                        End If
                        widget.NameColor = parts("name_color") '
                        widget.NameSize = parts("name_size") '

                        dashboards.SaveWidget(widget)

                    End If

                    pageCommands.Add("REFRESH", "TRUE")

                Case "card_device_dialog_cancel"

                    Try
                        Dim widgetid As String = parts("widget_id") '
                        Dim dashboards = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))
                        Dim widget As Model.Dashboards.Widgets.DeviceWidget = dashboards.WidgetById(widgetid)
                        If widget IsNot Nothing Then

                            widget.DeviceRef = widget.DeviceRefTemp()
                            widget.AllFeatures.Clear()

                            'Copy all of the features in the feature list copy, widget.features()
                            For Each targetFeature As Model.Dashboards.Widgets.DeviceWidget.FeatureProperties In widget.AllFeaturesTemp()
                                widget.AllFeatures.Add(targetFeature.Ref.ToString(), targetFeature)

                            Next
                            dashboards.SaveWidget(widget)
                            pageCommands.Add("REFRESH", "TRUE")

                        End If

                    Catch ex As Exception

                    End Try

                Case "card_thermostat_dialog_cancel"

                    Try
                        Dim widgetid As String = parts("widget_id") '
                        Dim dashboards = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))
                        Dim widget As Model.Dashboards.Widgets.ThermostatWidget = dashboards.WidgetById(widgetid)
                        If widget IsNot Nothing Then

                            widget.DeviceRef = widget.DeviceRefTemp()
                            widget.AllFeatures.Clear()

                            'Copy all of the features in the feature list copy, widget.features()
                            For Each targetFeature As Model.Dashboards.Widgets.DeviceWidget.FeatureProperties In widget.AllFeaturesTemp()
                                widget.AllFeatures.Add(targetFeature.Ref.ToString(), targetFeature)

                            Next
                            dashboards.SaveWidget(widget)

                            pageCommands.Add("REFRESH", "TRUE")

                        End If
                    Catch ex As Exception

                    End Try

                Case "card_media_dialog_cancel"

                    Try
                        Dim widgetid As String = parts("widget_id") '
                        Dim dashboards = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))
                        Dim widget As Model.Dashboards.Widgets.MediaWidget = dashboards.WidgetById(widgetid)
                        widget.DeviceRef = widget.DeviceRefTemp()

                        dashboards.SaveWidget(widget)

                        pageCommands.Add("REFRESH", "TRUE")

                    Catch ex As Exception

                    End Try

                Case "card_camera_dialog_cancel"

                    Try
                        Dim widgetid As String = parts("widget_id") '
                        Dim dashboards = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))
                        Dim widget As Model.Dashboards.Widgets.CameraWidget = dashboards.WidgetById(widgetid)
                        widget.CameraId() = widget.CameraIdTemp()

                        dashboards.SaveWidget(widget)

                        pageCommands.Add("REFRESH", "TRUE")

                    Catch ex As Exception

                    End Try

                Case "update_status"

                    Try

                        Dim dashboard_id As String = parts("dashboard_id")
                        Dim dashboards = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsVALBEDEX.functions.user))
                        If Global_UtilsVALBEDEX.functions.SessionsList.ContainsKey(sSessionLocal) Then
                            Dim cq As Concurrent.ConcurrentQueue(Of Integer) = Global_UtilsVALBEDEX.functions.SessionsList(sSessionLocal).ChangeQueue
                            If cq IsNot Nothing AndAlso cq.Count > 0 Then
                                Do
                                    Dim change_ref As Integer
                                    If cq.TryDequeue(change_ref) Then
                                        Try
                                            Dim root_ref As Integer
                                            Dim associate_ref As Integer

                                            Dim dev As Scheduler.Classes.DeviceClass = GetDeviceByRef(change_ref)
                                            If dev Is Nothing Then
                                                Continue Do
                                            End If

                                            If dev.HSRelationship() = HomeSeerAPI.Enums.eRelationship.Child Then

                                                associate_ref = change_ref
                                                root_ref = dev.HSAssociatedDevices(0)

                                            Else
                                                root_ref = change_ref
                                                associate_ref = change_ref

                                            End If

                                            dashboards.Widgets()

                                            For Each widget As Model.Dashboards.Widgets.Widget In dashboards.Widgets()

                                                If widget.DashboardId() = dashboard_id Then

                                                    Dim wref As String = ""

                                                    Select Case widget.Type()
                                                        Case Model.Dashboards.Widgets.EWidgetType.DEVICE_WIDGET
                                                            Try
                                                                wref = (CType(widget, Model.Dashboards.Widgets.DeviceWidget)).DeviceRef
                                                            Catch ex As Exception

                                                            End Try

                                                        Case Model.Dashboards.Widgets.EWidgetType.MEDIA_WIDGET
                                                            Try
                                                                wref = (CType(widget, Model.Dashboards.Widgets.MediaWidget)).DeviceRef
                                                            Catch ex As Exception

                                                            End Try

                                                        Case Model.Dashboards.Widgets.EWidgetType.THERMOSTAT_WIDGET
                                                            Try
                                                                wref = (CType(widget, Model.Dashboards.Widgets.ThermostatWidget)).DeviceRef
                                                            Catch ex As Exception

                                                            End Try

                                                    End Select

                                                    If wref = root_ref.ToString And widget.DashboardId = dashboard_id Then
                                                        pageCommandsPre.Add("hidetooltips", "#controldevice_" & root_ref.ToString)
                                                        UpdateStatusDivsDashboard(state, associate_ref, widget, True)
                                                    End If

                                                End If

                                            Next

                                        Catch ex As Exception
                                        End Try

                                    End If

                                Loop Until cq.IsEmpty

                                pageCommands.Add("inittooltips", "")

                                Exit Sub

                            End If

                        End If
                        pageCommands.Add("REFRESH", "")

                    Catch ex As Exception

                    End Try

            End Select

        End Sub

        Private Function PathWithin(baseFolder As String, relativePath As String) As String
            Dim fixedBase As String = FixPath(baseFolder)
            Dim fullBase As String = If(String.IsNullOrEmpty(fixedBase), Directory.GetCurrentDirectory(), Path.GetFullPath(fixedBase))
            If Not fullBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                fullBase &= Path.DirectorySeparatorChar
            End If
            Dim fullPath As String = Path.GetFullPath(FixPath(baseFolder & relativePath))
            If fullPath.Length <= fullBase.Length OrElse Not fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase) Then
                Throw New UnauthorizedAccessException("Access to the path '" & relativePath & "' is denied.")
            End If
            Return fullPath
        End Function
#End Region


    End Class
End Namespace
