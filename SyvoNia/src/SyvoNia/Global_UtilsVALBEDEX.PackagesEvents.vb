' Supplies shared helper functions for the web pages: a searchable, sorted list of updater
' packages and lookups on the Scheduler's events, event groups, triggers, actions and devices.
' updater_get_packages merges modern updater packages with legacy updater lines, converts each
' legacy line into a clsUpdaterItem, filters both kinds through CheckPluginFilterMatch using the
' shared selected_plugin_search text, and sorts by name. plugin_details and
' installed_plugin_details find one package from the selected_plugin_id and
' selected_plugin_version properties, so callers set those first. event_group_configured fills
' EventConfiguredCache, which event_configured_cache later reads. Almost every function catches
' its own exceptions and returns a neutral default instead of throwing.
Imports HomeSeerAPI
Imports Scheduler
Imports System.Text.RegularExpressions

Namespace SyvoNia
Partial Module Global_UtilsVALBEDEX
    Partial Public Class functions

        ''' <summary>
        ''' Decides whether a package passes the current search. HomeSeer-internal packages pass
        ''' only when one comma-separated entry of the search equals "homeseer internal", ignoring
        ''' case and without trimming. Any other package passes an empty search. Otherwise every
        ''' space-separated word must appear, ignoring case, in its name, short description, author
        ''' or a tag, so "zwave lock" needs both words. An exception leaves whatever value the
        ''' function name holds at that moment.
        ''' </summary>
        Private Shared Function CheckPluginFilterMatch(ByRef ui As UpdaterV2.clsUpdaterItem) As Boolean
            ' Starts as True, so a search made only of spaces matches every package that is not
            ' internal.
            CheckPluginFilterMatch = True
            Try
                If UpdaterV2.IsHomeSeerInternal(ui) Then
                    If selected_plugin_search = "" Then Return False
                    For Each s In selected_plugin_search.Split(",")
                        If s.ToLower = "homeseer internal" Then
                            Return True
                        End If
                    Next
                    Return False
                ElseIf selected_plugin_search = "" Then
                    Return True
                Else
                    For Each s In selected_plugin_search.Split(" ")
                        s = s.Trim
                        If s = "" Then Continue For
                        ' Reset for each word; one of the field checks below must set it back to
                        ' True.
                        CheckPluginFilterMatch = False
                        s = s.ToLower
                        If ui.PackageName.ToLower.Contains(s) Then CheckPluginFilterMatch = True : Continue For
                        If ui.ShortDescription.ToLower.Contains(s) Then CheckPluginFilterMatch = True : Continue For
                        If ui.Author.ToLower.Contains(s) Then CheckPluginFilterMatch = True : Continue For
                        ' For a tag hit, Exit For only leaves the tag loop, and the word then
                        ' counts as found.
                        If ui.Tags IsNot Nothing Then
                            For Each t In ui.Tags
                                If t.ToLower.Contains(s) Then CheckPluginFilterMatch = True : Exit For
                                If ui.ID = "" AndAlso t.ToLower.Contains(s) Then CheckPluginFilterMatch = True : Exit For
                            Next
                        End If
                        ' A word that hit no field ends the search with False.
                        If Not CheckPluginFilterMatch Then Return False
                    Next
                End If
            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' Builds the package list for the updater pages. filter applies the search, and
        ''' mobile_browser with an empty search limits the result to modern packages. Any exception
        ''' discards the work and returns an empty list.
        ''' </summary>
        Public Shared Function updater_get_packages(filter As Boolean, mobile_browser As Boolean) As List(Of UpdaterV2.clsUpdaterItem)
            Try
                Dim lst As List(Of UpdaterV2.clsUpdaterItem) = UpdaterV2.UpdaterPackages.Packages
                Dim ret As New List(Of UpdaterV2.clsUpdaterItem)

                ' filter on status codes
                For Each u As UpdaterV2.clsUpdaterItem In lst
                    Try
                        ' A tag equal to "beta", after trimming and ignoring case, marks the
                        ' package as beta. Errors here are ignored so that one bad tag list cannot
                        ' drop the package.
                        If u.Tags IsNot Nothing AndAlso u.Tags.Count > 0 Then
                            For Each t In u.Tags
                                If t.ToLower.Trim = "beta" Then u.beta = True : Exit For
                            Next
                        End If
                    Catch ex As Exception
                    End Try

                    ' The installed flag is only ever set here, never reset to False.
                    If gHSPI.PluginIsInstalled(u.EXEFile, u) Then u.installed = True

                    ' Only packages whose UC value is 63 or 31 are listed at all, whether or not
                    ' filter is set.
                    If u.UC = 63 Or u.UC = 31 Then
                        If filter Then
                            If Not ret.Contains(u) AndAlso CheckPluginFilterMatch(u) Then ret.Add(u)
                        Else
                            ret.Add(u)
                        End If

                    End If
                Next

                ' Mobile browsers with no search text get the modern packages only, sorted, and
                ' the legacy lines below are never read.
                If selected_plugin_search = "" And filter And mobile_browser Then
                    ' Names that are Nothing sort first; other names use the culture-sensitive
                    ' String.CompareTo.
                    ret.Sort(Function(x, y) If(x.PackageName Is Nothing AndAlso y.PackageName Is Nothing, 0, If(x.PackageName Is Nothing, -1, If(y.PackageName Is Nothing, 1, x.PackageName.CompareTo(y.PackageName)))))
                    Return ret
                End If

                Dim CurrentItem As Scheduler.Web_UI_Util.clsUpdaterLine = Nothing
                For icount As Integer = 0 To (WebUIInterfaces.colUpdaterLines.Count - 1)
                    CurrentItem = WebUIInterfaces.colUpdaterLines.GetByIndex(icount)
                    ' A legacy line is used only if it has a key, a non-empty first field and a
                    ' sub-category header; anything else is skipped.
                    If Not CurrentItem Is Nothing AndAlso Not CurrentItem.Invalid AndAlso Not CurrentItem.LineSource Is Nothing AndAlso Not (Global_Utils.StringIsNullOrEmpty(CurrentItem.Key)) AndAlso Not (Global_Utils.StringIsNullOrEmpty(CurrentItem.LineSource(0))) AndAlso Not Global_Utils.StringIsNullOrEmpty(CurrentItem.SubCatHeader) Then

                        ' Also skips lines whose product mask WebUIInterfaces does not accept for
                        ' this product.
                        If (CurrentItem.Invalid Or WebUIInterfaces.ValidForProduct(CurrentItem.ProductMask)) Then
                            Dim hpitem As New UpdaterV2.clsUpdaterItem
                            ' The line key serves as the identity of a legacy item, and the detail
                            ' lookups below match on it.
                            hpitem.hs3ulinekey = CurrentItem.Key
                            Try
                                ' The sub-category header becomes a tag, so the search and the
                                ' "Legacy" check can see it. A header containing "beta" marks the
                                ' item as beta.
                                If Not hpitem.Tags.Contains(CurrentItem.SubCatHeader) Then

                                    hpitem.Tags.Add(CurrentItem.SubCatHeader) ' temp fix for home page of updater misqualification of subcats
                                    If CurrentItem.SubCatHeader.ToLower.Contains("beta") Then hpitem.beta = True
                                End If
                            Catch ex As Exception

                            End Try

                            Try
                                Dim IconFile As String = ""

                                ' Field 13, when present and starting with "http:", is the icon; a
                                ' short line, an empty field or any other value gets the blank
                                ' icon.
                                If (UBound(CurrentItem.LineSource) < 13) Then ' pre v27- no icons have been configured in the updater yet.
                                    IconFile = "http://updates.example/Updates3/icons/blank.gif"
                                Else
                                    If CurrentItem.LineSource(13).Trim.Length > 0 Then
                                        If CurrentItem.LineSource(13).Trim.ToLower.StartsWith("http:") Then
                                            IconFile = CurrentItem.LineSource(13).Trim
                                        Else
                                            IconFile = "http://updates.example/Updates3/icons/blank.gif"
                                        End If
                                    Else
                                        IconFile = "http://updates.example/Updates3/icons/blank.gif"
                                    End If
                                End If

                                hpitem.IconFile = IconFile
                            Catch ex As Exception

                            End Try

                            ' Legacy line fields by position: 0 name, 1 exe, 3 version, 8 zip, 10
                            ' price, 11 author, 14 release notes. A line with fewer than 15 fields
                            ' or a malformed price field is skipped.
                            Try
                                ' Any missing field or parsing error here jumps to the next line
                                ' through Continue For, so partial items are never added.
                                hpitem.PackageName = CurrentItem.LineSource(0)
                                hpitem.Version = CurrentItem.LineSource(3)
                                hpitem.Author = CurrentItem.LineSource(11)
                                hpitem.ReleaseNotesURL = CurrentItem.LineSource(14)
                                hpitem.ZipFile = CurrentItem.LineSource(8)
                                hpitem.EXEFile = CurrentItem.LineSource(1)
                                hpitem.Price = CurrentItem.LineSource(10)
                                ' Field 10 may hold HTML. The store link is the text after "href="
                                ' plus one quote character, up to the next quote. For example, <a
                                ' href='S'>$10.00</a> gives store URL "S" and price "10.00"; text
                                ' with no "$" gives "Free".
                                hpitem.StoreURL = hpitem.Price
                                If hpitem.StoreURL.Contains("href=") Then
                                    hpitem.StoreURL = hpitem.StoreURL.Substring(hpitem.StoreURL.IndexOf("href=") + 6)
                                    Dim q As Integer = hpitem.StoreURL.IndexOfAny(New Char() {"'"c, """"c})
                                    hpitem.StoreURL = If(q >= 0, hpitem.StoreURL.Substring(0, q), "")
                                Else
                                    hpitem.StoreURL = ""
                                End If
                                If hpitem.Price.Contains("$") Then
                                    ' Keeps up to five characters after the first "$". Example: "$12.50
                                    ' each" gives "12.50".
                                    Dim p As Integer = hpitem.Price.IndexOf("$") + 1
                                    ' Math.Min keeps the Substring inside the string when fewer
                                    ' than five characters follow the "$", e.g. "$5" gives "5".
                                    hpitem.Price = hpitem.Price.Substring(p, Math.Min(5, hpitem.Price.Length - p))
                                Else
                                    hpitem.Price = "Free"
                                End If
                            Catch ex As Exception
                                Continue For
                            End Try


                            If gHSPI.PluginIsInstalled(hpitem.EXEFile, hpitem) Then hpitem.installed = True

                            Try
                                ' A non-empty field 16 overrides the store URL. On shorter lines
                                ' the index error is caught and the value from field 10 stays.
                                If CurrentItem.LineSource(16).Trim <> "" Then hpitem.StoreURL = CurrentItem.LineSource(16).Trim

                            Catch ex As Exception
                            End Try

                            If filter Then
                                ' With an empty search, legacy lines are hidden on mobile and when
                                ' tagged "Legacy". Otherwise they must pass the same search as the
                                ' modern packages.
                                If Not (selected_plugin_search = "" And (mobile_browser Or hpitem.Tags.Contains("Legacy"))) AndAlso CheckPluginFilterMatch(hpitem) Then
                                    ret.Add(hpitem)
                                End If
                            Else
                                ret.Add(hpitem)
                            End If

                        End If
                    End If
                Next icount

                ' Sorted by the same rule as the mobile case, so both kinds of package are mixed
                ' in one name order.
                ret.Sort(Function(x, y) If(x.PackageName Is Nothing AndAlso y.PackageName Is Nothing, 0, If(x.PackageName Is Nothing, -1, If(y.PackageName Is Nothing, 1, x.PackageName.CompareTo(y.PackageName)))))
                Return ret
            Catch ex As Exception
            End Try
            Return New List(Of UpdaterV2.clsUpdaterItem)
        End Function

        ''' <summary>
        ''' Identifier of the package the detail pages show; plugin_details and
        ''' installed_plugin_details compare against it.
        ''' </summary>
        Public Shared Property selected_plugin_id As String
            Get
                Return _selected_plugin_id
            End Get
            Set(value As String)
                _selected_plugin_id = value
            End Set
        End Property
        ''' <summary>
        ''' Version of the selected package; plugin_details needs both this and the identifier to
        ''' match.
        ''' </summary>
        Public Shared Property selected_plugin_version As String
            Get
                Return _selected_plugin_version
            End Get
            Set(value As String)
                _selected_plugin_version = value
            End Set
        End Property
        Public Shared Property selected_plugin_beta As String
            Get
                Return _selected_plugin_beta
            End Get
            Set(value As String)
                _selected_plugin_beta = value
            End Set
        End Property


        ''' <summary>
        ''' Returns the first installed plugin whose id equals selected_plugin_id. Entries without
        ''' an id are matched on their legacy line key instead. Returns Nothing when nothing matches
        ''' or on error.
        ''' </summary>
        Public Shared Function installed_plugin_details() As plug_item
            Try


                Dim lst As List(Of plug_item) = plugins_installed()
                For Each pl In lst
                    If Not Global_Utils.StringIsNullOrEmpty(pl.id) Then
                        If pl.id <> selected_plugin_id Then Continue For
                        Return pl
                    Else
                        If pl.hs3ulinekey = selected_plugin_id Then Return pl
                    End If
                Next
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Finds the selected package in the unfiltered list, so the current search text cannot
        ''' hide it. The identifier and the version must both match, with legacy lines matched on
        ''' their line key. Returns Nothing otherwise.
        ''' </summary>
        Public Shared Function plugin_details() As UpdaterV2.clsUpdaterItem
            Try


                Dim lst As List(Of UpdaterV2.clsUpdaterItem) = updater_get_packages(False, False)
                For Each pl In lst
                    If Not Global_Utils.StringIsNullOrEmpty(pl.ID) Then
                        If Not (pl.ID = selected_plugin_id And pl.Version = selected_plugin_version) Then Continue For
                        Return pl
                    Else
                        If pl.hs3ulinekey = selected_plugin_id And pl.Version = selected_plugin_version Then Return pl
                    End If
                Next
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Number of trigger groups in an event. A missing event or any error is caught, and the
        ''' function then returns Integer's default value, 0.
        ''' </summary>
        Public Shared Function ev_trig_group_count(ref As Integer) As Integer
            Try
                Return Scheduler.Global_Vars2.EventManager.GetEvent(ref).Triggers.GroupCount()
            Catch ex As Exception
            End Try
        End Function
        ''' <summary>
        ''' Counts the conditional action groups of the event, not the individual actions.
        ''' </summary>
        Public Shared Function ev_act_group_count(ref As Integer) As Integer
            Try
                Return Scheduler.Global_Vars2.EventManager.GetEvent(ref).ConditionalActions.Count
            Catch ex As Exception
            End Try
            Return 0
        End Function
        ''' <summary>
        ''' Counts the groups of global conditions on an event group; returns 0 for an unknown group
        ''' or on error.
        ''' </summary>
        Public Shared Function group_conditions_group_count(ref As Integer) As Integer
            Try
                Dim e As Classes.EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref)
                If Not e Is Nothing Then
                    Return e.GlobalConditions.GroupCount()
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Function


        ''' <summary>
        ''' Counts the global conditions of an event group that belong to group groupid; returns 0
        ''' when the group is unknown.
        ''' </summary>
        Public Shared Function group_conditions_trigs_in_group(ref As Integer, groupid As Integer) As Integer
            Try
                Dim e As Classes.EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref)
                If Not e Is Nothing Then
                    Return e.GlobalConditions.CountInGroup(groupid)
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Function
        ''' <summary>
        ''' Counts the triggers an event has in one trigger group, returning 0 on error, as in
        ''' ev_trig_group_count.
        ''' </summary>
        Public Shared Function ev_trigs_in_group(ref As Integer, groupid As Integer) As Integer
            Try
                Return Scheduler.Global_Vars2.EventManager.GetEvent(ref).Triggers.CountInGroup(groupid)
            Catch ex As Exception
            End Try
        End Function


        ''' <summary>
        ''' True when the addressed trigger refers to device dvref, either directly or through a
        ''' device in dvref's HSAssociatedDevices list. A failed lookup or a trigger that cannot be
        ''' assigned as a device-value trigger ends in False.
        ''' </summary>
        Public Shared Function trigger_device_ref(dvref As Integer, ref As Integer, index As Integer, groupid As Integer, grpcond As Boolean, actcond As Boolean) As Boolean
            Try
                Dim trig As Classes.EvTrig_DEVICE_VALUE = Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
                If trig.ev_trig_dvRef = dvref Then Return True
                Dim dv As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(dvref)
                If Not dv.HSAssociatedDevices Is Nothing AndAlso dv.HSAssociatedDevices.Count > 0 AndAlso dv.HSAssociatedDevices.Contains(trig.ev_trig_dvRef) Then
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function
        ''' <summary>
        ''' Returns one evgroupitem per event group, holding its name, its Ref as text and all of
        ''' its events. Groups that are Nothing are skipped. An error part-way through returns the
        ''' groups collected so far.
        ''' </summary>
        Public Shared Function events() As List(Of evgroupitem)
            Dim e_list As New List(Of evgroupitem)
            Try
                Dim elist As List(Of Classes.EventGroup)
                ' A failure to read the groups is turned into Nothing, so the caller gets an empty
                ' list.
                Try
                    elist = Scheduler.Global_Vars2.EventManager.GetAllEvGroups()
                Catch ex As Exception
                    elist = Nothing
                End Try
                If elist Is Nothing Then Return e_list
                Dim ef As Classes.EventGroup = Nothing
                For Each ef In elist
                    If Not ef Is Nothing Then
                        Dim eg As New evgroupitem

                        eg.name = ef.Group
                        eg.id = ef.Ref.ToString
                        Dim evts As List(Of Classes.EventClass) = Scheduler.Global_Vars2.EventManager.GetEvents(ef.Ref, "All Types")
                        If Not evts Is Nothing Then
                            For Each ev In evts
                                eg.events.Add(ev)
                            Next
                        End If
                        e_list.Add(eg)
                    End If
                Next

            Catch ex As Exception
            End Try
            Return e_list
        End Function

        ''' <summary>
        ''' Checks every event in the group with event_configured and stores each result in
        ''' EventConfiguredCache by event ref. The loop does not stop at the first unconfigured
        ''' event, so the cache covers the whole group. An empty group returns True.
        ''' </summary>
        Public Shared Function event_group_configured(groupid As Integer) As Boolean
            Dim ret As Boolean = True
            Try
                Dim grp As Classes.EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(groupid)
                Dim lst As List(Of Classes.EventClass) = Scheduler.Global_Vars2.EventManager.GetEvents(groupid, "All Types")
                For Each e In lst
                    If Not event_configured(e.evRef) Then
                        Try
                            ' Writing through the indexer when the key exists, and adding it
                            ' otherwise, lets repeated calls refresh the cache without a
                            ' duplicate-key error.
                            If EventConfiguredCache.ContainsKey(e.evRef) Then
                                EventConfiguredCache(e.evRef) = False
                            Else
                                EventConfiguredCache.Add(e.evRef, False)
                            End If
                        Catch ex As Exception
                        End Try
                        ret = False
                    Else
                        Try
                            If EventConfiguredCache.ContainsKey(e.evRef) Then
                                EventConfiguredCache(e.evRef) = True
                            Else
                                EventConfiguredCache.Add(e.evRef, True)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
            Catch ex As Exception
            End Try
            Return ret
        End Function


        ''' <summary>
        ''' Reads the result saved by event_group_configured. A ref not yet cached, or any failed
        ''' lookup, counts as configured.
        ''' </summary>
        Public Shared Function event_configured_cache(ref As Integer) As Boolean
            Try
                Return EventConfiguredCache(ref)
            Catch ex As Exception
            End Try
            Return True
        End Function
        ''' <summary>
        ''' False when any action, action condition or trigger of the event is not configured. A
        ''' missing event or an error returns True. Checking can change the event: ET_MISC_CHECK
        ''' action conditions, and ET_MISC_CHECK triggers that are not first in their group, get
        ''' Condition set to True before the check.
        ''' </summary>
        Public Shared Function event_configured(ref As Integer) As Boolean
            Dim lastgroup As Integer
            Dim inGroupCount As Integer
            Try
                Dim ev As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Not ev Is Nothing Then
                    Dim ActList = ev.GetEventActions()
                    If ActList.Count > 0 Then
                        For Each act In ActList
                            If Not act.ActionConfigured Then Return False
                        Next
                    End If
                    Dim CondList = ev.GetAllActionConditions()
                    If CondList.Count > 0 Then
                        For Each cond In CondList
                            If cond.TriggerType = Classes.TRIGGER_TYPE.ET_MISC_CHECK Then
                                Try
                                    cond.Condition = True
                                Catch ex As Exception
                                End Try
                            End If
                            If Not cond.TriggerConfigured Then Return False
                        Next
                    End If
                    Dim TrigList = ev.Triggers.GetAll()
                    For Each trig In TrigList

                        ' Groups are detected by a change of TriggerGroupID between consecutive
                        ' triggers, so triggers of one group must come in a row. With groups
                        ' 1,1,2, the second trigger of group 1 is a condition, and the first of
                        ' group 2 starts a new count.
                        If lastgroup <> trig.TriggerGroupID Then
                            inGroupCount = 0
                            lastgroup = trig.TriggerGroupID
                        End If

                        ' Only triggers after the first one in a group are treated as conditions;
                        ' the first one stays the real trigger.
                        If inGroupCount > 0 Then
                            If trig.TriggerType = Classes.TRIGGER_TYPE.ET_MISC_CHECK Then
                                Try
                                    trig.Condition = True
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                        If Not trig.TriggerConfigured Then Return False
                        inGroupCount += 1
                    Next
                End If
            Catch ex As Exception
            End Try
            Return True
        End Function


        ''' <summary>
        ''' False only when the action at index in action group groupIndex has the DisableOnExecute
        ''' flag. A missing event, a bad index or any other error returns True.
        ''' </summary>
        Public Shared Function event_action_enabled(ref As Integer, index As Integer, groupIndex As Integer) As Boolean
            Try

                Dim ev As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Not ev Is Nothing Then
                    Dim ActList = ev.ConditionalActions(groupIndex).GetAll()
                    If ActList.Count > 0 Then
                        Dim evtAct As Classes.EvAct_BASE = ActList(index)
                        If evtAct.MiscCheck(Classes.evActMISC.DisableOnExecute) Then Return False
                    End If
                End If
            Catch ex As Exception
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Returns the opposite of the action group's Disabled flag. A missing event or a bad group
        ''' index returns True.
        ''' </summary>
        Public Shared Function event_action_group_enabled(ref As Integer, groupIndex As Integer) As Boolean
            Try

                Dim ev As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If Not ev Is Nothing Then
                    Dim actgroup As Classes.clsActionsInEvent = ev.ConditionalActions(groupIndex)
                    Return Not actgroup.Disabled
                End If
            Catch ex As Exception
            End Try
            Return True
        End Function

        ''' <summary>
        ''' True only when the device exists and MISC_Check reports the given bit, called with
        ''' Nothing as its first argument.
        ''' </summary>
        Public Shared Function device_misc_check(ref As Integer, bit As Integer) As Boolean
            Try

                Dim dev As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(ref)

                If Not dev Is Nothing AndAlso dev.MISC_Check(Nothing, bit) Then Return True

            Catch ex As Exception
            End Try
            Return False
        End Function
        ''' <summary>
        ''' Returns the opposite of the event's Disabled flag. An event that does not exist throws,
        ''' and the error returns False.
        ''' </summary>
        Public Shared Function event_enabled(evref As Integer) As Boolean
            Try

                Return Not Scheduler.Global_Vars2.EventManager.GetEvent(evref).MiscCheck(Classes.evMISC.Disabled)
            Catch ex As Exception
            End Try
            Return False
        End Function
        ''' <summary>
        ''' Brackets are needed because Event is a Visual Basic keyword.
        ''' </summary>
        Public Shared Function [event](ref As Integer) As Classes.EventClass
            Try
                Return Scheduler.Global_Vars2.EventManager.GetEvent(ref)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Shared search text, read by CheckPluginFilterMatch and updater_get_packages. An empty
        ''' string means no search.
        ''' </summary>
        Public Shared Property selected_plugin_search As String = ""

        ''' <summary>
        ''' Returns "checked", ready for an HTML checkbox attribute, when the event has the misc
        ''' bit. A ref that Convert.ToInt32 cannot parse is logged to the console and returns an
        ''' empty string.
        ''' </summary>
        Public Shared Function event_misc(ref As String, bit As Integer) As String
            Try
                Dim ev As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(Convert.ToInt32(ref))
                If ev IsNot Nothing AndAlso ev.MiscCheck(bit) Then
                    Return "checked"
                Else
                    Return ""
                End If
            Catch ex As Exception
                Console.WriteLine("Error in event_misc: " & ex.Message)
            End Try
            Return ""
        End Function


    End Class
End Module
End Namespace
