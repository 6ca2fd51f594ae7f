' Shared helpers that the plugin's web pages call. They list notifications with read/unread and
' category filters, look up the current user's dashboards and widgets, read card metadata from
' HTML files on disk, test device control state, download JSON through a timed cache, and run a
' few system calls. Most dashboard helpers first resolve the user's dashboards through
' gDashboardManager with Global_Utils.GetUserID(user), then act on a widget or dashboard by id or
' name. Many methods swallow exceptions and return "", 0, False, Nothing or an empty collection,
' but dashboard_names, widget_count and feature_get_properties let failures propagate. The
' download cache is shared state guarded by download_cache_lock.
Imports Newtonsoft.Json
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Web
Imports HomeSeer.Jui.Views
Imports HomeSeer.Jui.Types
Imports HomeSeer.Web
Imports Hs = Scheduler.Classes
Imports HomeSeer.PluginSdk.Logging
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Imports System.IO
Imports System.IO.Compression
Imports System.Data
Imports HomeSeer.Web.HsWebPageUtils
Imports HomeSeer.Web.Modules.Dashboards.Cards.Models
Imports ObbeRio.Model
Imports ObbeRio.Model.Dashboards
Imports ObbeRio.Model.Dashboards.Widgets
Imports System.Web.Script.Serialization
Imports HomeSeerAPI
Imports ZenmeTo
Imports Scheduler

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX


    Partial Public Class functions

        Public Class about_item
            Public name As String = ""
            Public value As String = ""
        End Class


