' Handles postbacks from the event-group part of the events page. The posted name/value pairs are
' read in two passes. The first pass records tab closes, drag endpoints and the add and delete
' flags. Then either a drag reorder is applied, or a second pass handles the rest: group rename,
' new group, new event, delete-all confirmation, expand and collapse, and edits to a group's
' global conditions and actions. Most branches only set rebuild flags and leave the group in
' tempEvGroup. At SaveAndRefresh that group is written to the database and its sliders are
' redrawn. Page output goes through the shared divToUpdate and pageCommands collections rather
' than the return value.
Imports System.Text
Imports HomeSeerAPI
Imports System.Web
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports SyvoNia.AlvoTra

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits clsPageBuilder

    ''' <summary>
    ''' Parts holds the posted form fields. Data is the raw post, passed unchanged to ProcessPostUI
    ''' of global actions and conditions. state supplies the user name for page rebuilds. The return
    ''' value is True only when a group rename was applied; the other branches report through
    ''' divToUpdate and pageCommands instead.
    ''' </summary>
    Private Function postBackProc_Group(ByRef state As StateObject, ByRef Parts As Specialized.NameValueCollection, ByRef Data As String) As Boolean
        ' Assigned True only in the rename branch, so every other path returns False.
        Dim RetBool As Boolean = False

        ' A missing or empty collection returns False at once, before any group is fetched or any
        ' page command is queued.
        If Parts Is Nothing Then Return RetBool
        If Parts.Count < 1 Then Return RetBool

        Dim name As String = ""
        Dim value As String = ""
        Dim newgroupref As Integer = -1

        Dim EventRefToDelete As Integer = -1
        Dim GroupRefToDeleteIn As Integer = -1
        Dim GlobalActionIDToDelete As Integer = -1
        Dim GlobalConditionIDToDelete As Integer = -1
        Dim GlobalConditionGroupIDToDelete As Integer = -1


        ' Position of the condition next to which the user asked for a new blank global condition,
        ' filled in the second pass from the "AddGlobalCondition" control. It is used after that
        ' loop only when the first pass set DoNewBlankGlobalCondition.
        Dim ChosenGroupID As Integer = -1
        Dim ChosenTriggerActionID As Integer = -1
        Dim ChosenConditionGroupID As Integer = -1

        ' Same idea for global actions: the group and action ID of the "AddGlobalAction" control,
        ' used after the second pass to place a new blank device action one order step after it.
        Dim ChosenevGroupID As Integer = -1
        Dim ChosenevActionID As Integer = -1

        ' Location captured in the first pass from the "NewGlobalCondition" control. The
        ' "GlobalCond" branch uses these three values to create a condition when none exists at
        ' the posted position. It refuses if any of them is still negative.
        Dim NewCondGroupID As Integer = -1
        Dim NewCondTriggerActionID As Integer = -1
        Dim NewCondConditionGroupID As Integer = -1

        ' EventWCI receives the control decoded from the "dragged" field and EventWCI2 the one
        ' from the "dropped" field. A drag is acted on only once both carry a positive GroupID,
        ' whichever of the two fields arrives first.
        Dim EventWCI As EventWebControlInfo = New EventWebControlInfo
        Dim EventWCI2 As EventWebControlInfo = New EventWebControlInfo

        ' These two flags decide which branch follows the first pass. A condition drag is checked
        ' first, then an action drag. If either is set, the second pass does not run at all for
        ' this post.
        Dim GroupDraggedToDifferentGroup As Boolean = False
        Dim GroupActionDraggedtoDifferentGroup As Boolean = False

        ' Set in the first pass so that the second pass knows about an add or a new-condition
        ' request whatever order the form fields arrive in.
        Dim DoNewBlankGlobalCondition As Boolean = False
        Dim DoNewBlankGlobalAction As Boolean = False
        Dim NewGlobalCondition As Boolean = False

        Dim RebuildGlobalCondition As Boolean = False
        Dim RebuildGlobalActions As Boolean = False

        ' Act as guards in the second pass. A delete click also posts the companion fields of the
        ' same control (its connector or type selector). Those fields are skipped so they cannot
        ' change an item that is being removed.
        Dim DeleteGlobalAction As Boolean = False
        Dim EditGlobalAction As Boolean = False
        Dim DeleteGlobalCondition As Boolean = False
        Dim EditGlobalCondition As Boolean = False

        ' Any branch that changes a group sets this flag. At SaveAndRefresh it causes the group
        ' held in tempEvGroup to be saved to the database and its events slider to be redrawn.
        Dim RebuildEventsSlider As Boolean = False

        Dim IsValid As Boolean = False

        Dim HasError As Boolean = False
        ' A message returned from ProcessPostUI. It is shown only if DivName is also set, and then
        ' goes into that div at the end of the method.
        Dim ErrMsg As String = ""
        Dim SpecialParamName As String = ""
        Dim SpecialParamValue As String = ""

        Dim DeviceName As String = ""
        Dim DeviceRef As Integer = -1
        Dim DeviceLocation1 As String = ""

        ' Shared by every branch. Each branch overwrites it with the group it works on, and
        ' SaveAndRefresh saves and refreshes only the group held here at the end. If a later field
        ' fails to fetch its group, this becomes Nothing and that save is skipped.
        Dim tempEvGroup As EventGroup = Nothing

        Dim changedAction As Boolean = False
        Dim gaID As Integer = -1
        ' Set after a successful rename so that SaveAndRefresh saves the group even though no
        ' slider rebuild was requested.
        Dim changeUnused As Boolean = False
        Dim UnusedvalueRef As Integer = -1

        ' Id of the div that receives ErrMsg. It is built per action or condition from the group
        ' ref and, for conditions, the condition-group and trigger IDs.
        Dim DivName As String = ""

        ' Requests a redraw of the group's global actions slider at the end. Unlike
        ' RebuildEventsSlider, it does not on its own cause a database save.
        Dim RebuildGlobalAction As Boolean = False

        If (Parts IsNot Nothing) Then
            If Parts.Count > 0 Then
                ' First pass. Every field is inspected before anything is changed, so that flags
                ' such as delete or add are known to the second pass regardless of field order.
                For index As Integer = 0 To Parts.Count - 1
                    name = Parts.GetKey(index)
                    ' For a key posted more than once, the NameValueCollection indexer returns all
                    ' of its values joined by commas, and that joined text is what gets trimmed
                    ' here.
                    value = Parts(name).Trim

                    If StringIsNullOrEmpty(name) = False Then

                        ' Any exception while decoding one field is swallowed, so a malformed
                        ' control name does not stop the remaining fields from being read.
                        Try
                            Select Case name.Trim
                                ' The "id" field carries no action for this handler.
                                Case "id"
                                    'junk do nothing
                                    Continue For
                                Case Else
                                    ' The control name is decoded into a control kind (Name_or_ID)
                                    ' plus group, event, condition-group and trigger/action IDs.
                                    ' Fields that do not decode are ignored in this pass.
                                    Dim info As EventWebControlInfo = Util_Get_Control_Info(name.Trim)
                                    If info.Decoded = True Then
                                        Select Case info.Name_or_ID
                                            ' Closing either the conditions tab or the actions tab
                                            ' of a group records the same unselected-tab state for
                                            ' that ref.
                                            Case "ConditionsFor"
                                                If value = "tab_close" Then
                                                    UpdateGroupActionsConditionsUnselectedTabStatus(info.EvRef)
                                                End If
                                            Case "ActionsFor"
                                                If value = "tab_close" Then
                                                    UpdateGroupActionsConditionsUnselectedTabStatus(info.EvRef)
                                                End If

                                            ' Only flags the request here. The position comes from
                                            ' the same control in the second pass, and the
                                            ' condition is created after that pass.
                                            Case "AddGlobalCondition"
                                                DoNewBlankGlobalCondition = True
                                            ' Records where a new condition should go. The
                                            ' "GlobalCond" branch uses this location when the
                                            ' posted type selector has no existing condition
                                            ' behind it.
                                            Case "NewGlobalCondition"
                                                NewGlobalCondition = True
                                                NewCondGroupID = info.GroupID
                                                NewCondTriggerActionID = info.TriggerORActionID
                                                NewCondConditionGroupID = info.EventTriggerGroupID
                                            Case "AddGlobalAction"
                                                DoNewBlankGlobalAction = True
                                            ' Both delete flags are only noted here. The matching
                                            ' second-pass cases remove the item, and other cases
                                            ' for the same item check these flags and skip.
                                            Case "DeleteGlobalAct"
                                                DeleteGlobalAction = True
                                            Case "DeleteGlobalCond"
                                                DeleteGlobalCondition = True
                                            ' A drag posts two fields, one valued "dragged" and
                                            ' one "dropped". Whichever arrives second finds both
                                            ' endpoints with a positive GroupID and sets the flag.
                                            ' For example, dragged then dropped: the first sets
                                            ' EventWCI, and the second sets EventWCI2 and the
                                            ' flag.
                                            Case "DivGCondDrag"  'ENCODED DIV!! NOTE
                                                If value.Trim = "dragged" Then
                                                    EventWCI = info
                                                    If EventWCI.GroupID > 0 And EventWCI2.GroupID > 0 Then
                                                        GroupDraggedToDifferentGroup = True

                                                    End If
                                                ElseIf value.Trim = "dropped" Then

                                                    EventWCI2 = info
                                                    If EventWCI.GroupID > 0 And EventWCI2.GroupID > 0 Then
                                                        GroupDraggedToDifferentGroup = True

                                                    End If
                                                End If
                                            ' Same two-field drag handling as for conditions, but
                                            ' it marks a global action move instead.
                                            Case "DivGActDrag"  'Encoded DIV!! NOTE
                                                If value.Trim = "dragged" Then
                                                    EventWCI = info
                                                    If EventWCI.GroupID > 0 And EventWCI2.GroupID > 0 Then
                                                        GroupActionDraggedtoDifferentGroup = True

                                                    End If
                                                ElseIf value.Trim = "dropped" Then

                                                    EventWCI2 = info
                                                    If EventWCI.GroupID > 0 And EventWCI2.GroupID > 0 Then
                                                        GroupActionDraggedtoDifferentGroup = True

                                                    End If
                                                End If

                                            ' Opening a group's tab whose name still starts with
                                            ' "New Group" queues a click on that group's name
                                            ' field, which starts a rename. The tab content div is
                                            ' replaced with a fixed placeholder string.
                                            Case "EventTabGroup"
                                                'Group Specific
                                                If value = "tab_open" Then
                                                    Dim tabGroup As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(info.EvRef)
                                                    If tabGroup IsNot Nothing Then
                                                        If tabGroup.Group.StartsWith("New Group") Then
                                                            ' The selector follows the same
                                                            ' "GroupName_<ref>_ID598385" pattern that the rename
                                                            ' branch below parses back into a ref.
                                                            pageCommands.Add("executefunction", "$('#" & "GroupName_" & info.EvRef.ToString & "_ID598385" & "').click();")
                                                        End If
                                                    End If

                                                    divToUpdate.Add("EventTabGroup_" & info.EvRef.ToString & "_ID598385_content", "hello")
                                                End If
                                        End Select
                                    End If
                            End Select
                        Catch ex As Exception

                        End Try

                    End If
                Next

                ' A condition is moved only within one group and one condition group, and only
                ' when its position changes. Otherwise nothing moves, but the slider is still
                ' marked for rebuild so the group is saved and redrawn.
                If GroupDraggedToDifferentGroup = True Then
                    Try
                        ' The group is always taken from the dragged endpoint. A drop into another
                        ' group fails the GroupID equality test below and changes nothing.
                        tempEvGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(EventWCI.GroupID)  'get the old group to work with
                    Catch ex As Exception
                        tempEvGroup = Nothing
                    End Try
                    If tempEvGroup IsNot Nothing Then
                        If EventWCI.GroupID = EventWCI2.GroupID Then
                            'has event ref group order and actionid
                            If EventWCI.EventTriggerGroupID = EventWCI2.EventTriggerGroupID Then
                                If EventWCI.TriggerORActionID <> EventWCI2.TriggerORActionID Then
                                    Dim TempGCond As Classes.EvTrig_BASE = Nothing
                                    ' Move by remove and re-add. The condition at the dragged
                                    ' position is fetched, removed from its slot, then added with
                                    ' the drop target's TriggerORActionID as the position
                                    ' argument. Dropping position 2 onto position 0 calls
                                    ' Add(cond, 0).
                                    TempGCond = tempEvGroup.GlobalConditions.GetOne(EventWCI.TriggerORActionID, EventWCI.EventTriggerGroupID)
                                    If TempGCond IsNot Nothing Then
                                        tempEvGroup.GlobalConditions.RemoveAt(EventWCI.TriggerORActionID, EventWCI.EventTriggerGroupID)
                                        tempEvGroup.GlobalConditions.Add(TempGCond, EventWCI2.TriggerORActionID)
                                    End If
                                End If
                            End If
                        End If
                    End If
                    ' Set even when no condition actually moved, so the group is saved and its
                    ' slider redrawn on every condition drag that reaches this branch.
                    RebuildEventsSlider = True
                ElseIf GroupActionDraggedtoDifferentGroup = True Then


                    ' Actions have no condition groups, so only the group ref and the position are
                    ' compared. The flags are set only when an action was actually moved.
                    Try
                        tempEvGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(EventWCI.GroupID)  'get the old group to work with
                    Catch ex As Exception
                        tempEvGroup = Nothing
                    End Try
                    If tempEvGroup IsNot Nothing Then
                        If EventWCI.GroupID = EventWCI2.GroupID Then
                            'actions cant be in different groups (or ref) except the order plays a part
                            If EventWCI.TriggerORActionID <> EventWCI2.TriggerORActionID Then
                                Dim TempGAct As Classes.EvAct_BASE = Nothing
                                TempGAct = tempEvGroup.GlobalActions.GetOne(EventWCI.TriggerORActionID)
                                If TempGAct IsNot Nothing Then
                                    tempEvGroup.GlobalActions.Remove(EventWCI.TriggerORActionID)
                                    ' The action's new order is the drop target's
                                    ' TriggerORActionID. The action is removed first and added
                                    ' back with that order, so it never appears twice in the
                                    ' collection.
                                    TempGAct.Action_Order = EventWCI2.TriggerORActionID
                                    tempEvGroup.GlobalActions.Add(TempGAct)
                                    RebuildEventsSlider = True
                                    RebuildGlobalAction = True
                                End If
                            End If
                        End If
                    End If
                Else

                    ' Second pass. Each non-empty field is dispatched by name prefix or by its
                    ' decoded control kind. A rename, a new group or a new event jumps straight to
                    ' SaveAndRefresh, so fields after it in this post are not processed.
                    For index As Integer = 0 To Parts.Count - 1
                        name = Parts.GetKey(index)

                        If StringIsNullOrEmpty(name) = False Then
                            value = Parts(name).Trim

                            If StringIsNullOrEmpty(value) = False Then

                                Try

                                    ' This name comes from the hidden field of the confirmation
                                    ' dialog built in the "DeleteAllEventsIn_" branch. Its suffix
                                    ' is the group ref.
                                    If name.StartsWith("Yes_DeleteAll_") = True Then
                                        ' need to delete all events in the group
                                        Dim DeleteGroupRef As Integer = -1

                                        Try
                                            ' 14 is the length of "Yes_DeleteAll_". Val reads
                                            ' leading digits only, so "Yes_DeleteAll_7" gives 7. A
                                            ' non-numeric suffix gives 0, which the >= 1 check
                                            ' below rejects.
                                            DeleteGroupRef = CInt(Val(name.Substring(14).Trim))
                                        Catch ex As Exception
                                            DeleteGroupRef = -1
                                        End Try

                                        If DeleteGroupRef >= 1 Then
                                            Dim tmplist As List(Of EventClass)

                                            Try
                                                tmplist = Scheduler.Global_Vars2.EventManager.GetEvents(DeleteGroupRef, "All Types")
                                            Catch ex As Exception
                                                tmplist = Nothing
                                            End Try

                                            ' With no events listed for the group, the method ends
                                            ' here and returns False, without reaching
                                            ' SaveAndRefresh or rebuilding the page.
                                            If tmplist Is Nothing Then Exit Function
                                            If tmplist.Count < 1 Then Exit Function

                                            Try
                                                ' Each event is deleted from the database and then
                                                ' from the event manager by its evRef. An exception
                                                ' stops the remaining deletions, but the page
                                                ' rebuild below still runs.
                                                For Each evi As EventClass In tmplist
                                                    If evi IsNot Nothing Then
                                                        Database_Utils.DoDBConfigItem(DBDoWhat.Delete_Item, evi, evi.evRef)
                                                        Scheduler.Global_Vars2.EventManager.RemoveEvent(evi.evRef)

                                                    End If
                                                Next
                                            Catch ex As Exception
                                                'this is Ok, means we continue with the if statement
                                            End Try

                                            ' The whole main content is regenerated from the
                                            ' manager's current grouping for this user, so the
                                            ' removed events disappear from every group view at
                                            ' once.
                                            Dim eventsGrouped As List(Of List(Of EventClass)) = Scheduler.Global_Vars2.EventManager.EventsbyGroup(True, True, state.UserName)
                                            divToUpdate.Add("EventPageContent", GetPage_MainContent(eventsGrouped, state.UserName))
                                        End If
                                    End If

                                    ' A rename posts "GroupName_<ref>_ID598385". Substring(10)
                                    ' skips "GroupName_", and Val stops at the next underscore, so
                                    ' "GroupName_12_ID598385" yields ref 12.
                                    If name.StartsWith("GroupName_") = True Then
                                        If StringIsNullOrEmpty(Parts(name)) = False Then
                                            'here i am changing the name of a group,
                                            Dim changeRef As Integer = -1
                                            Try
                                                changeRef = CInt(Val(name.Substring(10).Trim))
                                            Catch ex As Exception
                                                changeRef = -1
                                            End Try
                                            If changeRef >= 1 Then

                                                Try
                                                    tempEvGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(changeRef)
                                                Catch ex As Exception
                                                    tempEvGroup = Nothing
                                                End Try

                                                If tempEvGroup IsNot Nothing Then
                                                    Try
                                                        ' A group with no name is treated as an empty
                                                        ' string, so the comparison can run. Only a trimmed
                                                        ' text that differs from the current name triggers a
                                                        ' rename.
                                                        If tempEvGroup.Group Is Nothing Then tempEvGroup.Group = ""
                                                        If tempEvGroup.Group.Trim <> Parts(name).Trim Then
                                                            'rename / save it
                                                            RetBool = True

                                                            ' After RenameGroup the group is fetched again by
                                                            ' the same ref. The object saved and shown at
                                                            ' SaveAndRefresh is therefore what GetEvGroup
                                                            ' returns after the rename.
                                                            Scheduler.Global_Vars2.EventManager.RenameGroup(tempEvGroup.Ref, Parts(name).Trim)
                                                            Dim oldgroupref As Integer = tempEvGroup.Ref
                                                            tempEvGroup = Nothing
                                                            Try
                                                                tempEvGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(oldgroupref)
                                                            Catch ex As Exception
                                                                tempEvGroup = Nothing
                                                            End Try
                                                            If tempEvGroup IsNot Nothing Then

                                                                changeUnused = True

                                                                ' Both the collapsed and the expanded group headers
                                                                ' are redrawn with the new name. The jump then skips
                                                                ' every remaining field and goes straight to the
                                                                ' save.
                                                                DIV_Refresh_Group_Name_Unselected(tempEvGroup.Ref, Parts(name).Trim)
                                                                DIV_Refresh_Group_Name_Selected(tempEvGroup.Ref, Parts(name).Trim)
                                                                GoTo SaveAndRefresh
                                                            End If

                                                        End If
                                                    Catch ex As Exception
                                                        fDEBUG_EVENTS("Error, failed to change and save an event group called " & tempEvGroup.Group & ", exception: " & ex.Message)
                                                    End Try
                                                End If
                                            End If
                                        End If

                                    ElseIf name = "AddNewGroup" And value.ToLower.Trim = "submit" Then

                                        'see if there is a group called new group, if so increment ref until there is not a problem
                                        Try
                                            ' A non-Nothing result means the base name is taken,
                                            ' and the numbered search below starts at 1.
                                            tempEvGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup("New Group")  'get the old group to work with
                                        Catch ex As Exception
                                            tempEvGroup = Nothing
                                        End Try

                                        If tempEvGroup IsNot Nothing Then
                                            Dim count As Integer = 1
                                            Do
                                                tempEvGroup = Nothing
                                                Try
                                                    tempEvGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup("New Group " & count.ToString)  'get the old group to work with
                                                Catch ex As Exception
                                                    tempEvGroup = Nothing
                                                End Try
                                                If tempEvGroup Is Nothing Then Exit Do
                                                count = count + 1
                                            Loop
                                            ' The loop ends only when GetEvGroup returns Nothing
                                            ' for "New Group <count>", so the chosen name is not
                                            ' held by any group the manager returns.
                                            tempEvGroup = New EventGroup
                                            tempEvGroup.Group = "New Group " & count.ToString
                                            Scheduler.Global_Vars2.EventManager.AddGroup(tempEvGroup)

                                        Else
                                            tempEvGroup = New EventGroup
                                            tempEvGroup.Group = "New Group"
                                            Scheduler.Global_Vars2.EventManager.AddGroup(tempEvGroup)
                                        End If

                                        If tempEvGroup IsNot Nothing Then

                                            Try
                                                ' Records the new group's ref in the page-level
                                                ' TopGroupRef before the group's default event is
                                                ' built.
                                                TopGroupRef = tempEvGroup.Ref

                                                'Add Default Event
                                                Dim newevent As New EventClass
                                                ' Every new group gets one default event. It has a
                                                ' fresh ref from GenEvRef, a name made unique from
                                                ' "New Event", and the IsTrigger flag cleared. It is
                                                ' disabled when gNewEventDisabled is set.
                                                newevent.evRef = Scheduler.Global_Vars2.EventManager.GenEvRef
                                                newevent.SetEvGroup = tempEvGroup.Ref
                                                newevent.sType = ""
                                                newevent.Name = Scheduler.Global_Vars2.EventManager.MakeNameUnique("New Event")
                                                newevent.Misc_Clear(evMISC.IsTrigger_MISC)
                                                If gNewEventDisabled = True Then
                                                    newevent.Misc_Set(evMISC.DisabledEvent_MISC)
                                                End If

                                                'Add Trigger
                                                Dim startTrig As New EvTrig_TIME
                                                startTrig.Misc_Set(evTrigMISC.WhenTrue)
                                                startTrig.Misc_Clear(evTrigMISC.Ignore)
                                                newevent.Triggers.Add(startTrig, -1)

                                                ' The event is added to the manager first and then
                                                ' written to the database under the same evRef.
                                                ' NewEventRef keeps that ref for the page.
                                                Scheduler.Global_Vars2.EventManager.AddEvent(newevent, True)
                                                NewEventRef = newevent.evRef

                                                Database_Utils.DoDBConfigItem(DBDoWhat.Add_Item, newevent, newevent.evRef)

                                                RebuildEventsSlider = True
                                                ' The full main content is rebuilt so that the new
                                                ' group appears together with its default event.
                                                Dim eventsGrouped As List(Of List(Of EventClass)) = Scheduler.Global_Vars2.EventManager.EventsbyGroup(True, True, state.UserName)
                                                divToUpdate.Add("EventPageContent", GetPage_MainContent(eventsGrouped, state.UserName))

                                                ' Clicks the new group's name field so the user can
                                                ' type a real name right away. The jump then ends
                                                ' the second pass.
                                                pageCommands.Add("executefunction", "$('#" & "GroupName_" & tempEvGroup.Ref.ToString & "_ID598385" & "').click();")
                                                GoTo SaveAndRefresh

                                            Catch ex As Exception
                                            End Try
                                        End If
                                    ElseIf value.Trim.ToLower = "submit" And name.Trim.StartsWith("CollapseAllEventsIn_") = True Then
                                        Dim openGroupRef As Integer = -1
                                        Try
                                            openGroupRef = CInt(Val(name.Trim.Substring(20)))
                                        Catch ex As Exception
                                            openGroupRef = -1
                                        End Try
                                        If openGroupRef >= 1 Then
                                            Util_Collapse_Group_Events_Slider(openGroupRef, state.UserName)
                                        End If
                                    ElseIf value.Trim.ToLower = "submit" And name.Trim.StartsWith("ExpandAllEventsIn_") = True Then
                                        Dim openGroupRef As Integer = -1
                                        Try
                                            openGroupRef = CInt(Val(name.Trim.Substring(18)))
                                        Catch ex As Exception
                                            openGroupRef = -1
                                        End Try
                                        If openGroupRef >= 1 Then
                                            Util_Expand_Group_Events_Slider(openGroupRef, state.UserName)
                                        End If
                                    ElseIf value.Trim.ToLower = "submit" And name.Trim.StartsWith("DeleteAllEventsIn_") = True Then
                                        Dim openGroupRef As Integer = -1
                                        Try
                                            openGroupRef = CInt(Val(name.Trim.Substring(18)))
                                        Catch ex As Exception
                                            openGroupRef = -1
                                        End Try
                                        ' Builds a confirmation form in the "dyndialog" div. Its
                                        ' hidden field "Yes_DeleteAll_<ref>" posts back on Ok and
                                        ' is handled at the top of this loop.
                                        Dim stbReturn As New StringBuilder
                                        stbReturn.Append(clsPageBuilder.FormStart("eventdelate", "controlform", "post", ""))
                                        stbReturn.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, Me.PageName, "", "Delete Events", "Ok", -1, -1, True, False, False))
                                        stbReturn.Append("<input  name='Yes_DeleteAll_" & openGroupRef.ToString & "' value='Yes' type='hidden'>")
                                        stbReturn.Append("Do you wish to permanently delete this event group and all events in it?")
                                        stbReturn.Append(clsPageBuilder.FormEnd())
                                        divToUpdate.Add("dyndialog", stbReturn.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")


                                    ElseIf value.Trim.ToLower = "submit" And name.Trim.StartsWith("AddEventTo_") = True Then
                                        Dim openGroupRef As Integer = -1
                                        Try
                                            openGroupRef = CInt(Val(name.Trim.Substring(11)))
                                        Catch ex As Exception
                                            openGroupRef = -1
                                        End Try
                                        If openGroupRef >= 1 Then
                                            Try
                                                tempEvGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(openGroupRef)
                                            Catch ex As Exception
                                                tempEvGroup = Nothing
                                            End Try
                                            If tempEvGroup IsNot Nothing Then
                                                Try
                                                    'Add Default Event
                                                    Dim newevent As New EventClass
                                                    newevent.evRef = Scheduler.Global_Vars2.EventManager.GenEvRef
                                                    newevent.SetEvGroup = tempEvGroup.Ref
                                                    newevent.sType = ""
                                                    newevent.Name = Scheduler.Global_Vars2.EventManager.MakeNameUnique("New Event")
                                                    newevent.Misc_Clear(evMISC.IsTrigger_MISC)
                                                    If gNewEventDisabled = True Then
                                                        newevent.Misc_Set(evMISC.DisabledEvent_MISC)
                                                    End If

                                                    'Add Trigger
                                                    Dim startTrig As New EvTrig_TIME
                                                    startTrig.Misc_Set(evTrigMISC.WhenTrue)
                                                    startTrig.Misc_Clear(evTrigMISC.Ignore)
                                                    newevent.Triggers.Add(startTrig, -1)

                                                    Scheduler.Global_Vars2.EventManager.AddEvent(newevent, True)
                                                    NewEventRef = newevent.evRef

                                                    Database_Utils.DoDBConfigItem(DBDoWhat.Add_Item, newevent, newevent.evRef)

                                                    RebuildEventsSlider = True

                                                    ' Opens the new event's sliding tab and clicks its
                                                    ' name field for renaming. The jump then skips the
                                                    ' remaining fields.
                                                    pageCommands.Add("slidingtabopen", "EventTab_" & newevent.evRef.ToString)
                                                    pageCommands.Add("executefunction", "$('#" & "EventName_" & newevent.evRef.ToString & "_ID598385" & "').click();")
                                                    GoTo SaveAndRefresh

                                                Catch ex As Exception

                                                End Try

                                            End If
                                        End If
                                    Else

                                        ' Any other field is treated as an encoded control name.
                                        ' It is acted on only if it decodes, names a group ref
                                        ' above 0, and that group can be fetched.
                                        value = Parts(name).Trim
                                        If name.Trim = "id" Then Continue For
                                        Dim info As EventWebControlInfo = Util_Get_Control_Info(name.Trim)

                                        If info.Decoded = True Then
                                            If info.GroupID > 0 Then
                                                Try
                                                    tempEvGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(info.GroupID)
                                                Catch ex As Exception
                                                    tempEvGroup = Nothing
                                                End Try

                                                If tempEvGroup IsNot Nothing Then
                                                    Select Case info.Name_or_ID

                                                        ' The name suffix reflects the current state. A
                                                        ' control ending "_true" turns advanced mode off and
                                                        ' one ending "_false" turns it on. The setting is
                                                        ' stored per web user under PageUserName, and both
                                                        ' group sliders are redrawn.
                                                        Case "AdvancedMode"
                                                            If name.ToLower.Contains("_true") = True Then

                                                                If StringIsNullOrEmpty(PageUserName) = False Then
                                                                    If Global_Vars2.WebUserInformation IsNot Nothing Then
                                                                        Global_Vars2.WebUserInformation.Data(PageUserName).ActionModeAdvanced = False

                                                                        DIV_Refresh_Events_Slider_Selected(tempEvGroup.Group, tempEvGroup.Ref)
                                                                        DIV_Refresh_Group_Events_Slider(tempEvGroup.Ref, state.UserName)
                                                                    End If
                                                                End If
                                                            ElseIf name.ToLower.Contains("_false") = True Then

                                                                If StringIsNullOrEmpty(PageUserName) = False Then
                                                                    If Global_Vars2.WebUserInformation IsNot Nothing Then
                                                                        Global_Vars2.WebUserInformation.Data(PageUserName).ActionModeAdvanced = True
                                                                        DIV_Refresh_Events_Slider_Selected(tempEvGroup.Group, tempEvGroup.Ref)
                                                                        DIV_Refresh_Group_Events_Slider(tempEvGroup.Ref, state.UserName)
                                                                    End If
                                                                End If
                                                            End If

                                                        ' Flips the group's EditAll flag and redraws only
                                                        ' the expanded global conditions slider. No save is
                                                        ' requested.
                                                        Case "GlobalCondEditAll"
                                                            tempEvGroup.EditAll = Not tempEvGroup.EditAll
                                                            DIV_Refresh_Global_Conditions_Slider_Selected(tempEvGroup.Ref)

                                                        ' Only remembers the position. The blank condition
                                                        ' is added after this loop, and only if the first
                                                        ' pass saw "AddGlobalCondition".
                                                        Case "AddGlobalCondition"
                                                            ChosenGroupID = info.GroupID
                                                            ChosenTriggerActionID = info.TriggerORActionID
                                                            ChosenConditionGroupID = info.EventTriggerGroupID
                                                        Case "AddGlobalAction"
                                                            ChosenevGroupID = info.GroupID
                                                            ChosenevActionID = info.TriggerORActionID
                                                        ' The delete applies only if the first pass recorded
                                                        ' a delete click. The action is found by its
                                                        ' TriggerORActionID and removed from the group.
                                                        Case "DeleteGlobalAct"
                                                            If DeleteGlobalAction = False Then Continue For
                                                            Dim tmpact As EvAct_BASE = Nothing
                                                            Try
                                                                tmpact = tempEvGroup.GlobalActions.GetOne(info.TriggerORActionID)
                                                            Catch ex As Exception
                                                                tmpact = Nothing
                                                            End Try
                                                            If tmpact IsNot Nothing Then

                                                                tempEvGroup.GlobalActions.Remove(info.TriggerORActionID)
                                                                RebuildEventsSlider = True
                                                                RebuildGlobalAction = True
                                                            End If
                                                        ' Skipped when the same post deletes an action.
                                                        ' "never" sets EnableNever_ACT on the action and
                                                        ' "then" clears it; any other value changes no flag
                                                        ' but still requests a rebuild.
                                                        Case "GlobalActTHENNEVER"
                                                            If DeleteGlobalAction = True Then Continue For
                                                            Dim tmpact As EvAct_BASE = Nothing
                                                            Try
                                                                tmpact = tempEvGroup.GlobalActions.GetOne(info.TriggerORActionID)
                                                            Catch ex As Exception
                                                                tmpact = Nothing
                                                            End Try
                                                            If tmpact IsNot Nothing Then

                                                                Select Case value.Trim
                                                                    Case "then"
                                                                        tmpact.Misc_Clear(evActMISC.EnableNever_ACT)
                                                                    Case "never"
                                                                        tmpact.Misc_Set(evActMISC.EnableNever_ACT)
                                                                End Select
                                                                RebuildEventsSlider = True
                                                                RebuildGlobalAction = True
                                                            End If

                                                        ' Puts the action into edit mode by setting
                                                        ' EditMode_ACT and clearing A_EditInUI_ACT. Only the
                                                        ' actions slider is redrawn; nothing is saved.
                                                        Case "EditGlobalAct"
                                                            Dim tmpact As EvAct_BASE = Nothing
                                                            Try
                                                                tmpact = tempEvGroup.GlobalActions.GetOne(info.TriggerORActionID)
                                                            Catch ex As Exception
                                                                tmpact = Nothing
                                                            End Try
                                                            If tmpact IsNot Nothing Then
                                                                tmpact.Misc_Set(evActMISC.EditMode_ACT)
                                                                tmpact.Misc_Clear(evActMISC.A_EditInUI_ACT)
                                                                RebuildGlobalAction = True
                                                            End If

                                                        ' Leaves edit mode by clearing both flags. The
                                                        ' slider rebuild also requests a save of the group.
                                                        Case "SaveGlobalAct"
                                                            Dim tmpact As EvAct_BASE = Nothing
                                                            Try
                                                                tmpact = tempEvGroup.GlobalActions.GetOne(info.TriggerORActionID)
                                                            Catch ex As Exception
                                                                tmpact = Nothing
                                                            End Try
                                                            If tmpact IsNot Nothing Then
                                                                tmpact.Misc_Clear(evActMISC.EditMode_ACT)
                                                                tmpact.Misc_Clear(evActMISC.A_EditInUI_ACT)
                                                                RebuildEventsSlider = True
                                                                RebuildGlobalAction = True
                                                            End If
                                                        ' The value is the action type picked for this slot.
                                                        ' Skipped during a delete or a blank-action add, so
                                                        ' the selector posted alongside those clicks cannot
                                                        ' create or replace an action.
                                                        Case "GlobalAct" 'has global and local and multiple values
                                                            If DeleteGlobalAction = True Then Continue For
                                                            If DoNewBlankGlobalAction = True Then Continue For

                                                            Dim tmpact As EvAct_BASE = Nothing
                                                            Try
                                                                tmpact = tempEvGroup.GlobalActions.GetOne(info.TriggerORActionID)
                                                            Catch ex As Exception
                                                                tmpact = Nothing
                                                            End Try

                                                            Dim newtype As Integer = -1
                                                            Dim tempInstance As Integer = 1
                                                            Dim tempPlugName As String = ""
                                                            Dim tempInterface As String = ""

                                                            Try
                                                                ' A value containing "_" selects a plug-in action.
                                                                ' The text before "_" is split by MidString on ":"
                                                                ' into plug-in name and interface; without ":" it is
                                                                ' all name. The text after "_" is the instance
                                                                ' number. Otherwise the value is a numeric action
                                                                ' type.
                                                                If value.Contains("_") = True Then
                                                                    Dim vals() As String = Split(value, "_")
                                                                    If vals(0).Contains(":") = True Then
                                                                        tempPlugName = MidString(vals(0), 1, ":").Trim
                                                                        tempInterface = MidString(vals(0), 2, ":").Trim
                                                                    Else
                                                                        tempPlugName = vals(0).Trim
                                                                    End If

                                                                    ' A non-numeric instance throws, newtype becomes -2,
                                                                    ' and the check below skips the field.
                                                                    tempInstance = CInt(vals(1))
                                                                    newtype = CInt(ACTION_TYPE.Plug_In_)
                                                                Else
                                                                    newtype = CInt(Val(value.Trim))
                                                                End If
                                                            Catch ex As Exception
                                                                newtype = -2
                                                            End Try

                                                            If newtype < 0 Then Continue For
                                                            Dim NewATYPE As ACTION_TYPE = CType(newtype, ACTION_TYPE)
                                                            Dim FullRefresh As Boolean = False

                                                            ' No action exists at this slot and its ID is
                                                            ' negative, so the field is the "add action"
                                                            ' selector. A new action of the chosen type is
                                                            ' created with order 0.
                                                            If tmpact Is Nothing And info.TriggerORActionID < 0 Then
                                                                'Adding a new global action
                                                                tmpact = Scheduler.Global_Vars2.EventManager.CreateAction(NewATYPE)
                                                                If tmpact Is Nothing Then Continue For
                                                                tmpact.Action_Order = 0
                                                                ' Type 13 starts folded out and not editing in the
                                                                ' UI. Every other type starts in UI edit mode and
                                                                ' not folded out.
                                                                If NewATYPE <> 13 Then
                                                                    tmpact.Misc_Set(evActMISC.A_EditInUI_ACT)
                                                                    tmpact.Misc_Clear(evActMISC.FoldOut_ACT)
                                                                Else
                                                                    tmpact.Misc_Clear(evActMISC.A_EditInUI_ACT)
                                                                    tmpact.Misc_Set(evActMISC.FoldOut_ACT)
                                                                End If

                                                                ' A plug-in action records the instance number, the
                                                                ' plug-in name and the interface. Its evRef is set
                                                                ' to the owning group's ref.
                                                                If tmpact.Action_Type = ACTION_TYPE.Plug_In_ Then
                                                                    Dim tmpact_Plugin As EvACT_PLUGIN = CType(tmpact, EvACT_PLUGIN)
                                                                    tmpact_Plugin.mvarAI.TANumber = tempInstance
                                                                    tmpact_Plugin.mvarPlugName = tempPlugName
                                                                    tmpact_Plugin.mvarInstance = tempInterface
                                                                    tmpact_Plugin.mvarAI.evRef = tempEvGroup.Ref
                                                                End If
                                                                tempEvGroup.GlobalActions.Add(tmpact)
                                                                RebuildEventsSlider = True
                                                                RebuildGlobalAction = True
                                                                Continue For
                                                            ElseIf tmpact Is Nothing Then
                                                                'leave for now, we are done, we are only going to change it

                                                                Continue For
                                                            Else
                                                                'has an internal action, and we changed it
                                                                If tmpact.Action_Type <> NewATYPE Then FullRefresh = True
                                                                If tmpact.Action_Type = ACTION_TYPE.Plug_In_ Then
                                                                    If CType(tmpact, EvACT_PLUGIN).mvarAI.TANumber <> tempInstance Then
                                                                        FullRefresh = True
                                                                    End If

                                                                End If
                                                            End If

                                                            ' The replacement keeps the old action's order. It
                                                            ' is set up exactly like a new action, then added
                                                            ' back in place of the removed one.
                                                            If FullRefresh = True Then

                                                                'If we are gonna completely remove it and changing it to a diff action type.
                                                                Dim tempOrder As Integer = tmpact.Action_Order
                                                                tempEvGroup.GlobalActions.Remove(info.TriggerORActionID)
                                                                tmpact = Scheduler.Global_Vars2.EventManager.CreateAction(NewATYPE)
                                                                If tmpact IsNot Nothing Then
                                                                    tmpact.Action_Order = tempOrder
                                                                    If NewATYPE <> 13 Then
                                                                        tmpact.Misc_Set(evActMISC.A_EditInUI_ACT)
                                                                        tmpact.Misc_Clear(evActMISC.FoldOut_ACT)
                                                                    Else
                                                                        tmpact.Misc_Clear(evActMISC.A_EditInUI_ACT)
                                                                        tmpact.Misc_Set(evActMISC.FoldOut_ACT)
                                                                    End If
                                                                    If tmpact.Action_Type = ACTION_TYPE.Plug_In_ Then
                                                                        Dim tmpact_Plugin As EvACT_PLUGIN = CType(tmpact, EvACT_PLUGIN)
                                                                        tmpact_Plugin.mvarAI.TANumber = tempInstance
                                                                        tmpact_Plugin.mvarPlugName = tempPlugName
                                                                        tmpact_Plugin.mvarInstance = tempInterface
                                                                        tmpact_Plugin.mvarAI.evRef = tempEvGroup.Ref
                                                                    End If
                                                                    tempEvGroup.GlobalActions.Add(tmpact)
                                                                End If
                                                                RebuildEventsSlider = True
                                                                RebuildGlobalAction = True
                                                                Continue For
                                                            Else
                                                                ' Same type: the action parses its own fields from
                                                                ' Data and may return a message. The message div id
                                                                ' always uses "_A-1", whatever action produced it.
                                                                tmpact.Misc_Clear(evActMISC.A_EditInUI_ACT)
                                                                ErrMsg = tmpact.ProcessPostUI(Data, info.TriggerORActionID)
                                                                If StringIsNullOrEmpty(ErrMsg) = True Then
                                                                    ErrMsg = ""
                                                                End If

                                                                'Refresh this to show changes if advanced mode( show dev changes)
                                                                RebuildGlobalAction = True

                                                                If String.IsNullOrEmpty(ErrMsg) = False Then
                                                                    DivName = "DivGlobalActionMessage_L" & tempEvGroup.Ref.ToString & "_A-1"

                                                                End If
                                                                RebuildGlobalAction = True

                                                            End If

                                                        ' The value is the connector chosen for the
                                                        ' condition at (TriggerORActionID,
                                                        ' EventTriggerGroupID). Changing it moves that
                                                        ' condition between condition groups, which are the
                                                        ' OR branches of the group's global conditions.
                                                        Case "GlobalCondTrigIFANDIFORIF"
                                                            If DeleteGlobalCondition = True Then Continue For
                                                            Dim HasChanged As Boolean = False

                                                            Select Case value.Trim
                                                                ' "if" puts the condition back into condition group
                                                                ' 0. The first condition of group 0, at (0,0), is
                                                                ' already there and is skipped.
                                                                Case "if"
                                                                    Dim movingCondition As EvTrig_BASE = Nothing
                                                                    If info.EventTriggerGroupID = 0 And info.TriggerORActionID = 0 Then
                                                                        Continue For
                                                                    End If

                                                                    movingCondition = tempEvGroup.GlobalConditions.GetOne(info.TriggerORActionID, info.EventTriggerGroupID)
                                                                    If movingCondition IsNot Nothing Then
                                                                        'remove it
                                                                        tempEvGroup.GlobalConditions.RemoveAt(info.TriggerORActionID, info.EventTriggerGroupID)
                                                                        'move it (subgroupID was changed
                                                                        movingCondition.TriggerGroupID = 0

                                                                        'to this condition group level and
                                                                        tempEvGroup.GlobalConditions.Add(movingCondition, 0)
                                                                        'at the back of this group
                                                                        HasChanged = True
                                                                    End If

                                                                ' "or if" moves the condition into the group
                                                                ' returned by GetNextEmptyGroup, which starts a new
                                                                ' branch. The first condition of group 0 moves only
                                                                ' if group 0 holds more than one condition.
                                                                Case "or if"
                                                                    Dim movingCondition As EvTrig_BASE = Nothing

                                                                    If info.EventTriggerGroupID = 0 And info.TriggerORActionID = 0 Then
                                                                        If tempEvGroup.GlobalConditions.CountInGroup(0) <= 1 Then
                                                                            Continue For
                                                                        Else

                                                                            movingCondition = tempEvGroup.GlobalConditions.GetOne(0, 0)
                                                                            If movingCondition IsNot Nothing Then
                                                                                'remove it
                                                                                tempEvGroup.GlobalConditions.RemoveAt(0, 0)
                                                                                'move it (subgroupID was changed
                                                                                movingCondition.TriggerGroupID = tempEvGroup.GlobalConditions.GetNextEmptyGroup

                                                                                'to this condition group level and
                                                                                tempEvGroup.GlobalConditions.Add(movingCondition, 0)
                                                                                'at the back of this group
                                                                                HasChanged = True
                                                                            End If
                                                                        End If

                                                                    ElseIf info.EventTriggerGroupID = 0 And info.TriggerORActionID <> 0 Then

                                                                        movingCondition = tempEvGroup.GlobalConditions.GetOne(info.TriggerORActionID, 0)
                                                                        If movingCondition IsNot Nothing Then
                                                                            'remove it
                                                                            tempEvGroup.GlobalConditions.RemoveAt(info.TriggerORActionID, 0)
                                                                            'move it (subgroupID was changed
                                                                            movingCondition.TriggerGroupID = tempEvGroup.GlobalConditions.GetNextEmptyGroup

                                                                            'to this condition group level and
                                                                            tempEvGroup.GlobalConditions.Add(movingCondition, 0)
                                                                            'at the back of this group
                                                                            HasChanged = True
                                                                        End If


                                                                    ElseIf info.EventTriggerGroupID <> 0 And info.TriggerORActionID = 0 Then

                                                                    ElseIf info.EventTriggerGroupID <> 0 And info.TriggerORActionID <> 0 Then
                                                                        movingCondition = tempEvGroup.GlobalConditions.GetOne(info.TriggerORActionID, info.EventTriggerGroupID)
                                                                        If movingCondition IsNot Nothing Then
                                                                            'remove it
                                                                            tempEvGroup.GlobalConditions.RemoveAt(info.TriggerORActionID, info.EventTriggerGroupID)
                                                                            'move it (subgroupID was changed
                                                                            movingCondition.TriggerGroupID = tempEvGroup.GlobalConditions.GetNextEmptyGroup

                                                                            'to this condition group level and
                                                                            tempEvGroup.GlobalConditions.Add(movingCondition, 0)
                                                                            'at the back of this group
                                                                            HasChanged = True
                                                                        End If
                                                                    End If

                                                                ' "and if" on the first condition of group 0 moves
                                                                ' it out only when others share that group. On the
                                                                ' first condition of another group, it joins a lower
                                                                ' group when alone, otherwise it moves out.
                                                                Case "and if"
                                                                    'MOVE IT OUT A GROUP MAYBE EVEN DELETE GROUP
                                                                    Dim movingCondition As EvTrig_BASE = Nothing

                                                                    If info.EventTriggerGroupID = 0 And info.TriggerORActionID = 0 Then

                                                                        If tempEvGroup.GlobalConditions.CountInGroup(0) <= 1 Then
                                                                            'no need
                                                                        Else
                                                                            movingCondition = tempEvGroup.GlobalConditions.GetOne(0, 0)
                                                                            If movingCondition IsNot Nothing Then
                                                                                'remove it
                                                                                tempEvGroup.GlobalConditions.RemoveAt(0, 0)
                                                                                'DO NOT move it (Will become subgroupID + 1 because when they add another group
                                                                                ' THe other g subIDs all get incremented


                                                                                'to the next condition group level and bump all the others up.
                                                                                tempEvGroup.GlobalConditions.Add(movingCondition, 1)
                                                                                'at the back of this group
                                                                                HasChanged = True

                                                                            End If
                                                                        End If

                                                                    ElseIf info.EventTriggerGroupID = 0 And info.TriggerORActionID <> 0 Then

                                                                    ElseIf info.EventTriggerGroupID <> 0 And info.TriggerORActionID = 0 Then

                                                                        ' If the condition is alone in its group, it joins
                                                                        ' the nearest lower group that still has conditions.
                                                                        ' Example: it sits alone in group 3, group 2 is
                                                                        ' empty and group 1 is not, so newgaction ends at 1.
                                                                        If tempEvGroup.GlobalConditions.CountInGroup(info.EventTriggerGroupID) <= 1 Then
                                                                            movingCondition = tempEvGroup.GlobalConditions.GetOne(0, info.EventTriggerGroupID)
                                                                            If movingCondition IsNot Nothing Then
                                                                                tempEvGroup.GlobalConditions.RemoveAt(0, info.EventTriggerGroupID)
                                                                                Dim newgaction As Integer = info.EventTriggerGroupID - 1
                                                                                ' The loop stops at the first lower group that has
                                                                                ' conditions, or at 0.
                                                                                Do Until tempEvGroup.GlobalConditions.CountInGroup(newgaction) > 0 Or newgaction = 0
                                                                                    newgaction = newgaction - 1
                                                                                Loop
                                                                                ' Keeps the target group from going below 0.
                                                                                If newgaction < 0 Then newgaction = 0
                                                                                movingCondition.TriggerGroupID = newgaction

                                                                                'to this condition group level and
                                                                                tempEvGroup.GlobalConditions.Add(movingCondition, -1)
                                                                                'at the back of this group
                                                                                HasChanged = True
                                                                            End If
                                                                        Else
                                                                            ' The group holds other conditions too, so its first
                                                                            ' condition is removed and re-added with position
                                                                            ' argument 1, the same call used for the first
                                                                            ' condition of group 0.
                                                                            movingCondition = tempEvGroup.GlobalConditions.GetOne(0, info.EventTriggerGroupID)
                                                                            If movingCondition IsNot Nothing Then
                                                                                'remove it
                                                                                tempEvGroup.GlobalConditions.RemoveAt(0, info.EventTriggerGroupID)
                                                                                'DO NOT move it (Will become subgroupID + 1 because when they add another group
                                                                                ' THe other g subIDs all get incremented


                                                                                'to the next condition group level and bump all the others up.
                                                                                tempEvGroup.GlobalConditions.Add(movingCondition, 1)
                                                                                'at the back of this group
                                                                                HasChanged = True

                                                                            End If
                                                                        End If


                                                                    ElseIf info.EventTriggerGroupID <> 0 And info.TriggerORActionID <> 0 Then

                                                                    End If

                                                            End Select

                                                            ' The sliders are rebuilt, and the group saved, only
                                                            ' when a condition actually moved.
                                                            If HasChanged = True Then
                                                                RebuildEventsSlider = True
                                                                RebuildGlobalCondition = True
                                                                Continue For
                                                            End If

                                                        ' Puts the condition into UI edit mode and clears
                                                        ' WhenTrue. Only the conditions slider is redrawn;
                                                        ' nothing is saved.
                                                        Case "EditGlobalCond"


                                                            Dim tmpcond As EvTrig_BASE = Nothing
                                                            Try
                                                                tmpcond = tempEvGroup.GlobalConditions.GetOne(info.TriggerORActionID, info.EventTriggerGroupID)
                                                            Catch ex As Exception
                                                                tmpcond = Nothing
                                                            End Try
                                                            If tmpcond IsNot Nothing Then

                                                                tmpcond.Misc_Set(evTrigMISC.A_EditInUI_TRIG)
                                                                tmpcond.Misc_Clear(evTrigMISC.WhenTrue)
                                                                RebuildGlobalCondition = True

                                                            End If
                                                        ' Leaves edit mode by clearing both WhenTrue and
                                                        ' A_EditInUI_TRIG, then redraws the conditions
                                                        ' slider.
                                                        Case "SaveGlobalCond"

                                                            Dim tmpcond As EvTrig_BASE = Nothing
                                                            Try
                                                                tmpcond = tempEvGroup.GlobalConditions.GetOne(info.TriggerORActionID, info.EventTriggerGroupID)
                                                            Catch ex As Exception
                                                                tmpcond = Nothing
                                                            End Try
                                                            If tmpcond IsNot Nothing Then

                                                                tmpcond.Misc_Clear(evTrigMISC.WhenTrue)
                                                                tmpcond.Misc_Clear(evTrigMISC.A_EditInUI_TRIG)
                                                                RebuildGlobalCondition = True

                                                            End If
                                                        ' Type selector for a condition slot, parsed like
                                                        ' the action selector but mapping "_" values to
                                                        ' TRIGGER_TYPE.Plug_In. For a non-plug-in value,
                                                        ' tempInstance keeps the Integer default of 0.
                                                        Case "GlobalCond"

                                                            Dim tmpcond As EvTrig_BASE = Nothing
                                                            Try
                                                                tmpcond = tempEvGroup.GlobalConditions.GetOne(info.TriggerORActionID, info.EventTriggerGroupID)
                                                            Catch ex As Exception
                                                                tmpcond = Nothing
                                                            End Try
                                                            Dim newtype As Integer
                                                            Dim tempInstance As Integer
                                                            Dim tempPlugName As String = ""
                                                            Dim tempInterface As String = ""
                                                            Try
                                                                If value.Contains("_") = True Then
                                                                    Dim vals() As String = Split(value, "_")
                                                                    If vals(0).Contains(":") = True Then
                                                                        tempPlugName = MidString(vals(0), 1, ":").Trim
                                                                        tempInterface = MidString(vals(0), 2, ":").Trim
                                                                    Else
                                                                        tempPlugName = vals(0).Trim
                                                                    End If

                                                                    tempInstance = CInt(vals(1))
                                                                    newtype = CInt(TRIGGER_TYPE.Plug_In)
                                                                Else
                                                                    newtype = CInt(Val(value.Trim))
                                                                End If
                                                            Catch ex As Exception
                                                                newtype = -2
                                                            End Try
                                                            If newtype < 0 Then Continue For

                                                            Dim NewTRIGGERTYPE As TRIGGER_TYPE = CType(newtype, TRIGGER_TYPE)

                                                            ' No condition exists at this slot. A new one is
                                                            ' created only if the first pass saw
                                                            ' "NewGlobalCondition" and its group, position and
                                                            ' condition group are all non-negative; otherwise
                                                            ' the field is ignored.
                                                            If tmpcond Is Nothing Then

                                                                If NewGlobalCondition = False OrElse NewCondGroupID < 0 Or NewCondTriggerActionID < 0 Or NewCondConditionGroupID < 0 Then Continue For
                                                                tmpcond = Scheduler.Global_Vars2.EventManager.CreateTrigger(NewTRIGGERTYPE)
                                                                If tmpcond IsNot Nothing Then
                                                                    tmpcond.Misc_Set(evTrigMISC.WhenTrue)
                                                                    tmpcond.Misc_Clear(evTrigMISC.Ignore)

                                                                    ' The new condition goes into the condition group
                                                                    ' recorded in the first pass, with subtype -1. It is
                                                                    ' added at the recorded trigger position, flagged
                                                                    ' WhenTrue and not Ignore.
                                                                    tmpcond.TriggerGroupID = NewCondConditionGroupID
                                                                    tmpcond.TriggerSubType = -1
                                                                    If NewTRIGGERTYPE = TRIGGER_TYPE.Plug_In Then
                                                                        ' A plug-in condition records the plug-in name,
                                                                        ' interface and instance number. Its evRef is set
                                                                        ' from the condition-group ID of this control.
                                                                        Dim plugtrig As EvTrig_PLUGIN = CType(tmpcond, EvTrig_PLUGIN)
                                                                        plugtrig.mvarPIName = tempPlugName
                                                                        plugtrig.mvarPIInstance = tempInterface
                                                                        plugtrig.mvarTI.TANumber = tempInstance
                                                                        plugtrig.mvarTI.evRef = info.EventTriggerGroupID
                                                                        Scheduler.Global_Vars2.EventManager.GenEvRef()
                                                                    End If
                                                                    tempEvGroup.GlobalConditions.Add(tmpcond, NewCondTriggerActionID)
                                                                    RebuildEventsSlider = True

                                                                End If
                                                                RebuildGlobalCondition = True

                                                                Continue For

                                                            Else
                                                                ' A different trigger type, or the same plug-in with
                                                                ' a different instance number, means replacement.
                                                                ' The condition is removed and a new one of the
                                                                ' chosen type is added at the same position and
                                                                ' condition group.
                                                                Dim changedtype As Boolean = False
                                                                If tmpcond.TriggerType <> NewTRIGGERTYPE Then changedtype = True
                                                                If tmpcond.TriggerType = TRIGGER_TYPE.Plug_In Then
                                                                    If CType(tmpcond, EvTrig_PLUGIN).mvarTI.TANumber <> tempInstance Then
                                                                        changedtype = True
                                                                    End If
                                                                End If

                                                                If changedtype = True Then
                                                                    tempEvGroup.GlobalConditions.RemoveAt(info.TriggerORActionID, info.EventTriggerGroupID)

                                                                    tmpcond = Scheduler.Global_Vars2.EventManager.CreateTrigger(NewTRIGGERTYPE)
                                                                    If tmpcond IsNot Nothing Then

                                                                        tmpcond.Misc_Set(evTrigMISC.WhenTrue)
                                                                        tmpcond.Misc_Clear(evTrigMISC.Ignore)
                                                                        tmpcond.TriggerGroupID = info.EventTriggerGroupID
                                                                        tmpcond.TriggerSubType = -1
                                                                        If tmpcond.TriggerType = TRIGGER_TYPE.Plug_In Then
                                                                            Dim condtrig As EvTrig_PLUGIN = CType(tmpcond, EvTrig_PLUGIN)
                                                                            condtrig.mvarPIName = tempPlugName
                                                                            condtrig.mvarPIInstance = tempInterface
                                                                            condtrig.mvarTI.TANumber = tempInstance
                                                                            condtrig.mvarTI.evRef = info.EventTriggerGroupID

                                                                        End If
                                                                        tempEvGroup.GlobalConditions.Add(tmpcond, info.TriggerORActionID)
                                                                        RebuildEventsSlider = True
                                                                    End If

                                                                    RebuildGlobalCondition = True

                                                                    Continue For
                                                                Else
                                                                    ' Same type: only WhenTrue is cleared, and the
                                                                    ' conditions slider is redrawn.
                                                                    tmpcond.Misc_Clear(evTrigMISC.WhenTrue)
                                                                    RebuildGlobalCondition = True
                                                                End If

                                                                Continue For
                                                            End If
                                                        ' The value is a numeric subtype for an existing
                                                        ' condition. Skipped while a blank condition is
                                                        ' being added. A value below 1, or a non-numeric one
                                                        ' (Val gives 0), resets the subtype to -1.
                                                        Case "SubGlobalCond"
                                                            If DoNewBlankGlobalCondition = True Then Continue For


                                                            Dim tmpcond As EvTrig_BASE = Nothing
                                                            Try
                                                                tmpcond = tempEvGroup.GlobalConditions.GetOne(info.TriggerORActionID, info.EventTriggerGroupID)
                                                            Catch ex As Exception
                                                                tmpcond = Nothing
                                                            End Try
                                                            Dim newtype As Integer
                                                            Try
                                                                newtype = CInt(Val(value.Trim))
                                                            Catch ex As Exception
                                                                newtype = -2
                                                            End Try

                                                            If tmpcond IsNot Nothing Then
                                                                If newtype < 1 Then
                                                                    tmpcond.TriggerSubType = -1
                                                                    RebuildGlobalCondition = True

                                                                    Continue For
                                                                End If

                                                                Dim temps As Integer = tmpcond.TriggerSubType
                                                                ' The subtype is stored before ProcessPostUI runs,
                                                                ' so the condition reads the post under its new
                                                                ' subtype.
                                                                tmpcond.TriggerSubType = newtype

                                                                'call triggers post condition ui subroutine if there is ones
                                                                ErrMsg = tmpcond.ProcessPostUI(Data, info.TriggerORActionID)
                                                                If StringIsNullOrEmpty(ErrMsg) = True Then
                                                                    ErrMsg = ""
                                                                End If

                                                                ' The reply "REFRESHACTIONS" is a request, not a
                                                                ' message. It is cleared and the actions slider is
                                                                ' redrawn as well.
                                                                If ErrMsg.Trim = "REFRESHACTIONS" Then
                                                                    ErrMsg = ""
                                                                    RebuildGlobalAction = True
                                                                End If

                                                                RebuildGlobalCondition = True

                                                                ' Example: group 5, condition group 1, trigger 2
                                                                ' gives "DivGlobalConditionMessage_L5_G1_T2". The
                                                                ' condition's message is shown in that div at the
                                                                ' end.
                                                                DivName = "DivGlobalConditionMessage_L" & tempEvGroup.Ref.ToString _
                                                                            & "_G" & info.EventTriggerGroupID.ToString _
                                                                            & "_T" & info.TriggerORActionID.ToString

                                                                Continue For

                                                            End If
                                                        Case "DeleteGlobalCond"
                                                            'did we have a trigger/subtrig/sub condition ?
                                                            If info.EventTriggerGroupID < 0 And info.TriggerORActionID < 0 Then Continue For
                                                            ' Removal happens only when the first pass recorded
                                                            ' a delete click. The condition is removed from its
                                                            ' (TriggerORActionID, EventTriggerGroupID) slot and
                                                            ' both the events and conditions sliders are
                                                            ' rebuilt.
                                                            If DeleteGlobalCondition = True Then
                                                                Dim tmpcond As EvTrig_BASE = Nothing
                                                                Try
                                                                    tmpcond = tempEvGroup.GlobalConditions.GetOne(info.TriggerORActionID, info.EventTriggerGroupID)
                                                                Catch ex As Exception
                                                                    tmpcond = Nothing
                                                                End Try
                                                                If tmpcond IsNot Nothing Then
                                                                    tempEvGroup.GlobalConditions.RemoveAt(info.TriggerORActionID, info.EventTriggerGroupID)
                                                                    RebuildEventsSlider = True
                                                                    RebuildGlobalCondition = True
                                                                End If
                                                            Else
                                                                Continue For
                                                            End If
                                                    End Select


                                                End If
                                            End If

                                        End If
                                    End If


                                Catch ex As Exception
                                    ' A failure in one field is logged to the monitor, and the
                                    ' loop carries on with the next field.
                                    WriteMon("Error", "Exception in post processing (Group, " & Erl.ToString & ") of the Events page: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                End Try
                            End If
                        End If
                    Next
                    ' Adds a blank time condition one step after the chosen one, in the chosen
                    ' condition group, with negative IDs clamped to 0. Chosen trigger 2 in
                    ' condition group 1 gives TriggerGroupID 1 and Add(tempcon, 3); a chosen ID of
                    ' -1 gives Add(tempcon, 1).
                    If DoNewBlankGlobalCondition = True AndAlso ChosenGroupID > 0 Then
                        Try
                            tempEvGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ChosenGroupID)
                        Catch ex As Exception
                            tempEvGroup = Nothing
                        End Try
                        If tempEvGroup IsNot Nothing Then
                            If ChosenConditionGroupID < 0 Then ChosenConditionGroupID = 0
                            If ChosenTriggerActionID < 0 Then ChosenTriggerActionID = 0
                            Dim tempcon As New EvTrig_TIME
                            tempcon.TriggerGroupID = ChosenConditionGroupID
                            tempcon.Misc_Set(evTrigMISC.WhenTrue)

                            tempEvGroup.GlobalConditions.Add(tempcon, ChosenTriggerActionID + 1)
                            RebuildEventsSlider = True
                            RebuildGlobalCondition = True

                        End If
                    End If
                    ' Adds a blank device action in UI edit mode with order one past the chosen
                    ' action ID. A chosen ID of -1 gives order 0.
                    If DoNewBlankGlobalAction = True AndAlso ChosenevGroupID > 0 Then
                        Try
                            tempEvGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ChosenevGroupID)
                        Catch ex As Exception
                            tempEvGroup = Nothing
                        End Try
                        If tempEvGroup IsNot Nothing Then
                            Dim tempDev As New EvACT_DEVICE
                            tempDev.Action_Order = ChosenevActionID + 1
                            tempDev.Misc_Set(evActMISC.A_EditInUI_ACT)
                            tempEvGroup.GlobalActions.Add(tempDev)
                            RebuildEventsSlider = True
                            RebuildGlobalAction = True

                        End If
                    End If
                End If
            End If
        End If

