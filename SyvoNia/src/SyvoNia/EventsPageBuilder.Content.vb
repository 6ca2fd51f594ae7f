Imports System.Text
Imports System.Web
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.clsJQuery

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits clsPageBuilder

#Region "Content builders (the page's sliding tabs and their contents)"

    ''' <summary>
    ''' The filter bar above the groups: group and type multi-selects (saved as Select1/Select2 of the
    ''' user's event selector by postBackProc_Selectors) and a reset button.
    ''' </summary>
    Private Function GetPage_Selectors() As String
        Dim sd As clsSelector.clsSelectorData = Nothing
        Try
            sd = gSelectors.GetSelector(PageUserName, clsSelector.D_or_E._Event)
        Catch ex As Exception
            sd = Nothing
        End Try
        Dim sel1() As String = {"All"}
        Dim sel2() As String = {"All"}
        If sd IsNot Nothing Then sel1 = sd.Select1 : sel2 = sd.Select2

        Dim stb As New StringBuilder
        stb.Append(FormStart("EventSelectorsForm", "EventSelectorsForm", "post"))
        Dim ms As New jqMultiSelect("set_group", "Events", False)
        ms.label = "Groups"
        ms.AddItem("All", "All", sel1.Contains("All"))
        For Each g As EventGroup In Scheduler.Global_Vars2.EventManager.GetAllEvGroups
            If g IsNot Nothing Then ms.AddItem(g.Group, g.Group, sel1.Contains(g.Group))
        Next
        stb.Append(ms.Build)
        ms = New jqMultiSelect("set_type", "Events", False)
        ms.label = "Types"
        ms.AddItem("All", "All", sel2.Contains("All"))
        For Each t As String In Scheduler.Global_Vars2.EventManager.TypeListString
            ms.AddItem(t, t, sel2.Contains(t))
        Next
        stb.Append(ms.Build)
        stb.Append(New jqButton("event_filter_reset", "Reset Filters", "Events", False).Build)
        stb.Append(FormEnd())
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Content of one group's tab: its global conditions, global actions and events, each in its
    ''' own sliding tab (ConditionsFor_, ActionsFor_, EventsFor_ + group ref).
    ''' </summary>
    Private Function Content_Group(ByVal GroupRef As Integer, ByVal UserName As String) As String
        Dim grp As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(GroupRef)
        If grp Is Nothing Then Return ""
        Dim adv As Boolean
        Try
            adv = WebUserInformation.Data(UserName).ActionModeAdvanced
        Catch ex As Exception
            adv = False
        End Try
        Dim stb As New StringBuilder
        Dim tab As New jqSlidingTab("ConditionsFor_" & GroupRef.ToString, "Events", False)
        tab.callGetOnOpenClose = True
        tab.tab.tabName.Selected = "Group Conditions:"
        tab.tab.tabName.Unselected = Util_GroupTabLabel("Group Conditions", grp.GlobalConditions.Count)
        tab.tab.t = AddNBSP(1)
        stb.Append(tab.Build)
        tab = New jqSlidingTab("ActionsFor_" & GroupRef.ToString, "Events", False)
        tab.callGetOnOpenClose = True
        tab.tab.tabName.Selected = "Group Actions:"
        tab.tab.tabName.Unselected = Util_GroupTabLabel("Group Actions", grp.GlobalActions.Count)
        tab.tab.t = AddNBSP(1)
        stb.Append(tab.Build)
        tab = New jqSlidingTab("EventsFor_" & GroupRef.ToString, "Events", False)
        tab.callGetOnOpenClose = True
        tab.initiallyOpen = True
        tab.tab.tabName.Selected = Content_Tab_Selected_Group_Events(grp.Group, GroupRef.ToString, UserName)
        tab.tab.tabName.Unselected = "Events"
        tab.tab.t = Content_Group_All_Events(GroupRef, adv, UserName)
        stb.Append(tab.Build)
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Every event of the group that passes the user's selectors (as EventsbyGroup filters them),
    ''' each in its EntireEvent_ div.
    ''' </summary>
    Private Function Content_Group_All_Events(ByVal GroupRef As Integer, ByVal AdvancedMode As Boolean, ByVal UserName As String) As String
        Dim stb As New StringBuilder
        Dim colEV As List(Of List(Of EventClass)) = Scheduler.Global_Vars2.EventManager.EventsbyGroup(True, True, UserName)
        If colEV Is Nothing Then Return AddNBSP(1)
        For Each lsEF As List(Of EventClass) In colEV
            If lsEF Is Nothing Then Continue For
            For Each ev As EventClass In lsEF
                If ev Is Nothing OrElse ev.EvGroup Is Nothing OrElse ev.EvGroup.Ref <> GroupRef Then Continue For
                stb.Append(DivStart("EntireEvent_" & ev.evRef.ToString, "") & vbCrLf)
                stb.Append(Content_SingleEvent(ev, AdvancedMode))
                stb.Append(DivEnd() & vbCrLf)
            Next
        Next
        If stb.Length = 0 Then Return AddNBSP(1)
        Return stb.ToString
    End Function

    ''' <summary>
    ''' One event: a sliding tab (EventTab_ + ref) whose header is the selected/unselected event
    ''' header and whose content is the triggers, the actions and the options tab.
    ''' </summary>
    Private Shared Function Content_SingleEvent(ByRef ev As EventClass, ByVal AdvancedMode As Boolean) As String
        If ev Is Nothing Then Return ""
        Dim tab As New jqSlidingTab("EventTab_" & ev.evRef.ToString, "Events", False)
        tab.initiallyOpen = ev.UIExpanded
        tab.tab.tabName.Selected = Content_Tab_Selected_SingleEvent(ev)
        tab.tab.tabName.Unselected = Content_Tab_UnSelected_SingleEvent(ev)
        Dim stb As New StringBuilder
        stb.Append(DivStart("EventTriggers_" & ev.evRef.ToString, "") & Content_SingleEvent_Triggers(ev) & DivEnd())
        stb.Append(DivStart("EventActions_" & ev.evRef.ToString, "") & Content_SingleEvent_Actions(ev, AdvancedMode) & DivEnd())
        Dim opt As New jqSlidingTab("EventOptionsTab_" & ev.evRef.ToString, "Events", False)
        opt.callGetOnOpenClose = True
        opt.tab.tabName.Unselected = "Options"
        opt.tab.t = AddNBSP(1)
        stb.Append(opt.Build)
        tab.tab.t = stb.ToString
        Return tab.Build
    End Function

    ''' <summary>The event's actions, group by group ("_ref_Gg_Ai" ids), with THEN in front.</summary>
    Private Shared Function Content_SingleEvent_Actions(ByRef ev As EventClass, ByVal AdvancedMode As Boolean) As String
        If ev Is Nothing OrElse ev.ConditionalActions Is Nothing Then Return ""
        Dim stb As New StringBuilder
        For g As Integer = 0 To ev.ConditionalActions.Count - 1
            If ev.ConditionalActions(g) Is Nothing Then Continue For
            stb.Append(Util_ActionRows(ev.ConditionalActions(g).GetAll, "_" & ev.evRef.ToString & "_G" & g.ToString, "Act", "EventActForm", ev.evRef, "EventActions_" & ev.evRef.ToString, AdvancedMode, enumAddButtonsType.Action))
        Next
        Return stb.ToString
    End Function

    ''' <summary>The group's global actions ("GlobalAct_Lref_Ai" ids, handled by postBackProc_Group).</summary>
    Private Shared Function Content_Global_Actions(ByVal GroupRef As Integer, ByVal AdvancedMode As Boolean) As String
        Dim grp As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(GroupRef)
        If grp Is Nothing Then Return ""
        Return Util_ActionRows(grp.GlobalActions.GetAll, "_L" & GroupRef.ToString, "GlobalAct", "GlobalActForm", GroupRef, "ActionsFor_" & GroupRef.ToString & "_content", AdvancedMode, enumAddButtonsType.GlobalActions)
    End Function

    ''' <summary>The group's global conditions ("GlobalCond_Lref_Ti" ids, handled by postBackProc_Group).</summary>
    Private Shared Function Content_Global_Conditions(ByVal GroupRef As Integer) As String
        Dim grp As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(GroupRef)
        If grp Is Nothing Then Return ""
        Dim trigs() As EvTrig_BASE = grp.GlobalConditions.GetAll
        Dim stb As New StringBuilder
        stb.Append(HTML_StartTable(0, 0, 100) & vbCrLf)
        If trigs Is Nothing OrElse trigs.Length = 0 Then
            stb.Append(HTML_StartRow() & HTML_StartCell("", 20, HTML_Align.Left, True) & "No group conditions" & "</td>" & HTML_StartCell("", 1, HTML_Align.Center, True))
            stb.Append(Util_Add_Event_End_Buttons("_L" & GroupRef.ToString, "GlobalCondForm_L" & GroupRef.ToString, GroupRef, enumEditButtonMode.NoButton, False, False, False, False, True, enumAddButtonsType.GlobalConditions, False))
            stb.Append("</td></tr>" & vbCrLf)
        Else
            For i As Integer = 0 To trigs.Length - 1
                Dim trig As EvTrig_BASE = trigs(i)
                If trig Is Nothing Then Continue For
                Dim sUnique As String = "_L" & GroupRef.ToString & "_T" & i.ToString
                Dim bEdit As Boolean = Not trig.TriggerConfigured OrElse trig.Misc(evTrigMISC.ShowError)
                stb.Append(HTML_StartRow(IIf(i Mod 2 = 0, "event_Triggers_0", "event_Triggers_1")) & HTML_StartCell("event_CondThen_Width", 1, HTML_Align.None, True))
                stb.Append(IIf(i = 0, "IF", "AND IF") & "</td>" & HTML_StartCell("event_if_then_text", 16, HTML_Align.Left, False))
                If bEdit Then
                    stb.Append(Util_GetFullTriggerList(trig.TriggerType, trig, "GlobalCond" & sUnique, "ConditionsFor_" & GroupRef.ToString & "_content", True, True).Build())
                    stb.Append(trig.BuildUI(sUnique))
                Else
                    stb.Append(trig.FormatUI())
                End If
                stb.Append("</td>" & HTML_StartCell("", 3, HTML_Align.Center, True))
                stb.Append(Util_Add_Event_End_Buttons(sUnique, "GlobalCondForm" & sUnique, GroupRef, CType(CInt(bEdit), enumEditButtonMode), False, False, False, True, i = trigs.Length - 1, enumAddButtonsType.GlobalConditions, False))
                stb.Append("</td></tr>" & vbCrLf)
            Next
        End If
        stb.Append("</table>" & vbCrLf)
        Return stb.ToString
    End Function

    ''' <summary>Options tab of one event: check boxes and the retrigger delay handled by postBackProc_Events.</summary>
    Private Shared Function Content_SingleEvent_Options(ByRef ev As EventClass) As String
        If ev Is Nothing Then Return ""
        Dim r As String = "_" & ev.evRef.ToString
        Dim stb As New StringBuilder
        stb.Append(FormStart("EventOptions" & r, "EO" & r, "post"))
        stb.Append(Util_OptionBox("OptionPriorityEvent" & r, "Priority event", ev.MiscCheck(evMISC.ace_Priority)))
        stb.Append(Util_OptionBox("OptionIncludePF" & r, "Include in the preferred list", ev.MiscCheck(evMISC.ace_OR_IsPreferred)))
        stb.Append(Util_OptionBox("OptionVoiceCommand" & r, "Voice command", ev.MiscCheck(evMISC.ace_VoiceCommand)))
        stb.Append(Util_OptionBox("OptionDeleteAfterTrigger" & r, "Delete after the event triggers", ev.MiscCheck(evMISC.ace_Delete_After_Trigger)))
        stb.Append(Util_OptionBox("OptionNoLog" & r, "Do not log this event", ev.MiscCheck(evMISC.Execute_NoLog)))
        stb.Append(Util_OptionBox("OptionSecurity" & r, "Only an admin can edit", ev.MiscCheck(evMISC.Admin_Can_Edit)))
        Dim tb As New jqTextBox("OptionDelayRetrigger" & r, "text", TimeSpan.FromSeconds(ev.Retrigger_Delay).ToString, "Events", 10, True)
        tb.dialogCaption = "Cannot re-run for (hh:mm:ss)"
        stb.Append("Cannot re-run for: " & tb.Build)
        stb.Append(FormEnd())
        Return stb.ToString
    End Function

    ''' <summary>The type of an event: a drop list of known types, or the NewType_ text box.</summary>
    Private Shared Function Content_Group_Type_Reassign_DropList(ByRef ev As EventClass) As String
        If ev.ReassignTypeTextBoxMode Then
            Return New jqTextBox("NewType_" & ev.evRef.ToString, "text", "", "Events", 20, True).Build
        End If
        Return Util_GetTypeListTypeSelected(If(ev.sType, ""), "TypeSelect_" & ev.evRef.ToString, True).Build
    End Function

    ''' <summary>The group of an event: a drop list of groups ("-1-1" asks for a new name), or the EventGroupNameText_ text box.</summary>
    Private Shared Function Content_Group_Reassign_DropList(ByRef ev As EventClass) As String
        If ev.ReassignGroupTextBoxMode Then
            Return New jqTextBox("EventGroupNameText_" & ev.evRef.ToString, "text", "", "Events", 30, True).Build
        End If
        Dim dl As New jqDropList("EventGroupName_" & ev.evRef.ToString, "Events", True)
        dl.AddItem("(Enter New Group Name)", "-1-1", False)
        For Each g As EventGroup In Scheduler.Global_Vars2.EventManager.GetAllEvGroups
            If g IsNot Nothing Then dl.AddItem(g.Group, g.Group, ev.EvGroup IsNot Nothing AndAlso ev.EvGroup.Ref = g.Ref)
        Next
        Return dl.Build
    End Function

    ''' <summary>Refreshes the closed labels of the group's conditions and actions tabs (their counts).</summary>
    Private Sub UpdateGroupActionsConditionsUnselectedTabStatus(ByVal GroupRef As Integer)
        Dim grp As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(GroupRef)
        If grp Is Nothing Then Exit Sub
        divToUpdate.Add("ConditionsFor_" & GroupRef.ToString & "_unsel", Util_GroupTabLabel("Group Conditions", grp.GlobalConditions.Count))
        divToUpdate.Add("ActionsFor_" & GroupRef.ToString & "_unsel", Util_GroupTabLabel("Group Actions", grp.GlobalActions.Count))
    End Sub

    Private Shared Function Util_GroupTabLabel(ByVal sLabel As String, ByVal iCount As Integer) As String
        Return sLabel & " (" & iCount.ToString & ")"
    End Function

    Private Shared Function Util_OptionBox(ByVal sName As String, ByVal sLabel As String, ByVal bChecked As Boolean) As String
        Dim cb As New jqCheckBox(sName, sLabel, "Events", True, False)
        cb.checked = bChecked
        Return cb.Build & "<br>" & vbCrLf
    End Function

    ''' <summary>
    ''' Rows of actions: THEN, the action (its type list and BuildUI editor while unconfigured or in
    ''' advanced mode, else its FormatUI text) and the end buttons.
    ''' </summary>
    Private Shared Function Util_ActionRows(ByVal acts() As EvAct_BASE, ByVal sPrefix As String, ByVal sName As String, ByVal sForm As String, ByVal iRef As Integer, ByVal sDiv As String, ByVal AdvancedMode As Boolean, ByVal AddType As enumAddButtonsType) As String
        Dim stb As New StringBuilder
        stb.Append(HTML_StartTable(0, 0, 100) & vbCrLf)
        If acts Is Nothing OrElse acts.Length = 0 Then
            stb.Append(HTML_StartRow() & HTML_StartCell("", 20, HTML_Align.Left, True) & "No actions" & "</td>" & HTML_StartCell("", 1, HTML_Align.Center, True))
            stb.Append(Util_Add_Event_End_Buttons(sPrefix, sForm & sPrefix, iRef, enumEditButtonMode.NoButton, False, False, False, False, True, AddType, False))
            stb.Append("</td></tr>" & vbCrLf)
        Else
            For i As Integer = 0 To acts.Length - 1
                Dim act As EvAct_BASE = acts(i)
                If act Is Nothing Then Continue For
                Dim sUnique As String = sPrefix & "_A" & i.ToString
                Dim bEdit As Boolean = AdvancedMode OrElse Not act.ActionConfigured
                stb.Append(HTML_StartRow(IIf(i Mod 2 = 0, "event_Actions_0", "event_Actions_1")) & HTML_StartCell("event_CondThen_Width", 1, HTML_Align.None, True))
                stb.Append(IIf(i = 0, "THEN", AddNBSP(3)) & "</td>" & HTML_StartCell("event_if_then_text", 16, HTML_Align.Left, False))
                If Not String.IsNullOrEmpty(act.UIMessage) Then stb.Append(act.UIMessage & "<br>") : act.UIMessage = ""
                If bEdit Then
                    stb.Append(Util_GetFullActionList(act.Action_Type, act, sName & sUnique, sDiv, AddType = enumAddButtonsType.GlobalActions).Build())
                    stb.Append(act.BuildUI(sUnique))
                Else
                    stb.Append(act.FormatUI())
                End If
                stb.Append("</td>" & HTML_StartCell("", 3, HTML_Align.Center, True))
                stb.Append(Util_Add_Event_End_Buttons(sUnique, sForm & sUnique, iRef, CType(CInt(bEdit), enumEditButtonMode), False, False, False, acts.Length > 1, i = acts.Length - 1, AddType, False))
                stb.Append("</td></tr>" & vbCrLf)
            Next
        End If
        stb.Append("</table>" & vbCrLf)
        Return stb.ToString
    End Function

#End Region

End Class
End Namespace