#Region "Notification"

        ''' <summary>
        ''' Builds the list the notification view shows. It uses GetAll when read items are shown
        ''' and GetUnread otherwise, then drops the categories the user has hidden. Any exception
        ''' yields an empty list instead of propagating.
        ''' </summary>
        Public Shared Function notification_list() As List(Of ZenmeTo.NotificationManager.NotificationLocal)
            Try
                Dim list As List(Of ZenmeTo.NotificationManager.NotificationLocal)

                'fetch read or unread depending on preference
                If gNotificationManager.ShowingRead Then
                    list = gNotificationManager.GetAll()
                Else
                    list = gNotificationManager.GetUnread()
                End If

                ' VB And binds tighter than Or, so this reads as (Promotion And hide-promo) Or
                ' (News And hide-news). For example, with NotificationsHidePromo True and
                ' NotificationsHideNews False, only promotion items are removed. And and Or here
                ' evaluate both sides and do not short-circuit.
                list.RemoveAll(Function(x) x.Category = ZenmeTo.NotificationManager.NotificationCategory.Promotion And
                                   NotificationsHidePromo Or x.Category =
                                   ZenmeTo.NotificationManager.NotificationCategory.News And
                                   NotificationsHideNews)

                Return list
            Catch ex As Exception
                Return New List(Of ZenmeTo.NotificationManager.NotificationLocal)
            End Try
        End Function

        Public Shared Function notification_category_details(nc As ZenmeTo.NotificationManager.NotificationCategory) _
            As ZenmeTo.NotificationManager.CategoryDetails
            Return gNotificationManager.CategoryGetDescription(nc)
        End Function

        Public Shared Function notificaiton_showing_read() As Boolean
            Return gNotificationManager.ShowingRead
        End Function

        Public Shared Sub notification_set_showingread(value As Boolean)
            gNotificationManager.ShowingRead = value
        End Sub

        ''' <summary>
        ''' Triggers a notification refresh and then a plugin update check, in that order. There is
        ''' no handler, so an exception from either call reaches the caller.
        ''' </summary>
        Public Shared Sub notification_download()
            gNotificationManager.RefreshNotifications(False)
            UpdaterV2.CheckForPluginUpdates()
        End Sub

#End Region

#Region "Dashboards"

        ''' <summary>
        ''' Asks the current user's dashboards whether the given id is shared. Any exception during
        ''' the lookup returns False.
        ''' </summary>
        Public Shared Function dashboard_is_shared(dashboard_id As String) As Boolean
            Try
                Dim d As ZenmeTo.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(
                    Global_Utils.GetUserID(user))
                If d.DashboardIsShared(dashboard_id) Then
                    Return True
                End If
                Return False
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Counts the dashboards of the current user, giving 0 on any error.
        ''' </summary>
        Public Shared Function dashboard_count() As Integer
            Try
                Dim dashboards As ZenmeTo.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(
                    Global_Utils.GetUserID(user))
                Return dashboards.Dashboards.Count
            Catch ex As Exception
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' There is no exception handling here, so a failed lookup propagates to the caller instead
        ''' of yielding an empty list.
        ''' </summary>
        Public Shared Function dashboard_names() As List(Of String)
            Dim dash_names As New List(Of String)
            Dim dashboards As ZenmeTo.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(
                Global_Utils.GetUserID(user))
            For Each d As ObbeRio.Model.Dashboards.Dashboard In dashboards.Dashboards
                dash_names.Add(d.Name)
            Next
            Return dash_names
        End Function

        ''' <summary>
        ''' Returns the widgets of the named dashboard and repairs device widgets on the way.
        ''' Widgets whose device no longer exists are deleted. Parent-root devices whose
        ''' associated-device count differs from the widget's feature count get their feature list
        ''' rebuilt. If anything changed, the list is fetched again so the caller sees the repaired
        ''' state. An unknown dashboard name or any failure outside the loop yields an empty list.
        ''' </summary>
        Public Shared Function widgets_for_dashboard(dashboard_name As String) As List(Of ObbeRio.Model.Dashboards.Widgets.Widget)
            Try
                Dim updated_widget As Boolean = False
                Dim dashboards As ZenmeTo.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(
                    Global_Utils.GetUserID(user))
                Dim d As Dashboard = dashboards.GetDashboardByName(dashboard_name)
                Dim w As List(Of ObbeRio.Model.Dashboards.Widgets.Widget) = dashboards.WidgetsForDashboard(
                    d.Id)
                For Each widget As Widget In w
                    Try
                        ' Only device widgets are checked; other widget types pass through
                        ' untouched.
                        If widget.Type = EWidgetType.Device Then
                            Dim dev_widget As DeviceWidget = widget

                            Dim dv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(dev_widget.DeviceRef)
                            If dv Is Nothing Then
                                Try
                                    ' If the delete throws, updated_widget is not set by this
                                    ' branch, so the list is reloaded only when some other widget
                                    ' changed. Continue For skips the parent check because dv is
                                    ' Nothing.
                                    dashboards.DeleteWidget(widget.Id)
                                    updated_widget = True
                                Catch
                                End Try
                                Continue For
                            End If

                            If dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                                ' Example: a widget built when the device had 3 associated devices
                                ' holds 3 features. If the device now has 4, the counts differ and
                                ' the features are rebuilt from dv.HSAssociatedDevices. A change
                                ' that keeps the count equal is not detected here.
                                If dv.HSAssociatedDevices.Count <> dev_widget.AllFeatures.Count Then
                                    'A child device has been added to the device after the widget was created
                                    dashboards.WidgetByIdWithAssociatedDevices(widget.Id, dv.HSAssociatedDevices)
                                    'The feature list needs to be rebuild
                                    updated_widget = True
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' Per-widget errors are caught and discarded, so one bad widget does not
                        ' stop the rest from being checked.
                        Dim msg As String = ex.Message
                    End Try
                Next

                'reload the widgets if one was updated
                If updated_widget Then
                    ' Re-query because w was read before the deletes and rebuilds above.
                    w = dashboards.WidgetsForDashboard(d.Id)
                End If

                Return w
            Catch ex As Exception
                Return New List(Of ObbeRio.Model.Dashboards.Widgets.Widget)
            End Try
        End Function

        ''' <summary>
        ''' Counts the widgets on the same dashboard as the given widget, including that widget.
        ''' There is no handler, so an unknown id or a failed lookup reaches the caller as an
        ''' exception.
        ''' </summary>
        Public Shared Function widget_count(widget_id As String) As Integer
            Dim dashboards As ZenmeTo.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(
                Global_Utils.GetUserID(user))
            Dim w As ObbeRio.Model.Dashboards.Widgets.Widget = dashboards.WidgetById(widget_id)
            Return dashboards.WidgetsForDashboard(w.DashboardId).Count
        End Function

        ''' <summary>
        ''' Returns the widget by id. For a device widget pointing at a parent-root device, it
        ''' returns the result of WidgetByIdWithAssociatedDevices, so the feature list matches the
        ''' device's current associated devices. Unlike widgets_for_dashboard, it does not delete
        ''' widgets whose device is missing and returns them as stored. Any exception returns
        ''' Nothing.
        ''' </summary>
        Public Shared Function widget_by_id(widget_id As String) As ObbeRio.Model.Dashboards.Widgets.Widget
            Try
                Dim dashboards As ZenmeTo.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(
                    Global_Utils.GetUserID(user))
                Dim w As ObbeRio.Model.Dashboards.Widgets.Widget = dashboards.WidgetById(widget_id)
                If w.Type = EWidgetType.Device Then
                    Dim dev_widget As DeviceWidget = w
                    If dev_widget.DeviceRef <> "" Then
                        Dim dv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(dev_widget.DeviceRef)
                        If dv IsNot Nothing Then
                            If dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                                w = dashboards.WidgetByIdWithAssociatedDevices(widget_id, dv.HSAssociatedDevices)
                            End If
                        End If
                    End If
                End If

                Return w
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Public Shared Function dashboards_ref() As ZenmeTo.DashboardManager.UserDashboards
            Return gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(user))
        End Function

        ''' <summary>
        ''' A null or empty name returns Nothing without querying the manager.
        ''' </summary>
        Public Shared Function dashboard_ref(dashboard_name As String) As Dashboard
            If Not Global_Utils.StringIsNullOrEmpty(dashboard_name) Then
                Return gDashboardManager.GetUserDashboard(Global_Utils.GetUserID(user), dashboard_name)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Unlike the helpers above, this lookup and dashboard_by_name pass no user id, only the
        ''' dashboard id or name.
        ''' </summary>
        Public Shared Function dashboard_by_id(dashboard_id As String) As Dashboard
            Return gDashboardManager.GetUserDashboardById(dashboard_id)
        End Function

        Public Shared Function dashboard_by_name(dashboard_name As String) As Dashboard
            Return gDashboardManager.GetUserDashboardByName(dashboard_name)
        End Function

        Public Shared Function feature_name(sref As String) As String
            Try
                ' Convert.ToInt32 throws on non-numeric text such as "abc". The catch turns that
                ' into "", the same result as an unknown device.
                Dim dv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(sref))
                If dv IsNot Nothing Then
                    Return dv.HSName
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Scans the named dashboard for a device widget with the given id and returns that
        ''' widget's AllFeatures entry for fref. If no device widget matches, a new
        ''' FeatureProperties is returned. There is no handler, so an unknown dashboard name or a
        ''' failing AllFeatures lookup propagates.
        ''' </summary>
        Public Shared Function feature_get_properties(dashboard_name As String, widget_id As String, fref As String) _
            As DeviceWidget.FeatureProperties
            Dim dashboards As ZenmeTo.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(
                Global_Utils.GetUserID(user))
            Dim d As Dashboard = dashboards.GetDashboardByName(dashboard_name)
            Dim cw As List(Of ObbeRio.Model.Dashboards.Widgets.Widget) = dashboards.WidgetsForDashboard(d.Id)
            For Each widget As Widget In cw
                Dim dev_widget As DeviceWidget = TryCast(widget, DeviceWidget)
                If dev_widget IsNot Nothing AndAlso dev_widget.Id = widget_id Then
                    Return dev_widget.AllFeatures(fref)
                End If
            Next

            Return New DeviceWidget.FeatureProperties
        End Function

        ''' <summary>
        ''' Reads one card HTML file and fills a cards_list_item from its header lines. The argument
        ''' may be a full path or a bare file name; a bare name is looked for first under
        ''' Cards\Custom, then under Cards\Internal. If the file is not found anywhere, a warning is
        ''' logged and an item with default fields is returned. A read error is swallowed and
        ''' returns whatever was filled in so far.
        ''' </summary>
        Public Shared Function read_single_card_file(filename As String) As cards_list_item
            Dim ci As New cards_list_item()
            Try
                If Not File.Exists(filename) Then
                    ' file does not exists, try under the custom cards path, usually just the filename was given
                    Dim new_filename As String = Global_Utils.FixPath(gExePath & "\html\Dashboards\Cards\Custom\" & filename)
                    If File.Exists(new_filename) Then
                        filename = new_filename
                    Else
                        new_filename = Global_Utils.FixPath(gExePath & "\html\Dashboards\Cards\Internal\" & filename)
                        If File.Exists(new_filename) Then
                            filename = new_filename
                        Else
                            Global_Utils.WriteMon(ELogType.Warning, "HomeSeer", "Unable to find custom card file: " & filename)
                            Return ci
                        End If
                    End If

                End If
                Dim s() As String = File.ReadAllLines(filename)
                Dim custom_content_path As String = "Dashboards\Cards\Custom\Content\"
                Dim internal_content_path As String = "Dashboards\Cards\Internal\Content\"
                Dim basename_without_ext As String = Path.GetFileNameWithoutExtension(filename)
                ' Both preview paths come from the file name without its extension. For example,
                ' "clock.html" gives ...\Content\clock\preview.png under both the custom and the
                ' internal content folders.
                Dim new_preview_image As String = Global_Utils.FixPath(gExePath & "\html\" & custom_content_path & basename_without_ext & "\preview.png")
                Dim internal_preview_image As String = Global_Utils.FixPath(gExePath & "\html\" & internal_content_path & basename_without_ext & "\preview.png")
                ' The chosen preview is a web-relative path with forward slashes, not a disk path.
                ' The internal image wins when both exist, and the missing_image placeholder is
                ' used only when neither exists.
                If Not File.Exists(new_preview_image) And Not File.Exists(internal_preview_image) Then
                    ' custom preview image does not exist
                    ' use default
                    new_preview_image = "Dashboards/Cards/Custom/Common/missing_image.png"
                ElseIf File.Exists(internal_preview_image) Then
                    ' internal image found use it
                    new_preview_image = "Dashboards/Cards/Internal/Content/" & basename_without_ext & "/preview.png"
                Else
                    ' custom preview image found
                    new_preview_image = "Dashboards/Cards/Custom/Content/" & basename_without_ext & "/preview.png"
                End If

                ci.preview_image = new_preview_image
                ' Only the bare file name is stored, so this field does not show whether the card
                ' came from the custom or the internal folder.
                ci.file = Path.GetFileName(filename)
                ' Header lines are matched case-insensitively on a prefix, after trimming and
                ' stripping all leading "{" and trailing "}". The value is everything after the
                ' first "=", so "{{#name=Clock}}" becomes "#name=Clock" and yields "Clock". A line
                ' with no "=" gives IndexOf -1, so Substring(0) returns the whole line. Later
                ' matching lines overwrite earlier ones.
                For Each line_ As String In s
                    Dim l As String = line_.Trim()
                    l = l.TrimStart("{")
                    l = l.TrimEnd("}")
                    Try
                        If l.ToLower().StartsWith("#name") Then
                            ci.name = l.Substring(l.IndexOf("=") + 1)
                        ElseIf l.ToLower().StartsWith("#description") Then
                            ci.description = l.Substring(l.IndexOf("=") + 1)
                        ElseIf l.ToLower().StartsWith("#version") Then
                            ci.version = l.Substring(l.IndexOf("=") + 1)
                        ElseIf l.ToLower().StartsWith("#author") Then
                            ci.author = l.Substring(l.IndexOf("=") + 1)
                        ElseIf l.ToLower().StartsWith("#canbedeleted") Then
                            Try
                                ' A value Convert.ToBoolean cannot parse, such as "yes", leaves
                                ' can_be_deleted at its existing value.
                                ci.can_be_deleted = Convert.ToBoolean(l.Substring(l.IndexOf("=") + 1))
                            Catch ex As Exception

                            End Try
                        ElseIf l.ToLower().StartsWith("#savelist") Then
                            Dim value As String = l.Substring(l.IndexOf("=") + 1)
                            ' The parts are not trimmed, so "a, b" yields "a" and " b".
                            Dim values() As String = value.Split(",")
                            ci.save_items = values.ToList
                        ElseIf l.ToLower().StartsWith("#internaltype") Then
                            ci.internal_type = l.Substring(l.IndexOf("=") + 1)
                        End If
                    Catch ex As Exception
                        Global_Utils.WriteMon(ELogType.Warning, "HomeSeer", "Unable to read custom card: " & filename & "->" & ex.Message)
                    End Try
                Next
            Catch ex As Exception
            End Try
            Return ci
        End Function

        ''' <summary>
        ''' Lists every card with a non-empty name and description, custom folder first, then
        ''' internal, sorted by name. OrderBy is stable, so two cards with the same name keep
        ''' custom-before-internal order and are not merged. If the custom folder cannot be
        ''' enumerated, the exception is logged and the internal folder is not scanned.
        ''' </summary>
        Public Shared Function custom_cards_list() As List(Of cards_list_item)
            Dim customCardsList As New List(Of cards_list_item)
            Try
                ' check for any custom cards
                Dim custom_cards As IEnumerable(Of String) = Directory.EnumerateFiles(Global_Utils.FixPath(gExePath & "\html\Dashboards\Cards\Custom"), "*.html")
                For Each filename As String In custom_cards
                    Dim c As cards_list_item = read_single_card_file(filename)
                    If c.name <> "" And c.description <> "" Then
                        customCardsList.Add(c)
                    End If
                Next

                ' check for internal cards
                Dim internal_cards As IEnumerable(Of String) = Directory.EnumerateFiles(Global_Utils.FixPath(gExePath & "\html\Dashboards\Cards\Internal"), "*.html")
                For Each filename As String In internal_cards
                    Dim c As cards_list_item = read_single_card_file(filename)

                    If c.name <> "" And c.description <> "" Then
                        customCardsList.Add(c)
                    End If
                Next

                If customCardsList.Count > 0 Then
                    customCardsList = customCardsList.OrderBy(Function(x) x.name).ToList()
                End If

            Catch ex As Exception
                Global_Utils.WriteMon(ELogType.Warning, "HomeSeer", "Unable to load custom cards: " & ex.Message)
                Return customCardsList
            End Try
            Return customCardsList
        End Function

        ''' <summary>
        ''' A zero width or height means keep the current value, so (0, 4, id) updates only Height.
        ''' Nothing is saved when the widget is not found, and errors are swallowed.
        ''' </summary>
        Public Shared Sub save_widget_width_height(new_width As Integer, new_height As Integer, widget_id As String)
            Try
                Dim dashboards As ZenmeTo.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(
                    Global_Utils.GetUserID(user))
                Dim w As ObbeRio.Model.Dashboards.Widgets.Widget = dashboards.WidgetById(widget_id)
                If w IsNot Nothing Then
                    If new_width <> 0 Then
                        w.Width = new_width
                    End If

                    If new_height <> 0 Then
                        w.Height = new_height
                    End If

                    dashboards.SaveWidget(w)
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Any failure, including an unknown widget id, returns "".
        ''' </summary>
        Public Shared Function get_saved_value(name As String, widget_id As String) As String
            Try
                Dim dashboards As ZenmeTo.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(
                    Global_Utils.GetUserID(user))
                Dim w As ObbeRio.Model.Dashboards.Widgets.Widget = dashboards.WidgetById(widget_id)
                Return w.GetSavedValue(name)
            Catch ex As Exception
            End Try
            Return ""
        End Function

        Public Shared Sub remove_all_saved_values(widget_id As String)
            Try
                Dim dashboards As ZenmeTo.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(
                    Global_Utils.GetUserID(user))
                Dim w As ObbeRio.Model.Dashboards.Widgets.Widget = dashboards.WidgetById(widget_id)
                w.ClearSavedValues()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Errors return a new empty dictionary, so callers can iterate the result without a null
        ''' check.
        ''' </summary>
        Public Shared Function get_saved_values(widget_id As String) As Dictionary(Of String, String)
            Try
                Dim dashboards As ZenmeTo.DashboardManager.UserDashboards = gDashboardManager.GetUserDashboards(
                    Global_Utils.GetUserID(user))
                Dim w As ObbeRio.Model.Dashboards.Widgets.Widget = dashboards.WidgetById(widget_id)
                Return w.GetSavedValues()
            Catch ex As Exception
            End Try
            Return New Dictionary(Of String, String)
        End Function