' Every path ends here, either by falling through or by GoTo after a rename, a new group or a new
' event. Only the group left in tempEvGroup is saved and redrawn, even if earlier fields changed
' other groups.
SaveAndRefresh:
        If ((changeUnused = True Or RebuildEventsSlider = True)) Then

            If tempEvGroup IsNot Nothing Then
                ' The group is written to the database before its events slider is redrawn for
                ' this user.
                Database_Utils.DoDBConfigItem(DBDoWhat.Update_Item, tempEvGroup, tempEvGroup.Ref)

                If (changeUnused = True Or RebuildEventsSlider = True) Then
                    DIV_Refresh_Group_Events_Slider(tempEvGroup.Ref, state.UserName)
                End If
            End If
        End If

        ' The conditions and actions sliders are redrawn only for the same final group, and only
        ' when a branch asked for them.
        If RebuildGlobalCondition = True AndAlso tempEvGroup IsNot Nothing Then DIV_Refresh_Global_Conditions_Slider(tempEvGroup.Ref)
        If RebuildGlobalAction = True AndAlso tempEvGroup IsNot Nothing Then DIV_Refresh_Global_Actions_Slider(tempEvGroup.Ref)

        ' A message reaches the page only when ProcessPostUI returned text and a target div was
        ' named for it.
        If String.IsNullOrEmpty(ErrMsg) = False AndAlso String.IsNullOrEmpty(DivName) = False Then divToUpdate.Add(DivName, ErrMsg)

        ' False unless a group rename was applied during this post.
        Return RetBool

    End Function



End Class
End Namespace
