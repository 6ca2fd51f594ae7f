' Handles a postback from the events page: each posted form field is mapped to an event and one of
' its controls, the change is applied to the in-memory event and usually persisted, and HTML
' fragments (divToUpdate) and client commands (pageCommands) are queued for the browser. A first
' pass over the fields only looks for an event-level Delete request. A second pass does the real
' work one field at a time; a failure on a field is logged and the loop carries on. After both
' passes the method may add a duplicate-name warning and a delete confirmation dialog. Confirming
' that dialog posts a Yes_Delete_ field back into this same method, which then removes the event
' and returns at once.
#Region "Imports"
Imports System.Text
Imports Scheduler.Classes
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu
Imports SyvoNia.AlvoTra
#End Region

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits clsPageBuilder


#Region "Post Function Processing"
    ''' <summary>
    ''' Returns True only when an event was deleted or the delete confirmation dialog was queued.
    ''' Every other path falls through to False, including paths that changed and saved an event.
    ''' Parts is the posted name/value collection, Data is not read here, and state supplies the
    ''' user name passed to the group renderers.
    ''' </summary>
    Private Function postBackProc_Events(ByRef Parts As System.Collections.Specialized.NameValueCollection, ByRef Data As String, ByRef state As StateObject) As Boolean
        ' A missing or empty collection is rejected before any pass runs, so nothing is queued for
        ' the client.
        If Parts Is Nothing Then Return False
        If Parts.Count < 1 Then Return False

        ' key and value are shared by both passes and are reassigned for each field.
        Dim key As String = ""
        Dim value As String = ""

        ' dup_count counts EventName fields whose name appears more than once in the event's
        ' group. dup_events keeps each such name once because SortedList rejects a second Add of
        ' the same key, so the warning lists the names sorted and without repeats.
        Dim dup_count As Integer = 0
        Dim dup_events As New SortedList

        ' RefForDeletion stays 0 unless the pre-scan finds a delete. The dialog at the end needs
        ' both DeleteFound and a ref above zero.
        Dim DeleteFound As Boolean = False
        Dim RefForDeletion As Integer
        If Parts IsNot Nothing Then
            If Parts.Count > 0 Then
#Region "Pre-Scan Bulk Processing"
                'quick pre-scan for efficiency, may miss bulk overwrites, we are looking for delete event command and group overwrites.
                For index As Integer = 0 To Parts.Count - 1
                    ' Parts(key) returns every value posted under one key joined by commas, so a
                    ' repeated field arrives as one combined string.
                    key = Parts.GetKey(index)
                    value = Parts(key).Trim
                    If StringIsNullOrEmpty(key) Then Continue For
                    ' Any exception while decoding a field in the pre-scan is swallowed, so a bad
                    ' field cannot stop the search for a delete.
                    Try
                        ' The "id" field carries no event control and is skipped in both passes.
                        If key.Trim = "id" Then Continue For
                        Dim info As EventWebControlInfo = Util_Get_Control_Info(key.Trim)
                        If info.Decoded Then
                            Dim name_or_id As String = info.Name_or_ID
                            ' The pre-scan reacts only to the "Delete" name; every other control
                            ' waits for the main pass.
                            Select Case name_or_id
                                Case "Delete"
                                    'quick pre-scan for efficiency.
                                    'we are looking for delete event command and group overwrites.
                                    If info.EventTriggerGroupID < 0 And info.TriggerORActionID < 0 Then
                                        ' A Delete control counts as a whole-event delete only
                                        ' when both the trigger group id and the trigger/action id
                                        ' are negative; with either id non-negative it is ignored
                                        ' here. If several events qualify, the last one seen is
                                        ' the one offered for deletion.
                                        DeleteFound = True
                                        RefForDeletion = info.EvRef
                                    End If
                            End Select
                        End If
                    Catch ex As Exception

                    End Try
                Next
#End Region

                ' A field is acted on only when its key is neither empty nor "id", it decodes, its
                ' EvRef is above zero and the event manager returns an event for that ref. Any
                ' other field is passed over without a message.
                For index As Integer = 0 To Parts.Count - 1
                    key = Parts.GetKey(index)
                    If StringIsNullOrEmpty(key) Then Continue For

                    value = Parts(key).Trim
                    Try