#End Region

#Region "Active Events"
        Public Class event_name_item
            Public name As String = ""
            Public group_name As String = ""
            Public eventref As Integer
        End Class

        Private Class event_cache_item
            Public device As Integer
            Public groupid As Integer
            Public is_global As Boolean
        End Class


#End Region

#Region "Device Features"

        ''' <summary>
        ''' Reads the device from DeviceListSync under the key "K" plus ref. It returns True if any
        ''' control marked On has a ControlValue equal to the device's current value; an On control
        ''' at 100 with the device at 100 gives True. A missing device or any other error gives
        ''' False.
        ''' </summary>
        Public Shared Function is_on(ref As String) As Boolean
            ' only supports single on or single off. this should be the case for a device...
            Try
                Dim d As Scheduler.Classes.DeviceClass = DeviceListSync("K" & ref)
                Dim pcl As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(d, True)
                For Each c As CAPI.CAPIControl In pcl
                    If c.ControlUse = ePairControlUse._On Then
                        If c.ControlValue = d.HSdevValue Then
                            Return True
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Same test as is_on, but for controls marked Off. A device whose value matches neither
        ''' control makes both is_on and is_off return False.
        ''' </summary>
        Public Shared Function is_off(ref As String) As Boolean
            ' only supports single on or single off. this should be the case for a device...
            Try
                Dim d As Scheduler.Classes.DeviceClass = DeviceListSync("K" & ref)
                Dim pcl As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(d, True)
                For Each c As CAPI.CAPIControl In pcl
                    If c.ControlUse = ePairControlUse._Off Then
                        If c.ControlValue = d.HSdevValue Then
                            Return True
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Generalises is_on and is_off to any control use, passed as its integer value. Returns
        ''' True as soon as one control of that use matches the device value.
        ''' </summary>
        Public Shared Function value_matches_controluse(ref As String, controluse As Integer) As Boolean
            Try
                Dim d As Scheduler.Classes.DeviceClass = DeviceListSync("K" & ref)
                Dim pcl As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(d, True)
                For Each c As CAPI.CAPIControl In pcl
                    If c.ControlUse = controluse Then
                        If c.ControlValue = d.HSdevValue Then
                            Return True
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
            Return False
        End Function

