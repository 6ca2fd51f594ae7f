' Handles actions posted from the events page. The posted string is parsed into name/value pairs,
' and its "action" value picks one branch that changes settings, filters, events or groups through
' EventManager and the shared functions lists. Each branch reports its result only by adding
' entries to pageCommands: a REFRESH flag, a newpage address or a popwarningmessage text. RunEvent
' queues a manual trigger evaluation for an event. The two DIV helpers either ask for a full
' refresh or render an include template into divToUpdate. Nearly every branch has an empty Catch,
' so a failure keeps whatever commands were already added and adds no more.
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits clsPageBuilder

    ''' <summary>
    ''' The querystring is a URL-encoded body such as action=checkbox&amp;name=X&amp;checked=true.
    ''' An action that matches no Case adds nothing to pageCommands.
    ''' </summary>
    Private Sub EventsPost(ByRef state As Scheduler.StateObject, querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = Nothing
        ' A key missing from the body reads as Nothing from the collection, so a missing action
        ' matches none of the string cases below.
        parts = System.Web.HttpUtility.ParseQueryString(querystring)

        Select Case parts("action")
            Case "checkbox"
                Try
                    Dim checkbox_name As String = ""
                    checkbox_name = parts("name")

                    If Not StringIsNullOrEmpty(checkbox_name) Then
                        ' Any value other than "true", including a missing one, stores False for
                        ' the setting.
                        If parts("checked") = "true" Then
                            SettingsManager.setVar("Settings", checkbox_name, True, True)
                        Else
                            SettingsManager.setVar("Settings", checkbox_name, False, True)
                        End If

                        ' The refresh is only asked for when a setting name was supplied.
                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Catch ex As Exception

                End Try
            Case "save_group_filter"
                Try
                    Dim selected_groups() As String
                    ' Splitting "12,,7" gives "12", "" and "7", and the empty entry is skipped
                    ' below, so the filter ends up holding "12" and "7". If selected_groups is
                    ' missing, Split is called on Nothing and throws, so the filter is left as it
                    ' was and no refresh is added.
                    selected_groups = parts("selected_groups").Split(",")
                    If selected_groups IsNot Nothing Then
                        ' The list is cleared first so that the posted selection replaces the old
                        ' filter instead of being merged into it.
                        functions.selected_group_filter.Clear()

                        For Each s As String In selected_groups
                            If Not StringIsNullOrEmpty(s) Then
                                functions.selected_group_filter.Add(s)
                            End If
                        Next
                    End If

                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception

                End Try
            Case "reset_group_filter"
                Try
                    functions.selected_group_filter.Clear()
                    pageCommands.Add("REFRESH", "TRUE")

                Catch ex As Exception

                End Try
            Case "save_device_references"
                Try
                    ' The value is stored as posted, without any conversion to a number.
                    Dim dv_ref As String = parts("value")

                    'For now only allow one device ref per event
                    functions.selected_referencing_devices.Clear()
                    functions.selected_referencing_devices.Add(dv_ref)

                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception

                End Try
            Case "reset_device_references"
                Try
                    functions.selected_referencing_devices.Clear()
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception

                End Try
            Case "copy_event"
                Try
                    ' Convert.ToInt32 turns a missing ref into 0, while text that is not a number
                    ' throws, so nothing is copied and no page is opened.
                    Dim original_evref As Integer = Convert.ToInt32(parts("ref"))

                    Dim ev As EventClass = EventManager.GetEvent(original_evref)
                    Dim new_ev As EventClass = New EventClass
                    Global_Lists.CopyEventClass(new_ev, ev)

                    EventManager.AddEvent(new_ev, True)
                    ' The new page opens the copy in the event subpage, reading its evRef after
                    ' AddEvent, and passes editname_from_copy=true and source=events through as
                    ' query flags.
                    pageCommands.Add("newpage", "events.html?ref=" & new_ev.evRef.ToString & "&subpage=event.html&editname_from_copy=true&source=events")

                Catch ex As Exception

                End Try
            Case "show_group_conditions"
                Try
                    ' The groupid is put into the address as posted, so a missing value gives
                    ' "group_conditions.html?ref=".
                    pageCommands.Add("newpage", "group_conditions.html?ref=" & parts("groupid"))
                Catch ex As Exception

                End Try
            Case "show_group_actions"
                Try
                    pageCommands.Add("newpage", "group_actions.html?ref=" & parts("groupid"))
                Catch ex As Exception

                End Try
            Case "enable_event"
                Try

                    Try
                        ' The event is looked up a second time on the next line to read its group,
                        ' so the reloaded page shows the group the event belongs to.
                        EventManager.GetEvent(Convert.ToInt32(parts("ref"))).Misc_Clear(evMISC.Disabled)
                        Dim x As Integer = EventManager.GetEvent(Convert.ToInt32(parts("ref"))).EvGroup.Ref
                        pageCommands.Add("newpage", "events.html?grpref=" & x.ToString)

                    Catch ex As Exception

                    End Try


                Catch ex As Exception

                End Try

            Case "disable_event"
                Try
                    ' Setting the Disabled flag mirrors enable_event, and it reloads the same
                    ' group's list.
                    EventManager.GetEvent(Convert.ToInt32(parts("ref"))).Misc_Set(evMISC.Disabled)
                    Dim x As Integer = EventManager.GetEvent(Convert.ToInt32(parts("ref"))).EvGroup.Ref
                    pageCommands.Add("newpage", "events.html?grpref=" & x.ToString)

                Catch ex As Exception

                End Try

            Case "delete_event"
                'delete the event
                Dim keep_group As Integer
                Try
                    Dim evRef As Integer = Convert.ToInt32(parts("ref"))
                    Dim event_getting_deleted As EventClass = EventManager.GetEvent(evRef)

                    ' The group ref is captured before RemoveEvent runs, while the event object is
                    ' still available.
                    If event_getting_deleted IsNot Nothing Then keep_group = event_getting_deleted.EvGroup.Ref
                    EventManager.RemoveEvent(evRef)
                Catch ex As Exception

                End Try
                ' This sits outside the Try, so the redirect is added even when the lookup or the
                ' removal throws.
                pageCommands.Add("newpage", "events.html?grpref=" & keep_group.ToString)
            Case "edit_group"
                Try

                    Dim newName As String = parts("newgroupname")
                    ' A groupid that is not a number throws before the name check, so no warning
                    ' is shown.
                    Dim grp_id As Integer = Convert.ToInt32(parts("groupid"))

                    'make sure group name is at least 1 character
                    If StringIsNullOrEmpty(newName) Then
                        pageCommands.Add("popwarningmessage", "No group name was entered!")
                    Else
                        ' An unknown group id falls through without adding any page command.
                        Dim grp As EventGroup = EventManager.GetEvGroup(grp_id)
                        If grp IsNot Nothing Then
                            EventManager.RenameGroup(grp.Ref, newName)
                            pageCommands.Add("REFRESH", "TRUE")
                        End If
                    End If

                Catch ex As Exception

                End Try
            Case "delete_group"
                Try
                    ' Ids of 0 or less skip the whole branch, and a missing value converts to 0.
                    Dim groupid As Integer = Convert.ToInt32(parts("groupid_delete"))
                    If groupid > 0 Then
                        ' "All Types" is passed so that the lookup returns the group's events
                        ' without a type filter.
                        Dim evts As List(Of EventClass) = EventManager.GetEvents(groupid, "All Types")
                        If evts IsNot Nothing AndAlso evts.Count > 0 Then
                            Try
                                For Each ev As EventClass In evts
                                    If ev IsNot Nothing Then
                                        EventManager.RemoveEvent(ev.evRef)
                                    End If
                                Next

                                ' REFRESH is only added when the group had at least one event and
                                ' the removal loop finished.
                                pageCommands.Add("REFRESH", "TRUE")

                            Catch ex As Exception

                            End Try

                        End If

                        EventManager.GetEvGroup(groupid)
                    End If
                Catch ex As Exception

                End Try
            Case "new_group"
                Try
                    Dim newGroup As String = parts("groupname")

                    'make sure user entered something before contiuing
                    If StringIsNullOrEmpty(newGroup) Then
                        pageCommands.Add("popwarningmessage", "No group name was entered!")
                    Else
                        ' Here the group is looked up by name, while edit_group looks it up by
                        ' numeric id.
                        Dim grp As EventGroup = EventManager.GetEvGroup(newGroup)

                        If grp IsNot Nothing Then
                            pageCommands.Add("popwarningmessage", "Group name already exists, please choose a different name.")
                        Else
                            grp = New EventGroup()
                            grp.Group = newGroup

                            EventManager.AddGroup(grp)

                            If grp IsNot Nothing Then
                                'add dummy event/trigger to group
                                Dim ev As EventClass = New EventClass()
                                ev.evRef = EventManager.GenEvRef
                                ev.SetEvGroup = grp.Ref
                                ev.sType = ""
                                ev.Name = EventManager.MakeNameUnique("New Event")
                                ev.Misc_Clear(evMISC.showAdvanced)
                                If gNewEventDisabled Then ev.Misc_Set(evMISC.Disabled)

                                Dim mt As EvTrig_MANUAL = New EvTrig_MANUAL
                                ' Only showAdvanced is set on this trigger; the trigger in
                                ' new_event also sets showEventBuilder.
                                mt.Misc_Set(evTrigMISC.showAdvanced)

                                ev.Triggers.Add(mt)

                                EventManager.AddEvent(ev, True)
                            End If


                            pageCommands.Add("REFRESH", "TRUE")
                        End If
                    End If

                Catch ex As Exception

                End Try
            Case "new_event"
                Try
                    Dim groupid As Integer = Convert.ToInt32(parts("groupid"))
                    Dim eg As EventGroup
                    ' A groupid of -1 means no group was chosen, so the event goes into an
                    ' "UnNamed" group, which is reused or created.
                    If groupid = -1 Then
                        'if there is no group to add the event to, create new group
                        Try
                            ' The lookup by name is wrapped so that an exception counts the same
                            ' as a missing group.
                            eg = EventManager.GetEvGroup("UnNamed")
                        Catch ex As Exception
                            eg = Nothing
                        End Try
                        If eg Is Nothing Then
                            eg = New EventGroup
                            eg.Group = "UnNamed"
                            EventManager.AddGroup(eg)
                        End If
                    Else
                        eg = EventManager.GetEvGroup(groupid)
                    End If

                    If eg IsNot Nothing Then
                        Dim ev As EventClass = New EventClass() With {
                            .evRef = EventManager.GenEvRef,
                            .SetEvGroup = eg.Ref,
                            .sType = ""
                        }


                        ev.Name = parts("eventname")

                        ' The name is checked for being in use before the empty-name fallback
                        ' below, so a posted empty name is looked up as is.
                        Dim ev_chk As EventClass = EventManager.GetEvent(ev.Name)

                        If ev_chk IsNot Nothing Then
                            pageCommands.Add("popwarningmessage", "Event name is in use, please choose a different name.")
                            ' Exit Sub leaves before the event is added, so the warning is the
                            ' only command added.
                            Exit Sub
                        End If

                        ' When no name was posted, one is made unique from "New Event".
                        If StringIsNullOrEmpty(ev.Name) Then ev.Name = EventManager.MakeNameUnique("New Event")

                        ev.Misc_Clear(evMISC.showAdvanced)
                        If gNewEventDisabled Then ev.Misc_Set(evMISC.Disabled)

                        Dim mt As EvTrig_MANUAL = New EvTrig_MANUAL
                        mt.Misc_Set(evTrigMISC.showAdvanced)
                        mt.Misc_Set(evTrigMISC.showEventBuilder)

                        ev.Triggers.Add(mt)

                        EventManager.AddEvent(ev, True)

                        ' The new event opens straight away in the event subpage, so it can be
                        ' edited.
                        pageCommands.Add("newpage", "events.html?ref=" & ev.evRef.ToString & "&subpage=event.html")

                        Return

                    End If

                Catch ex As Exception

                End Try
            Case "run_event"

                ' No page command is added for this action, so the page is neither refreshed nor
                ' redirected.
                RunEvent(Convert.ToInt32(parts("ref")), "events page")

        End Select

        Return
    End Sub

    ''' <summary>
    ''' RunEvent writes a monitor line naming the event and the from text. It then builds a manual
    ''' trigger evaluation stamped with the current time and hands it to TriggerEvalEnqueue. When no
    ''' event is found, nothing is logged or queued.
    ''' </summary>
    Private Sub RunEvent(ByVal evref As Integer, ByVal from As String)
        Try
            Dim ev As EventClass = EventManager.GetEvent(evref)

            If ev IsNot Nothing Then
                Global_Utils.WriteMon("Event", "Event " & Global_Utils.EventName(ev.evRef) & " triggered by " & from)
                Dim evTrig As New clsEventTriggerEval_MANUAL
                evTrig.evRef = ev.evRef
                evTrig.TimeVal = Now()
                TriggerEvalEnqueue(evTrig)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Group conditions need a full page refresh. A single event's trigger area is re-rendered
    ''' instead: for a ref of 42, trigger_div.html is templated with the dynamic data "refid=42" and
    ''' stored under event_trigger_html.
    ''' </summary>
    Private Sub UpdateTriggerDIV(ByRef state As Scheduler.StateObject, ByVal ref As Integer, ByVal grpcond As Boolean)
        'refreshTrigger DIV
        Try
            If grpcond Then
                pageCommands.Add("REFRESH", "TRUE")
            Else
                Dim dynamicDataTemp As String = "refid=" & ref.ToString()
                ' The template is read from disk on each call, from the html\includes folder under
                ' gExePath, with the path passed through FixPath.
                Dim conditionhtml As String = gWebServer.TemplateFile(state, System.IO.File.ReadAllText(Global_Utils.FixPath(gExePath & "\html\includes\trigger_div.html")), dynamicDataTemp)
                divToUpdate.Add("event_trigger_html", conditionhtml)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' UpdateActionDIV mirrors UpdateTriggerDIV for actions. Group actions force a refresh, and
    ''' otherwise action_div.html is rendered with "refid=" plus the ref into event_action_html.
    ''' </summary>
    Private Sub UpdateActionDIV(ByRef state As Scheduler.StateObject, ByVal ref As Integer, ByVal isgrpaction As Boolean)
        'refresh action DIV
        Try
            If isgrpaction Then
                pageCommands.Add("REFRESH", "TRUE")
            Else
                Dim dynamicDataTemp As String = "refid=" & ref.ToString()
                Dim actionhtml As String = gWebServer.TemplateFile(state, System.IO.File.ReadAllText(Global_Utils.FixPath(gExePath & "\html\includes\action_div.html")), dynamicDataTemp)
                divToUpdate.Add("event_action_html", actionhtml)
            End If

        Catch ex As Exception

        End Try
    End Sub

End Class
End Namespace