#Region "Set vars"
                        value = Parts(key).Trim

                        If key.Trim = "id" Then Continue For
                        Dim info As EventWebControlInfo = Util_Get_Control_Info(key.Trim)

                        If info.Decoded Then
                            If info.EvRef > 0 Then
                                Dim evlocal As EventClass = Nothing
                                Try
                                    ' A failed lookup is treated like a missing event, so the
                                    ' field is skipped rather than logged.
                                    evlocal = EventManager.GetEvent(info.EvRef)
                                Catch ex As Exception
                                    evlocal = Nothing
                                End Try

                                If evlocal IsNot Nothing Then


#End Region

#Region "Note Post Form"
                                    ' Posting "note" opens an edit dialog. Its hidden field
                                    ' action_<ref> with value editnote is what brings the
                                    ' submitted text back to the "action" branch below. Example:
                                    ' for event 12 the dialog posts action_12=editnote together
                                    ' with notetext.
                                    If info.Name_or_ID = "note" Then
                                        'asks for the post form with the current note
                                        Dim s As New StringBuilder
                                        s.Append(clsPageBuilder.FormStart("eventnote", "controlform", "post", ""))
                                        s.Append(AddHidden("action_" & evlocal.evRef.ToString, "editnote"))
                                        s.Append(FormTextArea("", "notetext", evlocal.UserNote, 8, 40, False))
                                        s.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, "Events", "", "Edit Note", "Submit", -1, -1, False, False))
                                        s.Append(clsPageBuilder.FormEnd())

                                        ' The dialog HTML replaces the dyndialog element, and the
                                        ' opendialog command then shows it.
                                        divToUpdate.Add("dyndialog", s.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")
                                    End If

                                    ' An "action" field with value editnote is the submission of
                                    ' the note dialog; any other action value is ignored here.
                                    If info.Name_or_ID = "action" Then
                                        If value.Trim.ToLower = "editnote" Then
                                            'saves the posted note
                                            Dim newvalue As String = Parts("notetext")
                                            ' The note comes from the notetext field, not from
                                            ' value, because value here only carries the editnote
                                            ' marker. The event is then saved and its note icon
                                            ' span redrawn.
                                            evlocal.UserNote = newvalue
                                            DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            divToUpdate.Add("noteimage_" & evlocal.evRef.ToString, Util_BuildUserNoteSpan(evlocal))
                                        End If
                                    End If
#End Region

#Region "Event Revision"
#Region "Delete Options"
                                    ' These checks look at the raw field name, not the decoded
                                    ' name. They run for every field that reaches this point,
                                    ' independently of the Select Case below.
                                    If key.StartsWith("Yes_Delete_") Then
                                        'this is a yes delete from event namevaluecollection of variables, good to go
                                        Dim eval_group_ref As Integer = -1
                                        ' The group is read before the event is removed so it can
                                        ' be checked and redrawn afterwards. An event without a
                                        ' group leaves eval_group_ref at -1, which leads to a full
                                        ' page refresh.
                                        Dim eval_group As String = ""
                                        If evlocal IsNot Nothing Then
                                            If evlocal.EvGroup IsNot Nothing Then
                                                eval_group_ref = evlocal.EvGroup.Ref
                                                eval_group = evlocal.EvGroup.Group
                                            End If
                                        End If

                                        'remove the event, incl. the tab, via divtoupdate
                                        divToUpdate.Add("Event_" & info.EvRef.ToString, "")

                                        'proceed with deletion from memory and db
                                        DoDBConfigItem(DBDoWhat.delete, evlocal, info.EvRef)
                                        ' The database record is deleted before the event leaves
                                        ' the manager. EvGroupChangeCheck is then called with no
                                        ' event and the old group name.
                                        EventManager.RemoveEvent(info.EvRef)
                                        If Not String.IsNullOrEmpty(eval_group) Then EventManager.EvGroupChangeCheck(Nothing, eval_group)

                                        'resetting the group summary
                                        DIV_Refresh_SingleEvent(evlocal)

                                        ' If the old group still holds events, only its slider is
                                        ' redrawn. If it is now empty, or the event had no group,
                                        ' the whole page is refreshed. Example: deleting the only
                                        ' event of group 4 yields an empty list from GetEvents and
                                        ' a REFRESH command.
                                        If eval_group_ref > 0 Then
                                            'resetting the group tab list
                                            'if the group does not exist anymore then reload the current URL
                                            Dim checkevents As List(Of EventClass) = Nothing
                                            checkevents = EventManager.GetEvents(eval_group_ref, "All Types")
                                            If checkevents IsNot Nothing AndAlso checkevents.Count > 0 Then
                                                DIV_Refresh_Group_Events_Slider(eval_group_ref, state.UserName)
                                            Else
                                                'group val
                                                pageCommands.Add("REFRESH", "TRUE")
                                            End If
                                        Else
                                            'group val
                                            pageCommands.Add("REFRESH", "TRUE")
                                        End If
                                        ' Returning here stops processing of the remaining fields,
                                        ' so neither the duplicate warning nor a delete dialog is
                                        ' built in the same post.
                                        Return True
                                    ElseIf key.StartsWith("NoDoNotDelete_") Then
                                        ' Declining the delete redraws the event. The advanced
                                        ' action mode flag defaults to False when there is no user
                                        ' information or the lookup for PageUserName throws.
                                        Dim IsActionModeAdvanced As Boolean
                                        If WebUserInformation IsNot Nothing Then
                                            Try
                                                IsActionModeAdvanced = WebUserInformation.Data(PageUserName).ActionModeAdvanced
                                            Catch ex As Exception
                                                IsActionModeAdvanced = False
                                            End Try
                                        End If

                                        ' The full EntireEvent_<ref> block is re-rendered from the
                                        ' unchanged event.
                                        divToUpdate.Add("EntireEvent_" & info.EvRef.ToString, Content_SingleEvent(evlocal, IsActionModeAdvanced))
                                    End If
#End Region

                                    ' The remaining controls are dispatched on the decoded control
                                    ' name. Each case edits evlocal and usually saves it and
                                    ' redraws the affected part of the page.
                                    Select Case info.Name_or_ID
                                        Case "Copy"
                                            'copy an event
                                            Dim newevent As New EventClass
                                            ' CopyEventClass fills newevent from evlocal. The copy
                                            ' is added to the manager before it is saved, so the
                                            ' database write uses whatever evRef and name the
                                            ' manager leaves on it.
                                            CopyEventClass(newevent, evlocal)
                                            'the event manager will check for the duplicate name and attempt to correct it
                                            EventManager.AddEvent(newevent)
                                            DoDBConfigItem(DBDoWhat.add_modify, newevent, newevent.evRef)
                                            Dim IsActionModeAdvanced As Boolean
                                            If WebUserInformation IsNot Nothing Then
                                                Try
                                                    IsActionModeAdvanced = WebUserInformation.Data(PageUserName).ActionModeAdvanced
                                                Catch ex As Exception
                                                    IsActionModeAdvanced = False
                                                End Try
                                            End If

                                            ' The whole group that received the copy is redrawn,
                                            ' so the new tab appears among its siblings.
                                            divToUpdate.Add("EventsFor_" & newevent.EvGroup.Ref.ToString & "_content", Content_Group_All_Events(newevent.EvGroup.Ref, IsActionModeAdvanced, state.UserName))

                                        Case "EditAll"
                                            ' EditAll flips the eco-mode flag on each post and
                                            ' redraws both the selected slider and the
                                            ' single-event view; this case makes no database
                                            ' write.
                                            If evlocal.MiscCheck(evMISC.ace_EcoMode) Then
                                                evlocal.Misc_Clear(evMISC.ace_EcoMode)
                                            Else
                                                evlocal.Misc_Set(evMISC.ace_EcoMode)
                                            End If
                                            DIV_Refresh_SingleEvent_Slider_Selected(evlocal)
                                            DIV_Refresh_SingleEvent(evlocal)

                                        Case "EventName"
                                            If StringIsNullOrEmpty(value) Then Exit Select

                                            ' The rename goes through the manager, using the
                                            ' event's ref and old name. The save and tab redraw
                                            ' happen only when the trimmed name actually changed.
                                            If evlocal.Name.Trim <> value.Trim Then
                                                EventManager.RenameName(evlocal.evRef, evlocal.Name, value.Trim)
                                                'whether or not the sort order changes is determined in the refresh tab function
                                                DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                                'moved to content for the tab alone
                                                'using the following reload rather than refresh will remove the possibility that
                                                'the sort returned by the event group will not reflect the sort on the web page
                                                divToUpdate.Add("EventTab_" & evlocal.evRef.ToString & "_unsel", Content_Tab_UnSelected_SingleEvent(evlocal))
                                                DIV_Refresh_SingleEvent_Slider_Selected(evlocal)

                                            End If

                                            'allow multiple events of the same name if the same group
                                            Dim checkevents As List(Of EventClass) = EventManager.GetEvents(evlocal.EvGroup.Ref, "All Types")
                                            ' The duplicate check runs even when the name was
                                            ' unchanged. i counts the events in this event's group
                                            ' whose name equals the posted value, this event
                                            ' included, so i above 1 means another event shares
                                            ' the name. Example: if two events are both posted as
                                            ' "Porch" in one request, dup_count reaches 2, but the
                                            ' second Add throws on the duplicate key and is
                                            ' ignored, so "Porch" is listed once.
                                            Dim i As Integer = 0
                                            If checkevents IsNot Nothing Then
                                                If checkevents.Count > 0 Then
                                                    Dim ievent As EventClass
                                                    For Each ievent In checkevents
                                                        If ievent Is Nothing Then Continue For
                                                        If ievent.Name = value Then i += 1
                                                    Next
                                                End If
                                            End If
                                            If i > 1 Then
                                                Try
                                                    dup_count += 1
                                                    dup_events.Add(CType(value, Object), CType(value, Object))
                                                Catch ex As Exception
                                                End Try
                                            End If
                                        ' An empty or unchanged voice command (compared after
                                        ' trimming) is ignored. Otherwise it is stored trimmed,
                                        ' saved, and the unselected tab and selected slider are
                                        ' redrawn.
                                        Case "VoiceCommand"
                                            If StringIsNullOrEmpty(value) Then Exit Select
                                            If evlocal.VoiceCommand.Trim = value.Trim Then Exit Select
                                            evlocal.VoiceCommand = value.Trim
                                            DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            'moved to content for the tab alone
                                            divToUpdate.Add("EventTab_" & evlocal.evRef.ToString & "_unsel", Content_Tab_UnSelected_SingleEvent(evlocal))
                                            DIV_Refresh_SingleEvent_Slider_Selected(evlocal)

                                        Case "EventGroupName"
                                            If StringIsNullOrEmpty(value) Then Exit Select
                                            ' "-1-1" is the drop-down's marker for typing a new
                                            ' group. The event switches to text box mode, the
                                            ' slider is redrawn to show the box, and a client
                                            ' click on EventGroupNameText_<ref> sends its value
                                            ' back through the EventGroupNameText case.
                                            If value.Trim = "-1-1" Then
                                                'switch to text box
                                                evlocal.ReassignGroupTextBoxMode = True

                                                'update the group name control
                                                DIV_Refresh_SingleEvent_Slider_Selected(evlocal)

                                                'in post form exec the function sendupdate('eventgroupnametext_' & evref & be sure to add the unique r value
                                                pageCommands.Add("executefunction", "$('#EventGroupNameText_" & info.EvRef.ToString & "_ID598385').click();")
                                                ' Leaving here skips both the group move and the
                                                ' save at the end of this case.
                                                Exit Select
                                            End If
                                            ' Old name and ref are captured before SetEvGroup,
                                            ' because evlocal.EvGroup reflects the new group
                                            ' afterwards.
                                            If evlocal.EvGroup.Group.Trim = value.Trim Then Exit Select
                                            'this value cannot equal ungrouped, if it does the change should have already been made with the text box
                                            Dim old_group_name As String = evlocal.EvGroup.Group.Trim
                                            Dim old_group_ref As Integer = evlocal.EvGroup.Ref

                                            Dim newgroup As EventGroup = Nothing
                                            Try
                                                ' A lookup failure is treated as "no such group",
                                                ' which sends the value down the branch that creates
                                                ' a new group with the posted name.
                                                newgroup = EventManager.GetEvGroup(value.Trim)
                                            Catch ex As Exception
                                                newgroup = Nothing
                                            End Try

                                            ' With an existing target group, it matters whether
                                            ' the old group still has events. If it does, both
                                            ' group panels, the new group's slider and the page
                                            ' selectors are redrawn without a reload, and the old
                                            ' group's tab is kept open. If the old group became
                                            ' empty, the page is fully refreshed with the new
                                            ' group's tab opened.
                                            If newgroup IsNot Nothing Then
                                                evlocal.SetEvGroup = newgroup.Ref
                                                If EventManager IsNot Nothing Then EventManager.EvGroupChangeCheck(evlocal, old_group_name)

                                                'check to see if the new group has to be created or just added
                                                'new group does not have to be created
                                                '1 event minimum group is guaranteed	
                                                If EventManager.EvGroupInUse(old_group_name) Then
                                                    'do not remove the group yet
                                                    'simply add the tab (newly added to the database) and notify all connected clients of the tab
                                                    divToUpdate.Add("EventsFor_" & old_group_ref.ToString & "_content", Content_Group_All_Events(old_group_ref, False, state.UserName))
                                                    divToUpdate.Add("EventsFor_" & newgroup.Ref.ToString & "_content", Content_Group_All_Events(newgroup.Ref, False, state.UserName))

                                                    'adding the tab also adds the contents and set the evGroupSort properly in the database
                                                    DIV_Refresh_Events_Slider_Selected(newgroup.Group, newgroup.Ref)

                                                    'Capture the situation
                                                    'where this tab was the only event such that a "Tab created moved to group" 
                                                    'results in a move of the sort order if the rest of the group has a lower order
                                                    'Therefore a new sort must be submitted
                                                    '================================================================ Replace with Page Selectors 
                                                    Try
                                                        ' Building the page selectors may throw. That
                                                        ' failure is ignored so the rest of the group move
                                                        ' still reaches the client.
                                                        divToUpdate.Add("EventPageSelectors", GetPage_Selectors())
                                                    Catch ex As Exception
                                                    End Try

                                                    pageCommands.Add("slidingtabopen", "EventsFor_" & old_group_ref.ToString)
                                                Else

                                                    'do not remove the old_group
                                                    'add new group
                                                    'Remove the sliding tab open command for the changed (previously removed) group

                                                    ''FULLREFRESH
                                                    pageCommands.Add("REFRESH", "TRUE")

                                                    pageCommands.Add("slidingtabopen", "EventsFor_" & newgroup.Ref.ToString)
                                                End If
                                            Else
                                                'no group is in place (which indicates a new group to be saved along with post.
                                                newgroup = New EventGroup
                                                ' A new group is built from the posted name and
                                                ' registered with the manager, and its Ref is read
                                                ' after AddGroup. The group becomes TopGroupRef and
                                                ' joins the group selector, then the page is
                                                ' refreshed with its tab opened.
                                                newgroup.Group = value.Trim
                                                EventManager.AddGroup(newgroup)
                                                evlocal.SetEvGroup = newgroup.Ref
                                                If EventManager IsNot Nothing Then EventManager.EvGroupChangeCheck(evlocal, old_group_name)
                                                TopGroupRef = newgroup.Ref

                                                Util_AddToGroupSelector(newgroup.Group)

                                                'redraw the page, but keep focus on the group that contained this event as well as 'the new group

                                                ''FullRefresh
                                                pageCommands.Add("REFRESH", "TRUE")

                                                pageCommands.Add("slidingtabopen", "EventsFor_" & newgroup.Ref.ToString)

                                            End If

                                            ' One save covers whichever group branch ran. Only the
                                            ' "-1-1" and unchanged-group paths exit before it.
                                            DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                        Case "EventGroupNameText"
                                            If StringIsNullOrEmpty(value) Then Exit Select
                                            ' Text box mode is cleared before the equality test,
                                            ' so even a post of the current group name returns the
                                            ' control to drop-down mode.
                                            evlocal.ReassignGroupTextBoxMode = False
                                            If evlocal.EvGroup.Group.Trim = value.Trim Then Exit Select
                                            'this value cannot equal ungrouped, if it does the change should have already been made with the text box
                                            Dim old_group_name As String = evlocal.EvGroup.Group.Trim
                                            Dim old_group_ref As Integer = evlocal.EvGroup.Ref

                                            Dim newgroup As EventGroup = Nothing
                                            Try
                                                newgroup = EventManager.GetEvGroup(value.Trim)
                                            Catch ex As Exception
                                                newgroup = Nothing
                                            End Try

                                            If newgroup IsNot Nothing Then
                                                evlocal.SetEvGroup = newgroup.Ref
                                                If EventManager IsNot Nothing Then EventManager.EvGroupChangeCheck(evlocal, old_group_name)
                                                'check to see if the new group has to be created or just added
                                                'new group does not have to be created
                                                '1 event minimum group is guaranteed	
                                                If EventManager.EvGroupInUse(old_group_name) Then
                                                    ' Unlike the drop-down path, the old group's tab is
                                                    ' closed here, and the new group is added to the
                                                    ' group selector before its tab is opened.
                                                    pageCommands.Add("slidingtabclose", "EventsFor_" & old_group_ref.ToString)
                                                    DIV_Refresh_Events_Slider_Selected(newgroup.Group, newgroup.Ref)

                                                    Util_AddToGroupSelector(newgroup.Group)

                                                    '================================================================ Replace with Page Selectors 
                                                    Try
                                                        divToUpdate.Add("EventPageSelectors", GetPage_Selectors())
                                                    Catch ex As Exception
                                                    End Try

                                                    pageCommands.Add("slidingtabopen", "EventsFor_" & newgroup.Ref.ToString)
                                                Else
                                                    ' The old group is now empty, so a full refresh
                                                    ' replaces the partial redraw.
                                                    pageCommands.Add("REFRESH", "TRUE")
                                                    pageCommands.Add("slidingtabopen", "EventsFor_" & newgroup.Ref.ToString)
                                                End If
                                            Else
                                                'no group is in place (which indicates a new group to be saved along with post.
                                                newgroup = New EventGroup
                                                newgroup.Group = value.Trim
                                                EventManager.AddGroup(newgroup)
                                                evlocal.SetEvGroup = newgroup.Ref
                                                If EventManager IsNot Nothing Then EventManager.EvGroupChangeCheck(evlocal, old_group_name)

                                                TopGroupRef = newgroup.Ref
                                                Util_AddToGroupSelector(newgroup.Group)

                                                pageCommands.Add("REFRESH", "TRUE")
                                                pageCommands.Add("slidingtabopen", "EventsFor_" & newgroup.Ref.ToString)

                                            End If

                                            DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)

                                        Case "TypeSelect"
                                            ' A missing type is normalized to "" so the Trim and
                                            ' ToLower calls below cannot run on Nothing.
                                            If evlocal.sType Is Nothing Then evlocal.sType = ""
                                            ' "-1-1-1" is the marker for entering a new type. The
                                            ' event shows the NewType text box, and a client click
                                            ' on NewType_<ref> posts it back through the NewType
                                            ' case.
                                            If value.Trim = "-1-1-1" Then
                                                'switch to text box
                                                evlocal.ReassignTypeTextBoxMode = True

                                                'update the type control
                                                DIV_Refresh_SingleEvent_Slider_Selected(evlocal)

                                                'in post form exec the function sendupdate('eventgroupnametext_' & evref & be sure to add the unique r value
                                                pageCommands.Add("executefunction", "$('#NewType_" & info.EvRef.ToString & "_ID598385').click();")

                                            ElseIf String.IsNullOrEmpty(value.Trim) And Not String.IsNullOrEmpty(evlocal.sType.Trim) Then
                                                'remove the type
                                                evlocal.sType = ""
                                                ' An empty selection clears a type that was set,
                                                ' then refreshes the slider, the type selector and
                                                ' the page selectors.
                                                DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                                DIV_Refresh_SingleEvent_Slider_Selected(evlocal)
                                                Util_AddToTypeSelector(evlocal.sType)
                                                Try
                                                    divToUpdate.Add("EventPageSelectors", GetPage_Selectors())
                                                Catch ex As Exception
                                                End Try

                                            ElseIf evlocal.sType.Trim.ToLower = value.Trim.ToLower Then
                                                'no change
                                            Else
                                                'let me see if this is a valid type
                                                'if so, get the type to add
                                                'after checking add it as a type (if not in the type listing).
                                                'assign this event to that type
                                                For Each itmp As HomeSeerAPI.Pair In EventManager.TypeList
                                                    ' The posted value is matched against each Pair's
                                                    ' Value, and the event stores that Pair's Name, so
                                                    ' the drop-down's option values act as keys. If no
                                                    ' Pair matches, the type is left as it was and
                                                    ' nothing is saved. The "no change" test above
                                                    ' compares the current type with the posted value
                                                    ' ignoring case.
                                                    If Not StringIsNullOrEmpty(itmp.Name) AndAlso Not StringIsNullOrEmpty(itmp.Value) Then
                                                        If itmp.Value.Trim = value Then
                                                            evlocal.sType = itmp.Name.Trim
                                                            Util_AddToTypeSelector(evlocal.sType)
                                                            Try
                                                                divToUpdate.Add("EventPageSelectors", GetPage_Selectors())
                                                            Catch ex As Exception

                                                            End Try
                                                            DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                                            DIV_Refresh_SingleEvent_Slider_Selected(evlocal)
                                                            Exit For
                                                        End If
                                                    End If
                                                Next
                                            End If

                                        Case "NewType"
                                            If StringIsNullOrEmpty(value) Then Exit Select

                                            '1 This control is a text box, so get the control info (value.trim)
                                            evlocal.ReassignTypeTextBoxMode = False

                                            ' Text box mode is cleared before this test, so
                                            ' posting the current type still returns the control
                                            ' to the drop-down. Unlike TypeSelect, the typed text
                                            ' is stored directly as the type, and the comparison
                                            ' is case-sensitive.
                                            If evlocal.sType.Trim = value.Trim Then Exit Select
                                            evlocal.sType = value.Trim 'Prevents losing type and type code of an event.
                                            DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            Util_AddToTypeSelector(evlocal.sType)

                                            Try
                                                divToUpdate.Add("EventPageSelectors", GetPage_Selectors())
                                            Catch ex As Exception

                                            End Try

                                            Dim IsActionModeAdvanced As Boolean
                                            If WebUserInformation IsNot Nothing Then
                                                Try
                                                    IsActionModeAdvanced = WebUserInformation.Data(PageUserName).ActionModeAdvanced
                                                Catch ex As Exception
                                                    IsActionModeAdvanced = False
                                                End Try
                                            End If

                                            ' The whole group is redrawn, then a client click on
                                            ' the event's tab span reopens this event inside the
                                            ' rebuilt content.
                                            divToUpdate.Add("EventsFor_" & evlocal.EvGroup.Ref.ToString & "_content", Content_Group_All_Events(evlocal.EvGroup.Ref, IsActionModeAdvanced, state.UserName))
                                            pageCommands.Add("executefunction", "$('#EventTab_" & info.EvRef.ToString & "_span').click();")

                                        Case "Run"
                                            'manual exec of a event
                                            WriteMon("Event", "Event " & EventName(info.EvRef) & " triggered by the event page 'Run' button.")

                                            'Execute Event
                                            Dim eval_new As New clsEventTriggerEval_MANUAL
                                            ' The event is not run here. A manual trigger
                                            ' evaluation carrying its ref and the current time is
                                            ' handed to TriggerEvalEnqueue, after the run is
                                            ' written to the monitor log.
                                            eval_new.evRef = info.EvRef
                                            eval_new.TimeVal = Now
                                            TriggerEvalEnqueue(eval_new)

                                        Case "Disable"
                                            ' Disable and Enable each set or clear the same flag,
                                            ' save the event and redraw the selected slider.
                                            evlocal.Misc_Set(evMISC.DisableAllSubEvents)
                                            DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            DIV_Refresh_SingleEvent_Slider_Selected(evlocal)

                                        Case "Enable"
                                            evlocal.Misc_Clear(evMISC.DisableAllSubEvents)
                                            DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            DIV_Refresh_SingleEvent_Slider_Selected(evlocal)

                                        Case "Delete"
                                            If info.EventTriggerGroupID < 0 And info.TriggerORActionID < 0 Then
                                                'handled by the pre-scan, the delete confirmation dialog is built after processing
                                            End If
                                        Case "OptionDelayRetrigger"
                                            Try
                                                Dim time_ts As TimeSpan
                                                ' The posted text is parsed as a TimeSpan and stored
                                                ' in whole seconds. Example: "00:05:00" gives 300.
                                                ' If parsing fails, the delay keeps its old value
                                                ' but the event is still saved. A span above about
                                                ' 24,855 days overflows CInt, and the Catch then
                                                ' skips the save.
                                                If TimeSpan.TryParse(value, time_ts) Then
                                                    evlocal.Retrigger_Delay = CInt(time_ts.TotalSeconds)
                                                End If

                                                DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            Catch ex As Exception
                                                'do not change the existing setting if the provided value can not be converted to seconds
                                            End Try
                                        Case "OptionPriorityEvent"
                                            ' Each Option checkbox posts "checked" or "unchecked".
                                            ' Any other value leaves both the flag and the saved
                                            ' record untouched.
                                            If value.Trim = "checked" Then
                                                evlocal.Misc_Set(evMISC.ace_Priority)
                                                DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            ElseIf value.Trim = "unchecked" Then
                                                evlocal.Misc_Clear(evMISC.ace_Priority)
                                                DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            End If
                                        Case "OptionIncludePF"
                                            If value.Trim = "checked" Then
                                                evlocal.Misc_Set(evMISC.ace_OR_IsPreferred)
                                                DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            ElseIf value.Trim = "unchecked" Then
                                                evlocal.Misc_Clear(evMISC.ace_OR_IsPreferred)
                                                DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            End If
                                        Case "OptionVoiceCommand"
                                            If value.Trim = "checked" Then
                                                evlocal.Misc_Set(evMISC.ace_VoiceCommand)
                                                DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            ElseIf value.Trim = "unchecked" Then
                                                evlocal.Misc_Clear(evMISC.ace_VoiceCommand)
                                                DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            End If
                                        Case "OptionDeleteAfterTrigger"
                                            If value.Trim = "checked" Then
                                                evlocal.Misc_Set(evMISC.ace_Delete_After_Trigger)
                                                DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            ElseIf value.Trim = "unchecked" Then
                                                evlocal.Misc_Clear(evMISC.ace_Delete_After_Trigger)
                                                DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            End If
                                        Case "OptionNoLog"
                                            If value.Trim = "checked" Then
                                                evlocal.Misc_Set(evMISC.Execute_NoLog)
                                                DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            ElseIf value.Trim = "unchecked" Then
                                                evlocal.Misc_Clear(evMISC.Execute_NoLog)
                                                DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            End If

                                        Case "OptionSecurity"
                                            If value.Trim = "checked" Then
                                                evlocal.Misc_Set(evMISC.Admin_Can_Edit)
                                                DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            ElseIf value.Trim = "unchecked" Then
                                                evlocal.Misc_Clear(evMISC.Admin_Can_Edit)
                                                DoDBConfigItem(DBDoWhat.add_modify, evlocal, evlocal.evRef)
                                            End If
                                        Case "EventTab"
                                            'do nothing if not a 'tab open situation
                                            If value = "tab_open" Then
                                                'try to pick up tab creation here. 
                                                Dim tmp_event As EventClass = EventManager.GetEvent(info.EvRef)
                                                ' On a tab_open post for an event whose name still
                                                ' begins with "New Event", a click on its EventName
                                                ' control puts the name straight into edit mode.
                                                If tmp_event IsNot Nothing Then
                                                    If tmp_event.Name.StartsWith("New Event") Then
                                                        'the tab was just created
                                                        'set the tab as currently being edited
                                                        pageCommands.Add("executefunction", "$('#EventName_" & info.EvRef.ToString & "_ID598385').click();")
                                                    End If
                                                End If


                                            End If

                                    End Select
                                End If
                            End If
                        End If