#End Region

#Region "Plugin and System file functions"

        ''' <summary>
        ''' Downloads JSON from url and deserialises it to a generic object, reusing a cached result
        ''' per url for cache_time_ms. The lookup, download and insert all run under
        ''' download_cache_lock, so concurrent callers are serialised, and .Result blocks until the
        ''' download completes. Any failure returns Nothing and caches nothing.
        ''' </summary>
        Public Shared Function web_download_json_to_object(url As String, useragent As String, cache_time_ms As Integer) _
            As Object
            Try
                SyncLock download_cache_lock
                    If download_cache.ContainsKey(url) Then
                        Dim cache_item As download_cache_entry = download_cache(url)
                        If cache_item IsNot Nothing Then
                            ' Expiry example: with a lifetime of 5000 ms, an entry stored at t=0
                            ' is returned at t=3 s. At t=6 s it is removed and the url is
                            ' downloaded again.
                            If cache_item.entry_time.AddMilliseconds(cache_item.lifetime_ms) < Date.Now Then
                                download_cache.Remove(url)
                            Else
                                Return cache_item.item
                            End If
                        End If
                    End If

                    Dim s As String = WebUtils.DownloadJsonAsync(url, useragent).Result

                    ' convert the string to an object
                    Dim jObj As Object = JsonConvert.DeserializeObject(Of Object)(s)

                    ' cache the object
                    If cache_time_ms > 0 Then
                        ' The key can still be present here when the stored entry was Nothing,
                        ' because that case skips both the removal and the return above.
                        If download_cache.ContainsKey(url) Then
                            'expired
                            download_cache.Remove(url)
                        End If
                        ' Reached only when cache_time_ms is positive. A value of zero or less
                        ' skips caching, so every such call downloads.
                        Dim cache_item As New download_cache_entry
                        cache_item.entry_time = Date.Now
                        cache_item.item = jObj
                        cache_item.lifetime_ms = cache_time_ms
                        download_cache.Add(url, cache_item)
                    End If
                    Return jObj
                End SyncLock
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

