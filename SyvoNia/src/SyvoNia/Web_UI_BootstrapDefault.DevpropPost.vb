' Handles form posts from the device properties page. The raw query string is parsed into
' name/value pairs, and the "action" value picks the branch. Branches create events, edit a
' per-session working copy of feature display order, edit value/status pairs and status graphics,
' and save notes, properties, categories and deletions. Results do not come back as a return
' value; they go into the shared pageCommands, divToUpdate and RawData collections. Shared fields
' such as edit_pair_ref, edit_vgpair_ref, edit_pair_index and pair_expanded_ref carry over between
' posts and tell the next render which pair row is open. DisplayPriorityTemp is rebuilt from
' DisplayPriority when a built-in tab loads, changed by the move, reorder and display-option
' actions, and written to the devices by save_features_order.
Imports System.Collections.Specialized
Imports System.Data.SQLite
Imports System.IO
Imports System.Management
Imports System.Web
Imports SyvoNia.Global_UtilsVALBEDEX
Imports SyvoNia.Global_UtilsVALBEDEX.functions
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerAPI
Imports HomeSeerAPI.VSVGPairs
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder


#Region "POST - DevProp"


    ''' <summary>
    ''' Every branch reports back by adding entries to pageCommands (navigation, refresh, popups) or
    ''' divToUpdate (HTML fragments keyed by element id), so the caller must send those collections
    ''' to the browser after this Sub returns. state supplies the request headers, the user name for
    ''' access checks and the context for templating. querystring is the URL-encoded form body.
    ''' </summary>
    Private Sub DevpropPost(ByRef state As StateObject, ByVal querystring As String)

        Dim parts As NameValueCollection = Nothing
        ' NameValueCollection returns Nothing for an absent key, and most branches test for that
        ' before using a field. When a key is posted more than once, the indexer joins its values
        ' with commas.
        parts = HttpUtility.ParseQueryString(querystring)

        Dim dRef As Integer
        ' dRef stays 0 when "ref" is absent. A non-numeric "ref" throws here, outside any Try, so
        ' the exception leaves the method before any action runs.
        If (Not parts("ref") Is Nothing) Then dRef = Convert.ToInt32(parts("ref"))

        Dim sessionLocal As String
        ' If the header lookup throws, sessionLocal stays Nothing. The branches that index
        ' SessionsList with it all run inside their own Try blocks.
        Try
            sessionLocal = gWebServer.GetHeaderByName(state, "sessionlocal")
        Catch ex As Exception
        End Try

        ' A tab click reaches this method with no "action", only data-toggle=tab and the tab id.
        ' The loop checks the device's tab list for this ref. If the clicked id is a plugin tab,
        ' the request is rewritten into a devprop_tab_html request for that tab, so the Select
        ' below renders the plugin's config page. A built-in tab click keeps action Nothing and
        ' matches no Case. pair_expanded_ref is reset first so no pair row stays expanded after
        ' any tab switch.
        If (parts("action") Is Nothing AndAlso parts("data-toggle") IsNot Nothing) AndAlso parts("data-toggle") = "tab" AndAlso parts("id") IsNot Nothing Then
            pair_expanded_ref = 0
            Dim feature As String = ""
            Dim newdev As Boolean = False
            If (Not StringIsNullOrEmpty(parts("newdev"))) Then newdev = True
            If (Not StringIsNullOrEmpty(parts("feature"))) Then feature = parts("feature")
            For Each x As tabitem In device_tabs(parts("ref"), newdev, feature)
                If x.id = parts("id") AndAlso x.is_plugin_tab Then
                    ' Add appends rather than replaces. If the post already carried a "tab" key,
                    ' parts("tab") would then return both values joined by a comma.
                    parts.Add("tab", parts("id"))
                    parts("action") = "devprop_tab_html"
                    Exit For
                End If
            Next
        End If

        ' An action that matches no Case does nothing, and the caller sees no commands.
        Select Case parts("action")
            Case "create_event_action", "create_event_trigger"
                Try
                    ' The event targets the page's device by default. A posted "feature" ref
                    ' switches it to that feature. For example, ref=10&feature=12 builds the event
                    ' around 12.
                    Dim featureRefId As Integer = dRef
                    If (Not StringIsNullOrEmpty(parts("feature"))) Then featureRefId = Convert.ToInt32(parts("feature"))

                    Dim group As EventGroup = Nothing
                    ' A failed group lookup is treated the same as a missing group. The "Added
                    ' From Device" group is created once and then found by name on later posts.
                    Try
                        group = EventManager.GetEvGroup("Added From Device")
                    Catch ex As Exception
                        group = Nothing
                    End Try
                    If (group Is Nothing) Then
                        group = New EventGroup()
                        group.Group = "Added From Device"
                        EventManager.AddGroup(group)
                    End If
                    If (group Is Nothing = False) Then
                        ' create new event
                        Dim ev As New EventClass
                        ' The event ref is generated before any action is built, because the
                        ' device action copies ev.evRef into its own evRef.
                        ev.evRef = EventManager.GenEvRef
                        ev.SetEvGroup = group.Ref
                        ev.sType = ""
                        ev.Name = "New Event"
                        ' MiscDisableNow is always cleared. MiscDisabled is set only when the
                        ' global gNewEventDisabled option asks for new events to start disabled.
                        ev.Misc_Clear(evMISC.MiscDisableNow)
                        If gNewEventDisabled Then ev.Misc_Set(evMISC.MiscDisabled)
                        ' "create_event_action" puts a device action for the feature into the
                        ' event and pairs it with an EvTrig_MANUAL trigger. The other action name
                        ' builds a device-value trigger instead and adds no action.
                        If (parts("action") = "create_event_action") Then
                            Dim action As EvACT_DEVICE = New EvACT_DEVICE()
                            Dim devc = New CAPI.CAPIControl(featureRefId)
                            Dim dv As New EvACT_DEVICE.clsDevAction()
                            dv.dvRef = devc.Ref
                            action.DVAdd(dv)
                            action.evRef = ev.evRef

                            ' The action goes into the first conditional action list. This relies
                            ' on a new EventClass already having entry 0 in ConditionalActions.
                            ev.ConditionalActions(0).Add(action)
                            Dim trigger As EvTrig_MANUAL = New EvTrig_MANUAL
                            trigger.Misc_Set(evTrigMISC.MiscCheckAll)
                            trigger.Misc_Set(evTrigMISC.MiscSelected)
                            ev.Triggers.Add(trigger)
                            EventManager.AddEvent(ev)
                        Else
                            ' The trigger is pointed at the feature by passing its ref as text to
                            ' ProcessPostSelectDevice, after the sub type and the two misc flags
                            ' are set.
                            Dim trigger As EvTrig_DEVICE_VALUE = New EvTrig_DEVICE_VALUE()
                            trigger.Misc_Set(evTrigMISC.MiscCheckAll)
                            trigger.Misc_Set(evTrigMISC.MiscSelected)
                            trigger.TriggerSubType = 1
                            trigger.ProcessPostSelectDevice(featureRefId.ToString)
                            ev.Triggers.Add(trigger)
                            EventManager.AddEvent(ev)
                        End If
                        ' After either kind of event is added, the browser is sent to the event
                        ' editor for the new evRef. An exception anywhere in this branch is
                        ' swallowed, and then no navigation happens.
                        pageCommands.Add("newpage", "events.html?ref=" & ev.evRef.ToString & "&subpage=event.html")
                    End If
                Catch ex As Exception
                End Try
            ' This branch reads the device ref from "refid", not "ref". The optional feature is
            ' appended so the reloaded page reopens the same feature's tab. For example, refid=10,
            ' tab=status, feature=12 gives
            ' devices.html?ref=10&subpage=devprop&tab=status&feature=12.
            Case "tab_changed"
                Try
                    Dim url As String = "devices.html?ref=" & parts("refid") & "&subpage=devprop&tab=" & parts("tab")
                    If (Not StringIsNullOrEmpty(parts("feature"))) Then url &= "&feature=" & parts("feature")
                    pageCommands.Add("newpage", url)
                Catch ex As Exception
                End Try
            Case "discard_changes"
                Try
                    ' The device match compares the device's ref with the posted string through
                    ' VB's implicit conversion. A missing "refid" matches nothing, so the working
                    ' copy stays as it was.
                    Dim drefstring = parts("refid")

                    'Find device by ref in list
                    For Each xdv As Global_UtilsVALBEDEX.device In SessionsList(sessionLocal).Devices
                        If xdv.ref = drefstring Then
                            ' Discarding rebuilds the working copy as new cards holding only Ref
                            ' and DisplayType, copied from the committed DisplayPriority. Later
                            ' edits to the copy therefore never touch the committed cards. A
                            ' device with no DisplayPriority ends up with an empty list.
                            xdv.DisplayPriorityTemp = New List(Of Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard)
                            If xdv.DisplayPriority IsNot Nothing Then
                                For Each item In xdv.DisplayPriority
                                    Dim newitem = New Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard()
                                    newitem.Ref = item.Ref
                                    newitem.DisplayType = item.DisplayType
                                    xdv.DisplayPriorityTemp.Add(newitem)
                                Next
                            End If
                            Exit For
                        End If
                    Next
                    ' Clearing edit_pair_ref closes any value pair left in edit mode, so the
                    ' redrawn page shows no open editor.
                    edit_pair_ref = Nothing

                    Dim tab As String = parts("tab")
                Catch ex As Exception
                End Try
            ' The radio group "group1" maps to a DisplayType: option-normal 0, option-important 1,
            ' option-hidden 2. An unknown value gives -1, which changes nothing and leaves
            ' changed_made False, so the re-rendered tab shows no unsaved-changes flag.
            Case "save_display_options"
                Dim featureref As Integer
                Dim groupcon As String
                Dim new_format As String
                Dim changed_made As Boolean

                Try
                    featureref = CInt(parts("featureref"))
                    groupcon = parts("group1")

                    For Each dv As Global_UtilsVALBEDEX.device In SessionsList(sessionLocal).Devices
                        If dv.ref = dRef Then
                            Dim conlist As List(Of Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard) = dv.DisplayPriorityTemp

                            Dim setto As Integer = 0
                            ' conlist is the same list object as DisplayPriorityTemp, so setting a
                            ' card's DisplayType below changes the working copy directly.
                            Select Case groupcon
                                Case "option-normal"
                                    setto = 0
                                    changed_made = True
                                Case "option-important"
                                    setto = 1
                                    changed_made = True
                                Case "option-hidden"
                                    'Ensure at least 1 feature is visible
                                    Dim countinvisible = 0
                                    For Each con In dv.DisplayPriorityTemp
                                        If con.DisplayType = 2 Then
                                            countinvisible += 1
                                        End If
                                    Next
                                    ' The check counts cards already hidden. If all but one are
                                    ' hidden, it warns and exits the device loop before any card
                                    ' changes. For example, with 3 features and 2 hidden, 2 = 3 -
                                    ' 1, so the warning is shown. With 1 hidden the request goes
                                    ' ahead. After the Exit For the tab is still re-rendered, but
                                    ' without changed=true.
                                    If countinvisible = dv.DisplayPriorityTemp.Count - 1 Then
                                        pageCommands.Add("popwarningmessage", "You are attempting to hide all features. You must leave at least one feature visible.")
                                        Exit For
                                    End If

                                    setto = 2
                                    changed_made = True
                                Case Else
                                    setto = -1
                            End Select
                            ' Only the first card whose Ref equals the posted featureref gets the
                            ' new type. A featureref missing from the list changes nothing but
                            ' still counts as a change.
                            If setto >= 0 Then
                                For Each con In conlist
                                    If con.Ref = featureref Then
                                        con.DisplayType = setto
                                        Exit For
                                    End If
                                Next
                            End If
                            Exit For
                        End If
                    Next


                    ' The features tab is re-rendered from its template, and changed=true tells
                    ' the template there are unsaved edits in the working copy. The new HTML
                    ' replaces the "featurestabhtml" div, the same key the other feature-order
                    ' branches use.
                    new_format = "ref=" & parts("ref") & "&tab=features"
                    If changed_made Then new_format &= "&changed=true"
                    Dim featurestabhtml As String = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\includes\devprop_tab_features.html")), new_format)
                    divToUpdate.Add("featurestabhtml", featurestabhtml)
                Catch ex As Exception
                End Try
            ' A move swaps the card at "index" with its neighbour in a copy of the working list.
            ' For example, with [A,B,C], move_up at index 1 gives [B,A,C]. If move_up at 0 or
            ' move_down at the last index throws, the Catch ends the branch. In that case nothing
            ' is re-rendered and the working copy is unchanged, because it is replaced only after
            ' the swap.
            Case "move_up", "move_down"
                'Find device by ref in list
                Try
                    dRef = Convert.ToInt32(parts("ref"))
                    Dim index As Integer = CType(parts("index"), Integer)
                    For Each dvc As Global_UtilsVALBEDEX.device In SessionsList(sessionLocal).Devices
                        If dvc.ref = dRef Then
                            Dim currentList = dvc.DisplayPriorityTemp
                            Dim newList = New List(Of Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard)
                            ' The swap runs on a shallow copy: newList holds the same card
                            ' objects, and only their positions differ from currentList.
                            For i As Integer = 0 To currentList.Count - 1
                                newList.Add(currentList.Item(i))
                            Next

                            Dim updated As Boolean = False
                            ' An index outside 0..Count-1 never matches. updated then stays False,
                            ' and the tab is re-rendered without changed=true.
                            For i As Integer = 0 To currentList.Count - 1
                                If i = index Then
                                    If parts("action") = "move_up" Then
                                        newList.Item(i - 1) = currentList.Item(i)
                                        newList.Item(i) = currentList.Item(i - 1)
                                    Else
                                        newList.Item(i + 1) = currentList.Item(i)
                                        newList.Item(i) = currentList.Item(i + 1)
                                    End If
                                    updated = True
                                    Exit For
                                End If
                            Next
                            ' Replacing the whole list, rather than editing it in place, means an
                            ' exception during the swap leaves the old order fully intact.
                            dvc.DisplayPriorityTemp = newList
                            Dim new_format = "ref=" & parts("ref") & "&tab=features"
                            If updated Then
                                new_format &= "&changed=true"
                            End If
                            Dim featurestabhtml As String = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\includes\devprop_tab_features.html")), new_format)
                            divToUpdate.Add("featurestabhtml", featurestabhtml)
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                End Try
            Case "reorder_feature"
                'Find device by ref in list
                Try
                    dRef = Convert.ToInt32(parts("ref"))
                    For Each dvc As Global_UtilsVALBEDEX.device In SessionsList(sessionLocal).Devices
                        If dvc.ref = dRef Then
                            Dim currentList = dvc.DisplayPriorityTemp
                            ' "order" is a comma list of 1-based positions into the current
                            ' working list, in their new order. For example, "3,1,2" on [A,B,C]
                            ' gives [C,A,B]. A position left out drops that card. A position
                            ' listed twice adds the same card twice. A non-numeric or out-of-range
                            ' entry throws, and the working copy stays as it was.
                            Dim numbers As String() = parts("order").Split(","c)
                            Dim newList = New List(Of Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard)

                            For Each nums As String In numbers
                                Dim num As Integer = Convert.ToInt32(nums)
                                newList.Add(currentList.Item(num - 1))
                            Next

                            dvc.DisplayPriorityTemp = newList
                            Dim featurestabhtml As String = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\includes\devprop_tab_features.html")), "ref=" & parts("ref") & "&tab=features&changed=true")
                            divToUpdate.Add("featurestabhtml", featurestabhtml)
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                End Try
            ' This branch commits the working copy. Each feature gets DisplayIndex equal to its
            ' 1-based position in DisplayPriorityTemp, and gets the card's DisplayType. The device
            ' list is then reloaded and the working copy is reset. Cards whose feature ref no
            ' longer resolves are skipped, but they still use up an index number.
            Case "save_features_order"
                Try
                    If Not GetDeviceByRef(dRef) Is Nothing Then
                        Dim count_showdetail As Integer
                        Dim count_controls As Integer
                        For Each dvc As Global_UtilsVALBEDEX.device In SessionsList(sessionLocal).Devices
                            If dvc.ref = dRef Then
                                Dim index As Integer = 1
                                For Each item In dvc.DisplayPriorityTemp
                                    Dim children_device As Scheduler.Classes.DeviceClass = GetDeviceByRef(item.Ref)
                                    If Not children_device Is Nothing Then
                                        children_device.DisplayIndex = index
                                        children_device.DisplayType = item.DisplayType
                                        ' Only Important cards (type 1) count against the limit. A
                                        ' feature with controls costs 2 and one without costs 1,
                                        ' and a running total above 5 stops the save. For example,
                                        ' two control features and one detail feature cost 2*2 + 1
                                        ' = 5, which passes. A third control feature makes 7,
                                        ' which gives the warning.
                                        If item.DisplayType = 1 Then
                                            If CAPICode.CAPIGetAllControls(children_device, True).Count > 0 Then
                                                count_controls += 1
                                            Else
                                                count_showdetail += 1
                                            End If
                                            ' On Exit Sub, the features checked before this one
                                            ' have already had DisplayIndex and DisplayType set in
                                            ' memory. The list reload, the reset and the success
                                            ' message are all skipped.
                                            If count_showdetail + count_controls * 2 > 5 Then
                                                pageCommands.Add("popwarningmessage", "Too many features are selected!")
                                                Exit Sub
                                            End If
                                        End If
                                    End If
                                    index += 1
                                Next

                                ' The device list is reloaded with the current sort mode before
                                ' the working copy is reset for this session and ref.
                                functions.devices(sort_mode_current, True)
                                ResetDevicePriorityTemp(dRef, sessionLocal)
                                pageCommands.Add("popsuccessmessage", "Changes saved.")

                                Dim featurestabhtml As String = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\includes\devprop_tab_features.html")), "ref=" & parts("ref") & "&tab=features")
                                divToUpdate.Add("featurestabhtml", featurestabhtml)
                                Exit For
                            End If
                        Next
                    End If
                Catch ex As Exception

                End Try
            Case "returntofeatureslist"
                pageCommands.Add("newpage", "devices.html?ref=" & dRef.ToString() & "&subpage=devprop&tab=features")
            ' The five built-in tabs are filled from HTML include templates. Any other tab name
            ' goes to the else branch, which looks for a matching version-2 plugin tab and renders
            ' its JSON config page.
            Case "devprop_tab_html"
                Dim newhtml As String
                Dim tab As String = parts("tab")
                If tab = "settings" OrElse tab = "features" OrElse tab = "status" OrElse tab = "events" OrElse tab = "history" Then
                    newhtml = ""
                    Try
                        ' When this session has no device list yet, current_session is set to it
                        ' before functions.devices runs. The loop below then indexes SessionsList
                        ' with the same key.
                        If Not SessionsList.ContainsKey(sessionLocal) Then
                            current_session = sessionLocal
                            functions.devices(0, False)
                        End If

                        'Find device by ref in list
                        For Each dvc As Global_UtilsVALBEDEX.device In SessionsList(sessionLocal).Devices
                            If dvc.ref = dRef Then
                                ' Opening any built-in tab resets the working copy from the
                                ' committed DisplayPriority, the same way as discard_changes.
                                ' Unsaved reorders are lost when the user switches tabs.
                                dvc.DisplayPriorityTemp = New List(Of Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard)
                                If dvc.DisplayPriority IsNot Nothing Then
                                    For Each item In dvc.DisplayPriority
                                        Dim newitem = New Scheduler.Classes.Model.Devices.FeatureDisplayPriorityCard()
                                        newitem.Ref = item.Ref
                                        newitem.DisplayType = item.DisplayType
                                        dvc.DisplayPriorityTemp.Add(newitem)
                                    Next
                                End If
                                Exit For
                            End If
                        Next

                        ' The rights check uses level 2 for the logged-in user. Without it, the
                        ' tab shows the text "No Access" and no template is read.
                        If user_access_by_rights(2, state.UserName) Then
                            Dim tabfile As String = parts("tab")
                            ' When a feature is posted, its settings are shown by the features
                            ' template. The template receives the whole query string as its format
                            ' arguments, so ref, feature and tab reach it unchanged.
                            If Not StringIsNullOrEmpty(parts("feature")) And tabfile = "settings" Then
                                tabfile = "features"
                            End If
                            newhtml = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\includes\devprop_tab_" & tabfile & ".html")), querystring)
                        Else
                            newhtml = "No Access"
                        End If
                    Catch ex As Exception
                        newhtml = "Error generating tab: " & ex.Message
                    End Try

                    ' Errors do not stop the reply. An exception becomes the tab's text, and the
                    ' div key is the tab name plus "tabhtml". For example, "features" becomes
                    ' "featurestabhtml", which matches the key the feature-order branches update.
                    divToUpdate.Add(parts("tab") & "tabhtml", newhtml)
                Else
                    Try
                        ' The plugin branch swallows exceptions silently. Its errors only show up
                        ' as a missing or error-text plugin div.
                        tab = parts("tab")
                        If Not StringIsNullOrEmpty(tab) Then
                            Dim feature As String = ""
                            Dim newdev As Boolean = False
                            If (Not StringIsNullOrEmpty(parts("newdev"))) Then newdev = True
                            If (Not StringIsNullOrEmpty(parts("feature"))) Then feature = parts("feature")
                            For Each x As tabitem In device_tabs(parts("ref"), newdev, feature)
                                ' Tab ids are compared without regard to case. Tabs flagged as HS3
                                ' plugin tabs are excluded, so only plugins found through
                                ' GetV2PluginByID get a JSON config page.
                                If x.id.ToLower = tab.ToLower AndAlso x.is_plugin_tab AndAlso Not x.is_hs3_plugin_tab Then
                                    Dim plugin = gHSPI.GetV2PluginByID(x.id)
                                    If plugin IsNot Nothing Then
                                        ' Fall back to device ref if feature is blank
                                        Dim configDevRef = If(feature <> "" AndAlso plugin.PluginInterface.SupportsConfigFeature, Convert.ToInt32(feature), dRef)
                                        Dim pageJson = plugin.PluginInterface.GetJuiDeviceConfigPage(configDevRef)
                                        Dim devConfigHtml As String = ""
                                        Try
                                            Dim page As HomeSeer.Jui.Views.Page = HomeSeer.Jui.Views.Page.FromJsonString(pageJson)
                                            ' The parsed page is stored under the same ref that is
                                            ' written into the Save button's devref attribute. The
                                            ' cached page and the later save request therefore
                                            ' refer to the same key.
                                            plugin.DeviceConfigPageCache(configDevRef) = page

                                            ' Add in a save button
                                            Dim htmlBuilder As New Text.StringBuilder(page.ToHtml(0))
                                            htmlBuilder.Append("<div class='modal-footer mt-3'>")
                                            htmlBuilder.AppendLine()
                                            htmlBuilder.Append($"<button type='button' class='btn btn-success jui-button-save' id='save_device_config' plugin='{plugin.PluginId}' devref='{configDevRef}'>Save</button>")
                                            htmlBuilder.AppendLine()
                                            htmlBuilder.Append("</div>")

                                            devConfigHtml = htmlBuilder.ToString
                                        Catch ex As Exception
                                            devConfigHtml = $"Error with device config page JSON: {ex.Message}"
                                        End Try
                                        ' Each plugin tab gets its own div key, "plugintabhtml_"
                                        ' plus the tab id. A JSON parse failure puts error text
                                        ' there instead of the page.
                                        divToUpdate.Add("plugintabhtml_" & x.id, devConfigHtml)
                                    End If
                                End If
                            Next
                        End If
                    Catch ex As Exception
                    End Try
                End If
            ' A posted "childref" moves the removal from the page's device to that feature. The
            ' category is found by the GUID in "guid" and removed by its name. A failed removal is
            ' ignored, and a refresh is still requested so the tab reloads.
            Case "remove_category"
                Try
                    Dim categoryID = parts("guid")
                    If Not StringIsNullOrEmpty(parts("childref")) Then
                        dRef = Convert.ToInt32(parts("childref"))
                    End If

                    Dim fnd As clsCategoryManager.category = gCategories.GetCategoryByGUID(categoryID)
                    If (fnd IsNot Nothing) Then
                        Try
                            gCategories.RemoveCategoryFromDevice(dRef, fnd.Name)
                        Catch ex As Exception

                        End Try
                    End If

                    'This should refresh the page, causing the category tab to reload with the removed category
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception

                End Try
            ' This branch reads the category GUID from "id", unlike remove_category's "guid", and
            ' adds by name. It queues no refresh, so the client is expected to update its own
            ' view.
            Case "add_category"
                Try
                    Dim categoryID = parts("id")
                    If Not StringIsNullOrEmpty(parts("childref")) Then
                        dRef = Convert.ToInt32(parts("childref"))
                    End If

                    Dim fnd As clsCategoryManager.category = gCategories.GetCategoryByGUID(categoryID)
                    If (fnd IsNot Nothing) Then
                        Try
                            gCategories.AddCategoryToDevice(dRef, fnd.Name)
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try
            ' Expanding stores the child ref so that row stays open on the next render. Collapsing
            ' clears both the expanded row and edit_pair_ref, so an editor inside the collapsed
            ' row closes too.
            Case "expand_collapse"
                If parts("aria-expanded") IsNot Nothing Then
                    If parts("aria-expanded") = "true" Then
                        pair_expanded_ref = Convert.ToInt32(parts("childref"))
                    Else
                        pair_expanded_ref = 0
                        edit_pair_ref = 0
                    End If
                End If
            ' Range graphic options are stored on the legacy VGPairs. Every range pair whose
            ' start, end and value equal those of the selected status graphic gets the posted
            ' prefix, suffix, decimals and additional-data flag. An absent "decimals" converts to
            ' 0 through Convert.ToInt32. No refresh command is queued in this branch.
            Case "save_range_graphic_options"
                Try
                    Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                    Dim device As Scheduler.Classes.DeviceClass = GetDeviceByRef(pair_ref)
                    If Not device Is Nothing Then
                        Dim index As Integer = Convert.ToInt32(parts("index"))
                        Dim pair As HomeSeer.PluginSdk.Devices.StatusGraphic = get_sgpair(pair_ref, index)

                        For Each p As HomeSeerAPI.VSVGPairs.VGPair In device.VGPairs.GetAllPairs()
                            If p.Range IsNot Nothing Then
                                If pair.RangeMax = p.Range.RangeEnd And pair.RangeMin = p.Range.RangeStart And pair.Value = p.Value Then
                                    p.Range.RangeStatusPrefix = parts("prefix")
                                    p.Range.RangeStatusSuffix = parts("suffix")
                                    p.Range.RangeStatusDecimals = Convert.ToInt32(parts("decimals"))
                                    If Not StringIsNullOrEmpty(parts("has_addition_data")) Then
                                        p.HasAdditionalData = True
                                    Else
                                        p.HasAdditionalData = False
                                    End If
                                End If
                            End If
                        Next

                        ' The additional-data checkbox counts as set when any non-empty value is
                        ' posted. An unchecked box posts nothing and clears the flag.
                        If Not StringIsNullOrEmpty(parts("has_addition_data")) Then
                            pair.HasAdditionalData = True
                        Else
                            pair.HasAdditionalData = False
                        End If

                        SaveDevice(device)
                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Devices, 0, pair_ref, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Range Options Changed")
                    End If
                Catch ex As Exception

                End Try
            ' Unlike the graphic version, this branch edits the selected VSPair object directly.
            ' "vsp_control_use" sets the pair's Render here, while edit_pair uses the same key for
            ' ControlUse. A refresh is queued after the Try, whether or not the save succeeded.
            Case "save_range_options"
                Try
                    Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                    Dim device As Scheduler.Classes.DeviceClass = GetDeviceByRef(pair_ref)
                    If Not device Is Nothing Then
                        Dim index As Integer = Convert.ToInt32(parts("index"))
                        Dim pair As VSPair = get_vspair(pair_ref, index)

                        pair.RangeStatusPrefix = parts("prefix")
                        pair.RangeStatusSuffix = parts("suffix")
                        pair.RangeStatusDecimals = Convert.ToInt32(parts("decimals"))
                        pair.Render = Convert.ToInt32(parts("vsp_control_use"))
                        If Not StringIsNullOrEmpty(parts("has_addition_data")) Then
                            pair.HasAdditionalData = True
                        Else
                            pair.HasAdditionalData = False
                        End If

                        If Not StringIsNullOrEmpty(parts("include_values")) Then
                            pair.IncludeValues = True
                        Else
                            pair.IncludeValues = False
                        End If

                        SaveDevice(device)
                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Devices, 0, pair_ref, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Range Options Changed")
                    End If
                Catch ex As Exception

                End Try
                pageCommands.Add("REFRESH", "TRUE")
            ' The new single value starts at 0 with the status "Change Me". It moves up by one
            ' until no pair exists at that value for its ControlStatus. For example, with 0, 1 and
            ' 2 taken it lands on 3. The search stops once the value passes 2000000.
            Case "new_single_value"
                Try
                    Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                    Dim device As Scheduler.Classes.DeviceClass = GetDeviceByRef(pair_ref)
                    Dim newpair = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both)
                    newpair.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue
                    newpair.Value = 0
                    newpair.Status = "Change Me"
                    newpair.Render = Enums.CAPIControlType.Button
                    While Not device.VSPairs.GetPairByValue(newpair.Value, newpair.ControlStatus) Is Nothing
                        newpair.Value += 1
                        If newpair.Value > 2000000 Then
                            Exit While
                        End If
                    End While

                    ' The helper adds the pair to the device's VSPairs. The config change event
                    ' then reports the value added for this device ref.
                    Default_VS_Pairs_AddUpdateUtil(device.VSPairs, newpair)
                    SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Devices, 0, pair_ref, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Value Added")
                Catch ex As Exception

                End Try

                pageCommands.Add("REFRESH", "TRUE")
            ' A new range value is built as a Button-type StatusControl with a fixed target range
            ' of 11000 to 11001. It is converted to a legacy VSPair before it is set on the
            ' device.
            Case "new_range_value"
                Try
                    Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                    Dim device As Scheduler.Classes.DeviceClass = GetDeviceByRef(pair_ref)
                    If Not device Is Nothing Then
                        Dim vsControl = New HomeSeer.PluginSdk.Devices.Controls.StatusControl(HomeSeer.PluginSdk.Devices.Controls.EControlType.Button)
                        vsControl.TargetRange.Min = 11000
                        vsControl.TargetRange.Max = 11001
                        vsControl.IsRange = True

                        device.VSPairs.SetValue(ZenmeTo.Devices.Util.Controls.ToLegacyVsPair(vsControl))
                        SaveDevice(device)
                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Devices, 0, pair_ref, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device New Range Value Added")
                    End If
                Catch ex As Exception

                End Try
                pageCommands.Add("REFRESH", "TRUE")
            ' Devices at Version 4 or above get a StatusGraphic converted to a legacy pair. Older
            ' devices get a legacy VGPair directly. Both start at value 0 and move up to the first
            ' free value. compare_value records that value so the new pair can be found in sorted
            ' order afterwards.
            Case "new_single_graphic"
                Try
                    Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                    Dim device As Scheduler.Classes.DeviceClass = GetDeviceByRef(pair_ref)
                    If Not device Is Nothing Then
                        Dim compare_value As Double
                        Dim sorted_new As List(Of functions.clsSort)
                        Dim index As Integer

                        If device.Version >= 4 Then
                            Dim newgraphic = New HomeSeer.PluginSdk.Devices.StatusGraphic("/images/HomeSeer/status/nostatus.gif", 0, "Change Me")

                            While Not device.VGPairs.GetPairByValue(newgraphic.Value) Is Nothing
                                newgraphic.Value += 1
                            End While
                            compare_value = newgraphic.Value
                            device.VGPairs.SetValue(ZenmeTo.Devices.Util.Graphics.ToLegacyVgPair(newgraphic))
                        Else
                            Dim newpair = New VSVGPairs.VGPair
                            newpair.PairType = VSVGPairs.VSVGPairType.SingleValue
                            newpair.Set_Value = 0
                            newpair.Graphic = "/images/HomeSeer/status/custom.gif"
                            ' Set_Value is used to write the value, while Value is read for the
                            ' next probe. With 0 and 1 already taken, the loop settles on 2.
                            While Not device.VGPairs.GetPairByValue(newpair.Value) Is Nothing
                                newpair.Set_Value = newpair.Value + 1
                            End While

                            compare_value = newpair.Value
                            Default_VG_Pairs_AddUpdateUtil(device.VGPairs, newpair)
                        End If

                        ' The new pair's position in the sorted graphics list is stored in
                        ' edit_pair_index together with edit_vgpair_ref. The page that the refresh
                        ' loads then opens the new row in edit mode.
                        sorted_new = sort_vgpairs(pair_ref)
                        For Each pr In sorted_new
                            If pr.compare_value = compare_value Then
                                edit_vgpair_ref = pair_ref
                                edit_pair_index = pr.index
                                Exit For
                            End If
                            index += 1
                        Next
                        SaveDevice(device)
                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Devices, 0, pair_ref, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Graphic Value Added")
                    End If
                Catch ex As Exception

                End Try

                pageCommands.Add("REFRESH", "TRUE")
            ' The new range starts as 0 to 1 with the custom image. Both ends shift up by one
            ' while GetPairByValue still finds a pair for newrange.Value. If the pair found is a
            ' range ending above 500000, the search stops and 0 to 100 is used instead.
            Case "new_range_graphic"
                Try
                    Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                    Dim device As Scheduler.Classes.DeviceClass = GetDeviceByRef(pair_ref)
                    If Not device Is Nothing Then
                        Dim newrange As New VSVGPairs.VGPair()
                        newrange.PairType = VSVGPairs.VSVGPairType.Range
                        newrange.RangeStart = 0
                        newrange.RangeEnd = 1
                        newrange.Graphic = "/images/HomeSeer/status/custom.gif"

                        Dim counter As Double = newrange.RangeStart
                        While True
                            Dim add_false As VSVGPairs.VGPair = Nothing
                            add_false = device.VGPairs.GetPairByValue(newrange.Value)

                            If add_false Is Nothing Then
                                Exit While
                            End If

                            If add_false.PairType = VSVGPairs.VSVGPairType.Range And add_false.RangeEnd > 500000 Then
                                newrange.RangeStart = 0
                                newrange.RangeEnd = 100
                                Exit While
                            End If

                            newrange.RangeStart += 1
                            newrange.RangeEnd += 1
                        End While

                        ' Version 4 devices receive the range as a StatusGraphic over a ValueRange
                        ' with the chosen bounds. Older devices receive the legacy pair itself.
                        ' Both return a success flag.
                        Dim result As Boolean
                        If device.Version >= 4 Then
                            Dim control = New HomeSeer.PluginSdk.Devices.ValueRange(newrange.RangeStart, newrange.RangeEnd)
                            Dim graphic = New HomeSeer.PluginSdk.Devices.StatusGraphic("/images/HomeSeer/status/custom.gif", control)
                            result = device.VGPairs.SetValue(ZenmeTo.Devices.Util.Graphics.ToLegacyVgPair(graphic))
                        Else
                            result = Default_VG_Pairs_AddUpdateUtil(device.VGPairs, newrange)
                        End If

                        ' When the add fails, the user is warned. The device is still saved and
                        ' edit_vgpair_ref is still set.
                        If Not result Then
                            pageCommands.Add("popwarningmessage", "Unable to add range, could not find a free range to add. Adjust current ranges first to create space.")
                        End If

                        ' Only edit_vgpair_ref is set here, so edit_pair_index keeps whatever
                        ' value it had before.
                        edit_vgpair_ref = pair_ref
                        SaveDevice(device)
                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Devices, 0, pair_ref, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Range Graphic Added")
                    End If
                Catch ex As Exception

                End Try

                pageCommands.Add("REFRESH", "TRUE")
            ' Range pairs are cleared by their RangeStart and single values by their Value. The
            ' clearing method is chosen by the pair's ControlStatus. Nothing is saved when the
            ' device or the indexed pair is not found.
            Case "delete_vsp_pair"
                Try
                    Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim pair As VSPair = get_vspair(pair_ref, index)
                    Dim device As Scheduler.Classes.DeviceClass = GetDeviceByRef(pair_ref)
                    If Not device Is Nothing Then
                        If Not pair Is Nothing Then
                            If pair.PairType = VSVGPairs.VSVGPairType.Range Then
                                Select Case pair.ControlStatus
                                    Case ePairStatusControl.Both
                                        device.VSPairs.ClearBothOnlyValue(pair.RangeStart)
                                    Case ePairStatusControl.Control
                                        device.VSPairs.ClearControlOnlyValue(pair.RangeStart)
                                    Case ePairStatusControl.Status
                                        device.VSPairs.ClearStatusOnlyValue(pair.RangeStart)

                                End Select
                            Else
                                ' For a single value marked Control or Status, if the narrow clear
                                ' returns False, the value is cleared as a Both entry instead.
                                ' Range pairs get no such fallback.
                                Select Case pair.ControlStatus
                                    Case ePairStatusControl.Both
                                        device.VSPairs.ClearBothOnlyValue(pair.Value)
                                    Case ePairStatusControl.Control
                                        If device.VSPairs.ClearControlOnlyValue(pair.Value) = False Then
                                            device.VSPairs.ClearBothOnlyValue(pair.Value)
                                        End If

                                    Case ePairStatusControl.Status
                                        If device.VSPairs.ClearStatusOnlyValue(pair.Value) = False Then
                                            device.VSPairs.ClearBothOnlyValue(pair.Value)
                                        End If

                                End Select
                            End If

                            SaveDevice(device)
                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Devices, 0, pair_ref, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Value Pair Deleted")
                        End If
                    End If
                Catch ex As Exception

                End Try
                pageCommands.Add("REFRESH", "TRUE")
            ' The posted image file name is appended to the status image folder. The refresh is
            ' queued inside the If, so it happens only when the device is found and the save
            ' completes without an exception.
            Case "set_vsgimage"
                Try
                    Dim dlg_pair_ref As Integer = Convert.ToInt32(parts("dlg_pair_ref"))
                    Dim dlg_pair_index As Integer = Convert.ToInt32(parts("dlg_pair_index"))
                    Dim device As Scheduler.Classes.DeviceClass = GetDeviceByRef(dlg_pair_ref)

                    If Not device Is Nothing Then
                        ' Version 4 devices locate their legacy graphic pair through the status
                        ' graphic: by TargetRange.Min for a range, or by Value otherwise. If no
                        ' pair is found, setting Graphic throws, and the Catch skips the save and
                        ' the refresh.
                        If device.Version >= 4 Then
                            Dim statusGraphic = get_sgpair(dlg_pair_ref, dlg_pair_index)
                            Dim pair As VSVGPairs.VGPair
                            If statusGraphic.IsRange Then
                                pair = device.VGPairs.GetPairByValue(statusGraphic.TargetRange.Min)
                            Else
                                pair = device.VGPairs.GetPairByValue(statusGraphic.Value)
                            End If
                            pair.Graphic = "/images/HomeSeer/status/" & parts("image")
                        Else
                            Dim pair As VSVGPairs.VGPair = get_vgpair(dlg_pair_ref, dlg_pair_index)
                            Dim gpair As VSVGPairs.VGPair
                            If pair.PairType = VSVGPairs.VSVGPairType.Range Then
                                gpair = device.VGPairs.GetPairByValue(pair.RangeStart)
                            Else
                                gpair = device.VGPairs.GetPairByValue(pair.Value)
                            End If

                            If Not gpair Is Nothing Then
                                gpair.Graphic = "/images/HomeSeer/status/" & parts("image")
                            End If
                        End If

                        SaveDevice(device)
                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Devices, 0, dlg_pair_ref, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Value Image Set")
                        'Add a refresh page command
                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Catch ex As Exception
                End Try

            ' The value that identifies the graphic is taken from the indexed entry: the range
            ' minimum or start for a range, otherwise the single value. Clearing happens only when
            ' that entry was found and the device exists.
            Case "delete_vgp_pair"
                Try
                    Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim device As Scheduler.Classes.DeviceClass = GetDeviceByRef(pair_ref)

                    Dim value As Double
                    Dim found_value As Boolean = False

                    If device.Version >= 4 Then
                        Dim graphic As HomeSeer.PluginSdk.Devices.StatusGraphic = get_sgpair(pair_ref, index)
                        If Not graphic Is Nothing Then
                            If graphic.IsRange Then
                                value = graphic.RangeMin
                            Else
                                value = graphic.Value
                            End If
                            found_value = True
                        End If

                        If Not device Is Nothing Then
                            If found_value Then
                                ' When clearing by the value fails on a Version 4 device, the
                                ' first legacy range whose RangeStart equals the value is cleared
                                ' by its start instead.
                                If Not device.VGPairs.ClearValue(value) Then
                                    Dim pairs = device.VGPairs.GetAllPairs()
                                    For Each pair In pairs
                                        If pair.Range IsNot Nothing AndAlso pair.Range.RangeStart = value Then
                                            device.VGPairs.ClearValue(pair.RangeStart)
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Else
                        Dim pair As VSVGPairs.VGPair = get_vgpair(pair_ref, index)
                        If Not pair Is Nothing Then
                            If pair.PairType = VSVGPairs.VSVGPairType.Range Then
                                value = pair.RangeStart
                            Else
                                value = pair.Value
                            End If
                            found_value = True
                        End If
                        If Not device Is Nothing Then
                            If found_value Then
                                device.VGPairs.ClearValue(value)
                            End If
                        End If
                    End If


                    SaveDevice(device)
                    SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Devices, 0, pair_ref, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Status Graphic Deleted")
                Catch ex As Exception

                End Try

                pageCommands.Add("REFRESH", "TRUE")
            ' Cancelling only clears edit_vgpair_ref, so the refreshed page shows no graphic row
            ' in edit mode. Nothing is saved.
            Case "edit_vgp_cancel"
                Try
                    edit_vgpair_ref = 0
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception
                End Try
            ' The same action both opens and saves the graphic editor. With no row open, it
            ' records pair_ref and index, which opens the editor. With a row of another device
            ' open, it switches to the new row and reloads the page. With a row of the same device
            ' open, it saves the posted fields and closes the editor. Only the ref is compared, so
            ' a post for any row of the open device saves.
            Case "edit_vgpair"
                Try
                    If edit_vgpair_ref = 0 Then
                        edit_pair_index = CType(parts("index"), Integer)
                        edit_vgpair_ref = CType(parts("pair_ref"), Integer)
                    Else
                        Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                        If pair_ref <> edit_vgpair_ref Then
                            edit_pair_index = CType(parts("index"), Integer)
                            edit_vgpair_ref = CType(parts("pair_ref"), Integer)
                            pageCommands.Add("newpage", "devices.html?ref=" & dRef.ToString & "&subpage=devprop")
                            Exit Sub
                        Else
                            ' edit_vgpair_ref is cleared before saving, so the editor closes even
                            ' when the save below throws.
                            edit_vgpair_ref = 0

                            Dim index As Integer = Convert.ToInt32(parts("index"))
                            Dim device As Scheduler.Classes.DeviceClass = GetDeviceByRef(pair_ref)
                            If Not device Is Nothing Then
                                If device.Version >= 4 Then
                                    Dim statusGraphic = get_sgpair(pair_ref, index)
                                    If Not statusGraphic Is Nothing Then
                                        ' The old minimum and value are captured before the form
                                        ' overwrites them, because the stale legacy entry has to
                                        ' be found and cleared by its old key before the edited
                                        ' graphic is added again.
                                        Dim oldMin = statusGraphic.RangeMin
                                        Dim oldValue = statusGraphic.Value

                                        If Not StringIsNullOrEmpty(parts("vsg_range_max")) Then
                                            statusGraphic.RangeMax = Convert.ToDouble(parts("vsg_range_max"))
                                        End If

                                        If Not StringIsNullOrEmpty(parts("vsg_range_min")) Then
                                            statusGraphic.RangeMin = Convert.ToDouble(parts("vsg_range_min"))
                                        End If

                                        If parts("vsg_label") IsNot Nothing Then
                                            statusGraphic.Label = parts("vsg_label")
                                        End If

                                        If parts("vsp_status_use") IsNot Nothing Then
                                            statusGraphic.ControlUse = Convert.ToInt32(parts("vsp_status_use"))
                                        End If

                                        ' A single-value graphic clears every legacy single pair
                                        ' at the old value. A range graphic clears only the first
                                        ' legacy range that starts at the old minimum.
                                        Dim pairs = device.VGPairs.GetAllPairs()
                                        For Each pair In pairs
                                            If pair.PairType = VSVGPairs.VSVGPairType.SingleValue And Not statusGraphic.IsRange Then
                                                If pair.Value = oldValue Then
                                                    device.VGPairs.ClearValue(oldValue)
                                                End If
                                            Else
                                                If pair.Range IsNot Nothing AndAlso pair.Range.RangeStart = oldMin AndAlso statusGraphic.IsRange Then
                                                    device.VGPairs.ClearValue(oldMin)
                                                    Exit For
                                                End If
                                            End If
                                        Next

                                        statusGraphic.Value = Convert.ToDouble(parts("vsg_value"))
                                        Dim result = device.VGPairs.SetValue(ZenmeTo.Devices.Util.Graphics.ToLegacyVgPair(statusGraphic))

                                    End If
                                Else
                                    ' Each re-keyed field on an older device first clears the
                                    ' entry under its current key, then sets the pair again under
                                    ' the new one. RangeEnd and ProtectionSet are only changed on
                                    ' the pair object, since they are not keys.
                                    Dim pair As VSVGPairs.VGPair = get_vgpair(pair_ref, index)
                                    Dim gpair As VSVGPairs.VGPair
                                    If pair.PairType = VSVGPairs.VSVGPairType.Range Then
                                        gpair = device.VGPairs.GetPairByValue(pair.RangeStart)
                                    Else
                                        gpair = device.VGPairs.GetPairByValue(pair.Value)
                                    End If

                                    If Not StringIsNullOrEmpty(parts("vsg_value")) Then
                                        device.VGPairs.ClearValue(gpair.Value)
                                        gpair.Set_Value = Convert.ToDouble(parts("vsg_value"))
                                        device.VGPairs.SetValue(gpair)
                                    End If

                                    If Not StringIsNullOrEmpty(parts("vsg_range_min")) Then
                                        device.VGPairs.ClearValue(gpair.RangeStart)
                                        gpair.RangeStart = Convert.ToDouble(parts("vsg_range_min"))
                                        device.VGPairs.SetValue(gpair)
                                    End If

                                    If Not StringIsNullOrEmpty(parts("vsg_range_max")) Then
                                        gpair.RangeEnd = Convert.ToDouble(parts("vsg_range_max"))
                                    End If

                                    If parts("vsp_status_use") IsNot Nothing Then
                                        gpair.ProtectionSet = Convert.ToInt32(parts("vsp_status_use"))
                                    End If
                                End If

                                SaveDevice(device)
                                SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Devices, 0, pair_ref, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Status Graphic Changed")

                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Save errors go only to the console. The refresh after the Try still runs, so
                    ' the user sees the page reload either way.
                    Console.WriteLine("Error saving VG pair: " & ex.Message)
                End Try
                pageCommands.Add("REFRESH", "TRUE")
            ' Cancelling only clears edit_pair_ref, so the refreshed page shows no value pair in
            ' edit mode. Nothing is saved.
            Case "edit_cancel"
                Try
                    edit_pair_ref = 0
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception
                End Try
            ' Same open/switch/save cycle as edit_vgpair, but tracked in edit_pair_ref. Both
            ' editors share edit_pair_index.
            Case "edit_pair"
                Try
                    If edit_pair_ref = 0 Then
                        edit_pair_index = CType(parts("index"), Integer)
                        edit_pair_ref = CType(parts("pair_ref"), Integer)
                    Else
                        Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                        If pair_ref <> edit_pair_ref Then
                            edit_pair_index = CType(parts("index"), Integer)
                            edit_pair_ref = CType(parts("pair_ref"), Integer)
                            pageCommands.Add("newpage", "devices.html?ref=" & dRef.ToString & "&subpage=devprop")
                            Exit Sub
                        Else
                            edit_pair_ref = 0
                            Dim index As Integer = Convert.ToInt32(parts("index"))
                            Dim device As Scheduler.Classes.DeviceClass = GetDeviceByRef(pair_ref)
                            If Not device Is Nothing Then
                                Dim pair As VSPair = get_vspair(pair_ref, index)

                                If Not StringIsNullOrEmpty(parts("vsp_value")) Then
                                    ' check if the value exists already
                                    Dim vspairs As VSPair() = device.VSPairs.GetAllPairs()
                                    ' A new value may not match another pair's value. For example,
                                    ' with pairs at 0 and 100, changing 0 to 100 warns and leaves
                                    ' the pair unchanged, while resubmitting 100 for the pair at
                                    ' 100 passes. On rejection the page goes to the device view
                                    ' and Exit Sub skips the refresh.
                                    Dim value As Double = Convert.ToDouble(parts("vsp_value"))
                                    For Each vs In vspairs
                                        ' value exists already
                                        If vs.Value = value AndAlso pair.Value <> value Then
                                            pageCommands.Add("popwarningmessage", "Value already exists. Please delete the current value first or choose a different value.")
                                            pageCommands.Add("newpage", "default?dvref=" & device.HSRef.ToString())
                                            Exit Sub
                                        End If
                                    Next
                                    ' The old value is cleared before the pair is re-keyed. The
                                    ' SetValue at the end then stores it under the new value
                                    ' instead of leaving an entry under each.
                                    device.VSPairs.ClearValue(pair.Value)
                                    pair.Value = value
                                End If

                                If Not StringIsNullOrEmpty(parts("vsp_status")) Then
                                    pair.Status = parts("vsp_status")
                                End If


                                If Not StringIsNullOrEmpty(parts("vsp_control_use")) Then
                                    ' The string is converted to the enum through its number, so a
                                    ' non-numeric value throws and the edit stops, with the error
                                    ' logged to the console.
                                    pair.ControlUse = CType(parts("vsp_control_use"), ePairControlUse)
                                End If

                                If Not StringIsNullOrEmpty(parts("vsp_row")) Then
                                    pair.Render_Location.Row = CType(parts("vsp_row"), Integer)
                                End If

                                If Not StringIsNullOrEmpty(parts("vsp_column")) Then
                                    pair.Render_Location.Column = CType(parts("vsp_column"), Integer)
                                End If

                                If Not StringIsNullOrEmpty(parts("vsp_column_span")) Then
                                    pair.Render_Location.ColumnSpan = CType(parts("vsp_column_span"), Integer)
                                End If


                                If Not StringIsNullOrEmpty(parts("vsp_control_status")) Then
                                    ' The status/control type is changed only on devices below
                                    ' Version 4. Newer devices ignore "vsp_control_status".
                                    If device.Version < 4 Then
                                        device.VSPairs.ChangePairStatusControl(pair, CType(parts("vsp_control_status"), ePairStatusControl))
                                    End If
                                End If

                                ' A range is keyed by its start, so changing the start clears the
                                ' old entry and sets the pair again. The end is only changed on
                                ' the object and needs no re-key.
                                If Not StringIsNullOrEmpty(parts("vsp_range_start")) Then
                                    device.VSPairs.ClearValue(pair.RangeStart)
                                    pair.RangeStart = Convert.ToDouble(parts("vsp_range_start"))
                                    device.VSPairs.SetValue(pair)
                                End If

                                If Not StringIsNullOrEmpty(parts("vsp_range_end")) Then
                                    pair.RangeEnd = Convert.ToDouble(parts("vsp_range_end"))
                                End If

                                ' The final SetValue writes all remaining edits back under the
                                ' pair's current key before the device is saved.
                                device.VSPairs.SetValue(pair)
                                SaveDevice(device)
                                SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Devices, 0, pair_ref, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Device Value Status Changed")
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Console.WriteLine("Error in DevpropPost edit_pair: " & ex.Message)
                End Try

                'Add a refresh page command
                pageCommands.Add("REFRESH", "TRUE")
            ' A posted "childrefnote" directs the note to that feature instead of the page's
            ' device. The refresh is queued only when the note actually changed.
            Case "edit_notes"
                Try
                    Dim note As String = parts("device_note")
                    If note IsNot Nothing Then
                        Dim device As Scheduler.Classes.DeviceClass
                        If Not StringIsNullOrEmpty(parts("childrefnote")) Then
                            device = GetDeviceByRef(Convert.ToInt32(parts("childrefnote")))
                        Else
                            device = GetDeviceByRef(dRef)
                        End If

                        If Not device Is Nothing Then
                            If (device.HSUserNote <> note) Then
                                device.HSUserNote = note

                                'Add a refresh page command
                                pageCommands.Add("REFRESH", "TRUE")
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            ' The note text goes back through RawData instead of a page command. The client can
            ' then read it directly without a page reload.
            Case "update_note_text"
                Try
                    Dim usernote As String = device_prop(parts("refid"), "usernote")
                    RawData = usernote
                Catch ex As Exception

                End Try
            ' A posted "childref" targets a feature instead of the page's device and sets fromtab,
            ' which decides where the browser goes after the save. Each field is applied only when
            ' present and different. An absent field stays Nothing after ?.Trim and leaves the
            ' property unchanged. A blank field sets the property to an empty string.
            Case "save_device_properties"
                Dim device As Scheduler.Classes.DeviceClass
                Dim fromtab As Boolean
                Try
                    If Not StringIsNullOrEmpty(parts("childref")) Then
                        device = GetDeviceByRef(Convert.ToInt32(parts("childref")))
                        fromtab = True
                    Else
                        device = GetDeviceByRef(dRef)
                    End If

                    If Not device Is Nothing Then
                        Dim name As String = parts("name")?.Trim()
                        Dim location As String = parts("location")?.Trim()
                        Dim location2 As String = parts("location2")?.Trim()
                        Dim vcommand As String = parts("voice_command")?.Trim()
                        Dim usernote As String = parts("usernote")?.Trim()
                        Dim dTypeString As String = parts("device_type_string")?.Trim()
                        Dim fromtab_name As String = parts("fromtab")

                        If Not dTypeString Is Nothing Then
                            If (dTypeString <> device.HSDevice_Type_String) Then
                                device.HSDevice_Type_String = dTypeString
                            End If
                        End If

                        If Not name Is Nothing Then
                            If (name <> device.HSName) Then
                                device.HSName = name
                            End If
                        End If

                        ' The old locations are captured first so that, on a Parent_Root device,
                        ' features sharing the parent's old location follow it. For example,
                        ' renaming the parent's location from "Kitchen" to "Den" moves a feature
                        ' at "Kitchen" to "Den". A feature at "Garage" keeps its location.
                        Dim orig_location = device.HSLocation
                        Dim orig_location2 = device.HSLocation2

                        If Not location Is Nothing Then
                            If (location <> device.HSLocation) Then device.HSLocation = location
                        End If

                        If Not location2 Is Nothing Then
                            If (location2 <> device.HSLocation2) Then device.HSLocation2 = location2
                        End If

                        If device.HSRelationship = Enums.eRelationship.Parent_Root Then
                            If Not device.HSAssociatedDevices Is Nothing AndAlso device.HSAssociatedDevices.Count > 0 Then
                                For Each associated_dRef In device.HSAssociatedDevices
                                    Dim associated As Scheduler.Classes.DeviceClass = GetDeviceByRef(associated_dRef)
                                    If Not associated Is Nothing Then
                                        If location IsNot Nothing AndAlso associated.HSLocation = orig_location Then
                                            If associated.HSLocation <> location Then
                                                associated.HSLocation = location
                                            End If
                                        End If
                                        If location2 IsNot Nothing AndAlso associated.HSLocation2 = orig_location2 Then
                                            If associated.HSLocation2 <> location2 Then
                                                associated.HSLocation2 = location2
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If

                        If Not vcommand Is Nothing Then
                            If (device.HSVoiceCommand <> vcommand) Then
                                device.HSVoiceCommand = vcommand
                            End If
                        End If

                        If Not usernote Is Nothing Then
                            If (device.HSUserNote <> usernote) Then
                                device.HSUserNote = usernote
                            End If
                        End If

                        ' Each value is a single power-of-two bit, and the whole posted collection
                        ' goes to every call. Only a form that carries the flags (it posts "misc_")
                        ' changes them.
                        If parts("misc_") IsNot Nothing Then
                            SetClearDvMisc(device, 512, parts)
                            SetClearDvMisc(device, 1024, parts)
                            SetClearDvMisc(device, 8388608, parts)
                            SetClearDvMisc(device, 4194304, parts)
                            SetClearDvMisc(device, 8192, parts)
                            SetClearDvMisc(device, 2097152, parts)
                            SetClearDvMisc(device, 32, parts)
                            SetClearDvMisc(device, 128, parts)
                            SetClearDvMisc(device, 1048576, parts)
                            SetClearDvMisc(device, 4096, parts)
                            SetClearDvMisc(device, 8, parts)
                        End If

                        'User Access
                        Dim user_list As New ArrayList
                        ' Each non-empty "user_" field adds the name that follows the prefix.
                        ' After every addition, a list containing "Any" is reduced to just "Any".
                        ' So user_bob plus user_Any always ends as "Any", whatever order they
                        ' arrive in.
                        For i As Integer = 0 To parts.Count - 1
                            Dim k = parts.GetKey(i)
                            If Not k Is Nothing Then
                                Dim v = parts.Item(k)
                                If Not StringIsNullOrEmpty(v) Then
                                    v = v.Trim()
                                    If k.StartsWith("user_") Then
                                        user_list.Add(k.Substring(5))
                                    End If
                                    If user_list.Contains("Any") Then
                                        user_list.Clear()
                                        user_list.Add("Any")
                                    End If
                                End If
                            End If
                        Next
                        Dim new_user_list = String.Join("|", user_list.ToArray())
                        ' An empty list leaves HSUserAccess as it is, so clearing every user
                        ' checkbox does not save an empty access list. A change raises a config
                        ' change event for the device.
                        If new_user_list <> "" Then
                            If Not device.HSUserAccess = new_user_list Then
                                device.HSUserAccess = new_user_list
                                SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Devices, 0, device.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "User Access List Modified")
                            End If
                        End If

                        'Linked device
                        If Not StringIsNullOrEmpty(parts("select_linked_device")) Then
                            Try
                                ' -1 unlinks the device and raises "Linked Device Removed" only if
                                ' a link was set. A positive id sets a new link. 0 and other
                                ' negatives are ignored. A non-numeric value is swallowed here and
                                ' does not stop the rest of the save.
                                Dim linkedDeviceId As Integer = Convert.ToInt32(parts("select_linked_device"))
                                If linkedDeviceId = -1 Then
                                    ' Remove the current linked device if set
                                    If device.HSLinkedDevice <> 0 Then
                                        device.HSLinkedDevice = 0
                                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Devices, 0, device.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Linked Device Removed")
                                    End If
                                ElseIf linkedDeviceId > 0 AndAlso device.HSLinkedDevice <> linkedDeviceId Then
                                    device.HSLinkedDevice = linkedDeviceId
                                    SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Devices, 0, device.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Changed, "Linked Device Added")
                                End If
                            Catch ex As Exception

                            End Try
                        End If

                        ' History
                        Try
                            ' The history mode is accepted only as an integer from 0 to 3.
                            ' Anything else is ignored. The day and interval overrides are passed
                            ' with the device's current values as the second argument. A failure
                            ' is logged to the monitor and the save continues.
                            If parts("history_mode") IsNot Nothing Then
                                Dim modeRaw As Integer
                                If Integer.TryParse(parts("history_mode").Trim(), modeRaw) AndAlso modeRaw >= 0 AndAlso modeRaw <= 3 Then
                                    If CInt(device.HistoryMode) <> modeRaw Then device.HistoryMode = CType(modeRaw, eDeviceHistoryMode)
                                End If
                            End If
                            Dim historyDays As Integer = ParseHistoryOverride(parts("history_days"), device.HistoryDaysToKeep)
                            If device.HistoryDaysToKeep <> historyDays Then
                                device.HistoryDaysToKeep = historyDays
                            End If
                            Dim historyMinInterval As Integer = ParseHistoryOverride(parts("history_min_interval_ms"), device.HistoryMinIntervalMs)
                            If device.HistoryMinIntervalMs <> historyMinInterval Then
                                device.HistoryMinIntervalMs = historyMinInterval
                            End If
                        Catch ex As Exception
                            WriteMon("Error", "Exception saving the history settings for " & device.HSRef.ToString & ": " & ex.Message)
                        End Try

                        ' Categories, only from a form that carries them (it posts "category_")
                        If parts("category_") IsNot Nothing Then gCategories.RemoveAllCategoriesFromDevice(device.HSRef)
                        ' When the form posts the "category_" key, all of the device's categories
                        ' are removed first. Every non-empty "category_*" value is then added back
                        ' as a category name, so the checked boxes become the whole set. Without
                        ' that key, posted categories are only added.
                        For i As Integer = 0 To parts.Count - 1
                            Dim k = parts.GetKey(i)
                            If Not k Is Nothing Then
                                Dim v = parts.Item(k)
                                If Not StringIsNullOrEmpty(v) Then
                                    v = v.Trim()
                                    If k.StartsWith("category_") Then
                                        gCategories.AddCategoryToDevice(device.HSRef, v)
                                    End If
                                End If
                            End If
                        Next

                        ' The device is saved once, after all property, access, link, history and
                        ' category edits.
                        SaveDevice(device)
                    End If

                    ' Without childref, the browser returns to the device list. With childref and
                    ' fromtab=featureslist, it goes to a features tab: the device's own when
                    ' HSRelationship is 2, otherwise that of the first associated device.
                    If Not fromtab = True Then
                        pageCommands.Add("newpage", "devices.html")
                    Else
                        Try
                            If Not parts.Item("fromtab") Is Nothing AndAlso parts("fromtab") = "featureslist" Then
                                If device.HSRelationship = 2 Then
                                    pageCommands.Add("newpage", "devices.html?ref=" & device.HSRef.ToString & "&subpage=devprop&tab=features")
                                Else
                                    pageCommands.Add("newpage", "devices.html?ref=" & device.HSAssociatedDevices(0).ToString & "&subpage=devprop&tab=features")
                                End If
                            Else
                                pageCommands.Add("newpage", "devices.html")
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception
                    ' The logged line number comes from the first frame of the exception's stack
                    ' trace. It reads 0 when no debug symbols are available.
                    Dim trace As New StackTrace
                    trace = New StackTrace(ex, True)
                    WriteMon(ELogType.Error, "HomeSeer", "Error saving device settings: " & ex.Message & " Line: " & trace.GetFrame(0).GetFileLineNumber.ToString)
                End Try
            Case "cancel"
                pageCommands.Add("newpage", "devices.html")
            ' The device is deleted only when found, but the list reload, the navigation and the
            ' Deleted config change event run either way, using the posted ref.
            Case "delete"
                Try
                    Dim device As Scheduler.Classes.DeviceClass = GetDeviceByRef(dRef)
                    If (Not device Is Nothing) Then
                        hsiface.DeleteDevice(Convert.ToInt32(dRef))
                    End If
                    '...now, refetch device list from HS
                    functions.devices(sort_mode_current, True)
                    pageCommands.Add("newpage", "devices.html")
                    SaveDevice(device)
                    SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Devices, 0, dRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Deleted, "Device Device")
                Catch
                End Try
            ' The first associated device is used as the parent. If the parent has exactly one
            ' associated device, the deletion is refused with a warning.
            Case "delete_child"
                Try
                    Dim device As Scheduler.Classes.DeviceClass = GetDeviceByRef(CInt(parts("childref")))
                    ' The navigation command is queued before the delete, and the list reload runs
                    ' after it. When fromtab=featureslist, the browser returns to the parent's
                    ' features tab; otherwise it returns to the device list.
                    If GetDeviceByRef(device.HSAssociatedDevices(0)).HSAssociatedDevices.Count = 1 Then
                        pageCommands.Add("popwarningmessage", "Cannot delete the last feature!")
                    Else
                        If Not device Is Nothing Then
                            If Not parts.Item("fromtab") Is Nothing AndAlso parts("fromtab") = "featureslist" Then
                                pageCommands.Add("newpage", "devices.html?ref=" & device.HSAssociatedDevices(0).ToString & "&subpage=devprop&tab=features")
                            Else
                                pageCommands.Add("newpage", "devices.html")
                            End If
                            hsiface.DeleteDevice(Convert.ToInt32(parts("childref")))
                            functions.devices(sort_mode_current, True)
                        End If
                    End If
                Catch
                End Try
        End Select
    End Sub

#End Region

End Class
End Namespace