#End Region
                    Catch ex As Exception
                        ' A failure on one field is logged with the Erl() value and the exception
                        ' message, and the loop moves on to the next field. Changes already
                        ' applied from earlier fields in the same post stay in place.
                        WriteMon("Error", "Exception in post processing (Events-" & Erl() & ") of the Events page: " & ex.Message)
                    End Try
                Next

                ' Each duplicate name is appended with a line break, in the SortedList's order, to
                ' build a single popup message.
                If dup_count > 0 Then
                    Dim sEventList As String = ""
                    For Each ielem As Object In dup_events
                        ' Enumerating a SortedList yields DictionaryEntry items, and Value holds
                        ' the name.
                        Dim de As DictionaryEntry = CType(ielem, DictionaryEntry)
                        sEventList &= de.Value & vbCrLf
                    Next
                    pageCommands.Add("popmessage", "A duplicate event name was detected, event names should be unique. Name(s): " & sEventList)
                End If
                ' Reached only when no Yes_Delete_ field returned earlier. The dialog carries a
                ' hidden Yes_Delete_<ref> field, so pressing Ok posts it back and the Yes_Delete_
                ' branch of the main pass deletes the event.
                If DeleteFound And RefForDeletion > 0 Then
                    'delete event dialog
                    Dim s As New StringBuilder
                    s.Append(clsPageBuilder.FormStart("eventdelate", "controlform", "post", ""))
                    s.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PageName, "", "Delete Event", "Ok", -1, -1, True, False))
                    s.Append("<input  name='Yes_Delete_" & RefForDeletion.ToString & "' value='Yes' type='hidden'>")
                    s.Append("Do you wish to permanently delete this event?")
                    s.Append(clsPageBuilder.FormEnd())

                    divToUpdate.Add("dyndialog", s.ToString)
                    pageCommands.Add("opendialog", "dyndialog")
                    ' Returning True here marks the post as handled by the delete dialog.
                    Return True

                End If
            End If
        End If

        ' Reached when no delete happened and no dialog was queued, even if other fields changed
        ' and saved events.
        Return False
    End Function

#End Region
End Class
End Namespace