#End Region

#Region "System Functions"
        ''' <summary>
        ''' Passes the script text to hsiface.RunScript and returns its result. On an exception, the
        ''' message and the full script text are logged as an error and Nothing is returned.
        ''' </summary>
        Public Shared Function run_script(script As String) As Object
            Try
                Return hsiface.RunScript(script, True, False)
            Catch ex As Exception
                Global_Utils.WriteMon(ELogType.Error, "HomeSeer", "Error running script from web page: " & ex.Message & " Script: " & script)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns a fixed message whatever cmd holds.
        ''' </summary>
        Public Shared Function linux_command(cmd As String) As String
            Return "Not running on Linux"
        End Function

        ''' <summary>
        ''' Returns the current culture's name, such as "en-US" or "de-DE". "en-US" is used only if
        ''' reading it throws.
        ''' </summary>
        Public Shared Function system_locale() As String
            Try
                Return CultureInfo.CurrentCulture.Name
            Catch ex As Exception
            End Try
            Return "en-US"
        End Function

#End Region

        Partial Public Class SessionItem
            Public Devices As List(Of Global_UtilsVALBEDEX.device)
            Public Property BulkEditEnabled As Boolean ' whether the bulk device edit function it enabled for this user
            Public Property device_view_format As DeviceViewFormatValues
            Public TotalDevicesFeatures As Integer
            Public DevicesBuilding As Boolean
        End Class
    End Class
End Module
End Namespace
