' Builds the data behind the web UI's menus, device page tabs and speaker list, and answers simple
' system questions such as whether terminal tools were authorized recently or a marker file
' exists. plugin_menu_items is the main path: it groups every registered plug-in link from
' Web_Server.gRegLinks by lower-cased plug-in name in a SortedList, merges in one "Config" entry
' per plug-in from gRegConfLinks, then flattens each group into a top-level menu item with its
' sub-items. device_tabs builds the device or feature page tab list from fixed tabs, a conditional
' History tab and tabs offered by plug-ins. State shared with other code includes last_authorized,
' gIsHomeTroller and the plug-in registries in PluginUtil and gHSPI.
Imports System.Data.SQLite
Imports Newtonsoft.Json
Imports HomeSeerAPI
Imports Scheduler
Imports System.Net.Http
Imports System.Security.Cryptography
Imports HomeSeer.ExternalAPI.Web
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.Jui.Views
Imports HomeSeer.Jui.Types
Imports Scriban

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX
    Partial Public Class functions

        Public Shared Function controlsall(ref As String) As String

            Try


                ' The control list is fetched only to check that the device has at least one
                ' control; the markup itself comes from BuildControls. A non-numeric ref makes
                ' CInt throw, which ends in the empty-string return below.
                Dim devices As List(Of HomeSeerAPI.CAPI.CAPIControl) = CAPIGetAllControls(CInt(ref), True)
                If Not devices Is Nothing And devices.Count > 0 Then
                    Return BuildControls(ref, 0, True, False, -1, False)
                End If

            Catch ex As Exception

            End Try
            ' Reached when the device has no controls or any step throws, so callers get "" rather
            ' than an error.
            Return ""
        End Function

        Public Shared Function run_linux_command(cmd As String) As String

        End Function


        Public Shared Function linux_tools_authorized() As Boolean

            Try

                ' Authorization lasts ten minutes from last_authorized: if it was set at time T,
                ' this returns True for any moment before T plus 10 minutes and False from then
                ' on.
                If last_authorized.AddMinutes(10) > Date.Now Then
                    Return True
                End If

            Catch ex As Exception

            End Try


            Return False


        End Function

        Public Shared Function create_linux_terminal_token(user As String, linuxUser As String, linuxPassword As String) As String

            Return ""

        End Function

        Public Shared Function consume_linux_terminal_token(token As String, user As String, ByRef linuxUser As String, ByRef linuxPassword As String) As Boolean

            Return False

        End Function

        Public Shared Sub cleanup_linux_terminal_tokens()

        End Sub

        Public Shared Function linux_menu_items() As List(Of menu_item)
            Dim l As New List(Of menu_item)

            Try


                ' The list holds just one entry, the restart link; the Try only guards the list
                ' building.
                l.Add(New menu_item("/system.html?action=restart_system", "Restart System..."))

            Catch ex As Exception

            End Try
            Return l
        End Function

        Public Shared Function linux_pw_was_changed() As Boolean

            Try
                ' Only the presence of this marker file counts, not its contents. An IO error
                ' while checking is treated the same as the file being absent.
                If IO.File.Exists("/home/homeseer/system_password_changed") Then
                    Return True
                End If
            Catch ex As Exception

            End Try

            Return False
        End Function

        Public Shared Function is_linux_zee() As Boolean
            Return False
        End Function

        Public Shared Function is_hometroller() As Boolean
            ' Reads the global flag gIsHomeTroller directly, so the answer follows whatever set
            ' that flag.
            Return gIsHomeTroller
        End Function

        Public Shared Sub load_linux_network_settings()

        End Sub

        Public Shared Function is_wifi_installed() As Boolean
            Return False
        End Function


        Public Shared Function using_network_manager() As Boolean

        End Function

        Public Shared Function list_wifi_networks() As List(Of String)
            Return New List(Of String)
        End Function

        ''' <summary>
        ''' Has two modes. With list_only set, it returns at most one top item, for the plug-in
        ''' whose name matches plug_name ignoring case. Otherwise it returns one top item per
        ''' plug-in, ordered by the lower-cased plug-in name. An exception is logged and the items
        ''' built so far are returned.
        ''' </summary>
        Public Shared Function plugin_menu_items(Optional ByVal list_only As Boolean = False, Optional plug_name As String = "") As List(Of plug_menu_top_item)

            Dim l As New List(Of plug_menu_top_item)

            Try

                Dim plugin_name As String = ""
                Dim menu_text As String = ""
                Dim link As String = ""
                Dim plug_id As String = ""
                Dim subMenuList As List(Of plug_menu_info) = Nothing
                Dim submenu_item As plug_menu_info
                ' Keys are the trimmed, lower-cased plug-in names and values are List(Of
                ' plug_menu_info). The sorted keys give the alphabetical menu order, and the
                ' grouping lets several links from one plug-in share one menu.
                Dim sorted_plugs As New SortedList


                ' With no registered links and no config links, nothing below runs and the empty
                ' list is returned.
                If (Web_Server.gRegLinks.Count > 0 Or (Not gRegConfLinks Is Nothing AndAlso gRegConfLinks.Count > 0)) Then

                    For x As Integer = 0 To Web_Server.gRegLinks.Count - 1

                        Try

                            If Web_Server.gRegLinks(x) Is Nothing Then Continue For

                            Try

                                plugin_name = Web_Server.gRegLinks(x).wpdObj.plugInName.Trim 'instanced name!

                            Catch ex As Exception
                                plugin_name = ""
                            End Try

                            ' Entries whose plug-in name cannot be read, or is blank, are left out
                            ' of the menu.
                            If String.IsNullOrEmpty(plugin_name) Then Continue For

                            If String.IsNullOrEmpty(plugin_name.Trim) Then Continue For

                            Try
                                ' When the plug-in reports no ID, the instanced name is used as
                                ' the ID, so a menu item never gets an empty id from this path.
                                plug_id = Web_Server.gRegLinks(x).wpdObj.PluginID
                                If plug_id = "" Then
                                    plug_id = plugin_name
                                End If
                            Catch ex As Exception

                            End Try

                            Try
                                menu_text = Web_Server.gRegLinks(x).wpdObj.linktext
                            Catch ex As Exception
                                menu_text = "(No Link Text for " & Web_Server.gRegLinks(x).wpdObj.plugInName & ")"
                            End Try

                            Try
                                link = Web_Server.gRegLinks(x).wpdObj.link
                            Catch ex As Exception
                                link = ""
                            End Try

                            ' Blank link text skips the entry without a log message, but a missing
                            ' link is logged as a warning before skipping. A whitespace-only link
                            ' is skipped silently.
                            If String.IsNullOrEmpty(menu_text) Then Continue For
                            If String.IsNullOrEmpty(menu_text.Trim) Then Continue For
                            If String.IsNullOrEmpty(link) Then
                                WriteMon("WARNING", "Plug-in: " & plugin_name & " provided no link for registered link name: " & menu_text, "", 0, "HomeSeer", 0, True, 0, 0)
                                Continue For

                            End If
                            If String.IsNullOrEmpty(link.Trim) Then Continue For

                            ' Relative links get a leading slash so they resolve from the site
                            ' root. For example "MyPlug/page.html" becomes "/MyPlug/page.html".
                            ' Links starting with "/", "\", "http:" or "https:" are left
                            ' unchanged. The config duplicate check below relies on this prefix.
                            If Not Left(link.Trim, 1) = "\" And Not Left(link.Trim, 1) = "/" And Not Left(link.Trim.ToLower, 5) = "http:" And Not Left(link.Trim.ToLower, 6) = "https:" Then
                                link = "/" & link
                            End If

                            ' Instanced plug-ins get their instance appended as a query argument.
                            ' For example "/page.html" with instance "2" becomes
                            ' "/page.html?instance=2".
                            If Web_Server.gRegLinks(x).wpdObj.plugInInstance.Trim <> "" Then
                                link &= "?instance=" & Web_Server.gRegLinks(x).wpdObj.plugInInstance.Trim
                            End If


                            submenu_item = New plug_menu_info
                            submenu_item.sLink = link
                            submenu_item.sPlug = plugin_name
                            submenu_item.sText = menu_text
                            submenu_item.id = plug_id

                            Try
                                subMenuList = Nothing
                                ' Looking up an existing list lets every link from the same
                                ' plug-in land in one group, whatever order gRegLinks holds them
                                ' in.
                                If sorted_plugs.ContainsKey(plugin_name.Trim.ToLower) Then
                                    subMenuList = sorted_plugs.Item(plugin_name.Trim.ToLower)
                                End If
                            Catch ex As Exception
                                subMenuList = Nothing
                            End Try

                            If subMenuList Is Nothing Then
                                subMenuList = New List(Of plug_menu_info)
                            End If

                            Try
                                ' Entries with JUIPageType 0 go to the front of the group and all
                                ' others are appended. If the property cannot be read, the entry
                                ' is appended.
                                If Web_Server.gRegLinks(x).wpdObj.JUIPageType = 0 Then
                                    subMenuList.Insert(0, submenu_item)
                                Else
                                    subMenuList.Add(submenu_item)
                                End If
                            Catch ex As Exception
                                subMenuList.Add(submenu_item)
                            End Try

                            Try
                                ' The list is stored only the first time. Later links change the
                                ' same list object already held by sorted_plugs, so it does not
                                ' need to be added again.
                                If Not sorted_plugs.Contains(plugin_name.Trim.ToLower) Then
                                    sorted_plugs.Add(plugin_name.Trim.ToLower, subMenuList)
                                End If
                            Catch ex As Exception

                            End Try


                        Catch ex As Exception
                            fDEBUG_SERVER("Exception in PlugIn_Menu: " & ex.Message)
                        End Try

                    Next x

                    ' Config links are merged after all regular links, so the duplicate check can
                    ' see every regular link for the same plug-in.
                    If Not gRegConfLinks Is Nothing AndAlso gRegConfLinks.Count > 0 Then

                        Dim j As String = ""

                        Dim objEnumerator As IDictionaryEnumerator = gRegConfLinks.GetEnumerator()
                        Dim objDictionaryEntry As DictionaryEntry
                        Dim objNode As Web_Server.RegLinks
                        Do While objEnumerator.MoveNext()
                            objDictionaryEntry = objEnumerator.Current
                            objNode = objDictionaryEntry.Value
                            If objNode Is Nothing Then Continue Do ' no main link

                            submenu_item = New plug_menu_info

                            Try
                                submenu_item.sLink = objNode.wpdObj.link
                                submenu_item.sPlug = objNode.wpdObj.plugInName
                                ' Every config entry gets the fixed text "Config", whatever text
                                ' the plug-in registered.
                                submenu_item.sText = "Config"

                            Catch ex As Exception
                                ' If reading the link or plug-in name throws, this config entry is
                                ' dropped.
                                Continue Do 'must have these 3 from registration

                            End Try


                            Try
                                subMenuList = Nothing
                                If sorted_plugs.ContainsKey(submenu_item.sPlug.Trim.ToLower) Then
                                    subMenuList = sorted_plugs.Item(submenu_item.sPlug.Trim.ToLower)
                                End If
                            Catch ex As Exception
                                subMenuList = Nothing
                            End Try

                            If subMenuList Is Nothing Then
                                subMenuList = New List(Of plug_menu_info)
                            End If

                            'check to see if a config link is already there
                            Dim config_found As Boolean = False
                            For Each items In subMenuList
                                If items Is Nothing Then Continue For
                                ' The comparison also tries the config link with a "/" prefix
                                ' because regular links were normalized that way above. For
                                ' example config link "MyPlug/config" matches an existing
                                ' "/MyPlug/config", and no second Config item is added.
                                If items.sLink = submenu_item.sLink OrElse items.sLink = ("/" & submenu_item.sLink) Then
                                    config_found = True
                                    Exit For
                                End If
                            Next


                            If config_found = False Then
                                ' A new Config entry goes to the very front, ahead of any
                                ' JUIPageType 0 links inserted earlier.
                                subMenuList.Insert(0, submenu_item)

                                Try
                                    If Not sorted_plugs.Contains(submenu_item.sPlug.Trim.ToLower) Then
                                        sorted_plugs.Add(submenu_item.sPlug.Trim.ToLower, subMenuList)
                                    End If
                                Catch ex As Exception

                                End Try
                            End If


                        Loop


                        If j <> "" Then

                        End If


                    End If

                    ' In list mode the first entry of each group supplies the plug-in name that is
                    ' compared with plug_name.
                    If list_only Then
                        For ii As Integer = 0 To sorted_plugs.Count - 1

                            subMenuList = sorted_plugs.GetByIndex(ii)

                            If subMenuList Is Nothing Then Continue For

                            If subMenuList.Count < 1 Then Continue For

                            submenu_item = subMenuList(0)
                            plugin_name = submenu_item.sPlug


                            If String.IsNullOrEmpty(plugin_name.Trim) Then Continue For

                            ' The comparison ignores case. With the default empty plug_name, only
                            ' an entry with an empty plug-in name would match, and those were
                            ' skipped just above.
                            If Not submenu_item.sPlug.ToLower = plug_name.ToLower Then Continue For

                            Dim m As New plug_menu_top_item()
                            Dim submenu_settings As plug_menu_sub_item = Nothing

                            m.sub_menu_text = plugin_name
                            ' The menu id starts as the plug-in name and is replaced by the first
                            ' entry that has a non-empty id. This differs from the full-menu
                            ' branch, which always uses the name.
                            m.sub_menu_id = plugin_name
                            For Each idItem As plug_menu_info In subMenuList
                                If Not idItem Is Nothing AndAlso Not String.IsNullOrEmpty(idItem.id) Then
                                    m.sub_menu_id = idItem.id
                                    Exit For
                                End If
                            Next

                            ' Entries keep their group order, so Config and JUIPageType 0 links
                            ' come first. Any entry whose text is "settings", ignoring case, is
                            ' held back in submenu_settings.
                            For Each smi As plug_menu_info In subMenuList
                                If smi Is Nothing Then Continue For

                                Dim msi As New plug_menu_sub_item()
                                msi.link = smi.sLink
                                msi.text = smi.sText



                                If smi.sText.ToLower = "settings" Then
                                    'always put the settings link at the end
                                    submenu_settings = msi
                                    Continue For
                                Else
                                    m.sub_menu_items.Add(msi)
                                End If

                            Next

                            If Not submenu_settings Is Nothing Then
                                m.sub_menu_items.Add(submenu_settings)
                            End If

                            l.Add(m)


                            ' Only one plug-in can match, so the loop stops at the first match and
                            ' the result has at most one item.
                            Exit For

                        Next

                    Else

                        ' Full-menu mode: every non-empty group becomes a top item, in the
                        ' SortedList's key order.
                        For ii As Integer = 0 To sorted_plugs.Count - 1

                            subMenuList = sorted_plugs.GetByIndex(ii)

                            If subMenuList Is Nothing Then Continue For

                            If subMenuList.Count < 1 Then Continue For

                            submenu_item = subMenuList(0)

                            Try
                                plugin_name = submenu_item.sPlug
                            Catch

                            End Try


                            ' Uses IsNullOrWhiteSpace, so a name made only of spaces also skips
                            ' the group.
                            If String.IsNullOrWhiteSpace(plugin_name) Then Continue For

                            Dim m As New plug_menu_top_item()
                            Dim submenu_settings As plug_menu_sub_item = Nothing

                            m.sub_menu_text = plugin_name
                            ' In this mode the id is always the plug-in name and is never taken
                            ' from the entries' id values.
                            m.sub_menu_id = plugin_name


                            For Each smi As plug_menu_info In subMenuList
                                If smi Is Nothing Then Continue For

                                Dim msi As New plug_menu_sub_item()
                                msi.link = smi.sLink
                                msi.text = smi.sText


                                If smi.sText.ToLower = "settings" Then
                                    'always put the settings link at the end
                                    submenu_settings = msi
                                    Continue For
                                Else
                                    m.sub_menu_items.Add(msi)
                                End If

                            Next


                            If Not submenu_settings Is Nothing Then
                                m.sub_menu_items.Add(submenu_settings)
                            End If

                            l.Add(m)

                        Next

                    End If


                    Return l

                End If

            Catch ex As Exception
                ' Any failure while building the groups ends here, and the items built so far are
                ' still returned.
                WriteMon(ELogType.[Error], "HomeSeer", "Building plugin menus: " & ex.Message)
            End Try

            Return l

        End Function

        ''' <summary>
        ''' Tabs come out in a fixed order: Settings (device pages only), Features or Feature,
        ''' Events, Status/Graphics, then History if it applies, then the owning plug-in's tab, then
        ''' tabs from other plug-ins that configure all devices. A non-empty featureref switches the
        ''' page into feature mode.
        ''' </summary>
        Public Shared Function device_tabs(ByVal ref As String, Optional newdev As Boolean = False, Optional featureref As String = "") As List(Of tabitem)

            Dim l As New List(Of tabitem)

            Try

                'tab has two paramenters, tab heading and tab name

                Dim t As New tabitem

                ' An empty featureref means the page is for the device itself, which is the only
                ' case that gets a Settings tab.
                If featureref = "" Then
                    'settings page not displayed for features
                    t.name = "Settings"
                    t.id = "settings"

                    l.Add(t)
                End If

                t = New tabitem
                t.id = "features"
                If featureref <> "" Then
                    t.name = "Feature"
                Else
                    t.name = "Features"
                End If


                l.Add(t)

                t = New tabitem
                t.name = "Events"
                t.id = "events"
                l.Add(t)

                t = New tabitem
                t.name = "Status/Graphics"
                t.id = "status"
                l.Add(t)

                'Add History tab if it has recorded history
                Dim device As Scheduler.Classes.DeviceClass
                ' On a feature page, history support is checked on the feature rather than on its
                ' parent device.
                If featureref <> "" Then
                    device = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(featureref))
                Else
                    device = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(ref))
                End If
                ' History needs two conditions: recording must not be Disabled for the device, and
                ' DeviceHistoryRecorder must support it.
                If Not device Is Nothing AndAlso Not device.HistoryMode = Scheduler.Classes.eDeviceHistoryMode.Disabled Then
                    If DeviceHistoryRecorder.Supports(device) Then
                        t = New tabitem
                        t.name = "History"
                        t.id = "history"
                        l.Add(t)
                    End If
                End If

                ' The owning plug-in is identified by the device's HSInterface value, which is
                ' empty when no device was found.
                Dim devPlugin As String = If(device Is Nothing, "", device.HSInterface)


                If Not device Is Nothing Then

                    Dim pi As ModernPluginHolder
                    Try
                        ' The owner is looked up first as a modern plug-in. If that lookup fails
                        ' or returns nothing, the legacy loop below is used instead.
                        pi = gHSPI.GetV2PluginByID(devPlugin)
                    Catch ex As Exception
                        pi = Nothing
                    End Try

                    If Not pi Is Nothing Then
                        ' The owner's tab appears if it has a config page for the device, or, on a
                        ' feature page, if it supports feature config and has a page for that
                        ' feature ref.
                        If (pi.SupportsConfigDevice AndAlso pi.HasJuiDeviceConfigPage(CInt(ref))) Or (Not featureref = "" AndAlso pi.PluginInterface.SupportsConfigFeature AndAlso pi.HasJuiDeviceConfigPage(CInt(featureref))) Then
                            t = New tabitem
                            t.name = pi.Name
                            t.id = pi.PluginId
                            t.selected = False.ToString.ToLower
                            t.is_plugin_tab = True
                            l.Add(t)
                        End If
                    Else

                        ' Legacy path: each loaded plug-in is asked for device config output, and
                        ' any non-empty result earns a tab. Its id is the name with spaces
                        ' replaced by underscores, so "Z Wave" becomes "Z_Wave".
                        For i = 0 To PluginUtil.IOobjs.Count - 1
                            Dim p As AbstractPluginHolder = PluginUtil.IOobjs.Values(i)
                            If Not p Is Nothing Then
                                If Not gHSPI.GetPlugConfigDevice(p.PluginName, p.InstanceName, device, state.UserName, state.UserRights, newdev) = "" Then
                                    t = New tabitem
                                    t.name = p.Name
                                    t.id = p.Name.Replace(" ", "_")
                                    t.is_plugin_tab = True
                                    t.is_hs3_plugin_tab = True
                                    l.Add(t)

                                End If
                            End If
                        Next

                    End If

                End If


                ' Plug-ins other than the owner can add a tab when they configure all devices and
                ' have a page for this device's ref. This check uses ref even on feature pages.
                For i = 0 To PluginUtil.IOobjs.Count - 1
                    Dim p As AbstractPluginHolder = PluginUtil.IOobjs.Values(i)
                    Try
                        If Not p Is Nothing Then
                            If Not p.PluginId = "" Then
                                If Not p.PluginId = devPlugin Then
                                    If p.SupportsConfigDeviceAll Then
                                        If p.HasJuiDeviceConfigPage(CInt(ref)) Then
                                            t = New tabitem
                                            t.name = p.Name
                                            t.id = p.PluginId
                                            t.selected = False.ToString.ToLower
                                            t.is_plugin_tab = True
                                            l.Add(t)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' A failure for one plug-in is written to the console, and the loop moves
                        ' on to the next plug-in.
                        Console.WriteLine("Error creaating tab for plugin: " & ex.Message)
                    End Try
                Next

            Catch ex As Exception

                ' Any outer failure, such as a non-numeric ref, stops tab building, and the tabs
                ' collected so far are returned.
                Dim s1 As String = ex.Message

            End Try

            Return l
        End Function

        Public Shared Function speaker_client_list() As List(Of String)

            Dim l As New List(Of String)

            Try

                Dim gR As HomeSeerAPI.RemoteHost

                ' Walks the whole RemoteHostsList array and keeps only hosts marked valid. Each
                ' one is listed as "hostname:instance", so host "kitchen" with instance "1"
                ' becomes "kitchen:1".
                For i As Integer = 0 To UBound(clsREMSpeech.RemoteHostsList)
                    gR = clsREMSpeech.RemoteHostsList(i)
                    If gR.valid Then
                        l.Add(gR.hostname & ":" & gR.instance)
                    End If
                Next

            Catch ex As Exception

            End Try

            ' If the array cannot be read, the exception is swallowed and the hosts collected so
            ' far are returned.
            Return l

        End Function

    End Class

End Module
End Namespace
