' Builds HTML fragments for an events page: the trigger list of one event, each trigger row inside
' it, an advanced-mode toggle button, and the header row of an event group.
' Content_SingleEvent_Triggers walks every trigger group and index and wraps each trigger in a
' drag div and a form. It hands the row itself to Content_SingleEvent_Triggers_SingleTriggerRow,
' which picks edit or display mode from the trigger's flags. The row builder then emits the IF /
' AND IF / OR IF label, the trigger selectors or formatted text, the end buttons and the trigger's
' own UI. Both trigger builders catch exceptions and put the message into the returned HTML
' instead of throwing.
Imports Scheduler
Imports Scheduler.Classes
Imports System.Text
Imports Scheduler.clsDeviceValue
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits clsPageBuilder

#Region "Old Content Functions - Individual Triggers"
    ''' <summary>
    ''' Returns the concatenated HTML for all triggers of the event, or an empty string when the
    ''' event is Nothing or has no trigger groups. It may change the event by creating its trigger
    ''' collection and by stamping evRef on each trigger it reads.
    ''' </summary>
    Private Shared Function Content_SingleEvent_Triggers(ByRef ev As EventClass) As String

        If ev Is Nothing Then Return ""

        Dim str As New Text.StringBuilder

        Try

            ' A missing collection is created first so that GroupCount below can be read without a
            ' null reference.
            If ev.Triggers Is Nothing Then ev.Triggers = New clsTriggersInEvent(ev.evRef)

            Dim TrigData As EvTrig_BASE
            Dim tGroup As Integer
            Dim GroupCount As Integer
            Dim tIndex As Integer
            Dim TrigCount As Short
            Dim tUI As String = ""

            GroupCount = ev.Triggers.GroupCount

            If GroupCount = 0 Then
                Return "" ' If the event is selected to be deleted, then there are no triggers.
            End If

            Dim AdvancedMode As Boolean

            ' AdvancedMode is passed as ForceEdit to the row builder, so in advanced mode every
            ' row is rendered in edit mode.
            AdvancedMode = ev.MiscCheck(evMISC.ShowAdvanced)

            For tGroup = 0 To GroupCount - 1
                TrigCount = ev.Triggers.CountInGroup(tGroup)

                ' An empty group still gets one pass, so GetOne(0, group) is tried. If that yields
                ' Nothing, the group produces no markup.
                If TrigCount = 0 Then
                    TrigCount = 1
                End If

                For tIndex = 0 To TrigCount - 1

                    ' Can sometimes error, especially if an upgrade is not set up well... (due to casting?)
                    Try
                        ' A failed fetch is treated the same as a missing trigger: the index is
                        ' skipped and the loop goes on.
                        TrigData = ev.Triggers.GetOne(tIndex, tGroup)
                    Catch ex As Exception
                        TrigData = Nothing
                    End Try

                    If TrigData IsNot Nothing Then
                        ' The trigger's evRef is overwritten with the owning event's reference
                        ' before any rendering uses it.
                        TrigData.evRef = ev.evRef

                        ' The following var is used for some of the javascript to identify all of the objects that need hiding.
                        tUI = "_" + ev.evRef.ToString + "_G" + tGroup.ToString + "_T" + tIndex.ToString

                        ' Accept divs go only between middle triggers. With 4 triggers, indices 1
                        ' and 2 get one and indices 0 and 3 do not. With 2 triggers, no index gets
                        ' one.
                        If tIndex > 0 And tIndex <> (TrigCount - 1) Then   ' Add an accept div
                            str.Append(clsJQuery.DivStart("DivTrigDragAccept" + tUI, "DivTrigDragClass", False, True, ".DivTrigDragClass", "", "Events"))
                            str.Append(clsJQuery.DivEnd())
                        End If

                        ' Does not seem to need any indexes or information...?
                        str.Append(clsJQuery.DivStart("DivTrigDrag" + tUI, "DivTrigDragClass", IIf(tIndex = 0, False, True), IIf(tIndex = 0, False, True), ".DivTrigDragClass", "", "Events"))

                        ' The form name built here, "EventTrigForm" & tUI, is the same one the row
                        ' builder passes to Util_Add_Event_End_Buttons, so the two must stay in
                        ' step. For event 12, group 1, trigger 2, tUI is "_12_G1_T2".
                        str.Append(FormStart("EventTrigForm" + tUI, "ETF" + tUI, "post") + vbCrLf)
                        str.Append(HTML_StartTable(0, 0, 100) + vbCrLf)

                        ' LastOne is True only for the final index in the group. It is forwarded
                        ' to the row builder, which passes it on to the end buttons.
                        Dim LastOne As Boolean = IIf(tIndex = (TrigCount - 1), True, False)

                        str.Append(DivStart("DivTrigger" + tUI, "") + vbCrLf)
                        str.Append(Content_SingleEvent_Triggers_SingleTriggerRow(ev, TrigData, tUI, tIndex, tGroup, LastOne, AdvancedMode))
                        str.Append(DivEnd() + vbCrLf)
                        ' The table opened by HTML_StartTable is closed by hand here, before the
                        ' form is closed, so the nesting stays balanced.
                        str.Append("</table>" + vbCrLf + vbCrLf)
                        str.Append(FormEnd() + vbCrLf)

                        ' Closes the drag div opened just before the form, so each trigger forms
                        ' one self-contained block.
                        str.Append(clsJQuery.DivEnd())
                    End If
                Next
            Next

        Catch ex As Exception
            ' Any exception in the loop is logged and its message is appended after whatever HTML
            ' was already built. The caller gets a partial list rather than an error.
            If ev IsNot Nothing Then
                WriteMon("Error", "Exception rendering triggers for event " & EventName(ev) & " (" & ev.evRef.ToString & ") : " & ex.Message)
                str.Append("<br>" + vbCrLf + "Exception rendering triggers for event " & EventName(ev) & " (" & ev.evRef.ToString & ") : " & ex.Message)
            Else
                WriteMon("Error", "Exception rendering triggers for event because it is potentially 'Nothing': " & ex.Message)
                str.Append("<br>" + vbCrLf + "Exception rendering triggers for event because it is potentially 'Nothing': " & ex.Message)
            End If
        End Try

        Return str.ToString
    End Function

    ''' <summary>
    ''' Builds the table rows for one trigger. When ev is Nothing or sUnique is blank, it returns
    ''' error text instead. A Nothing trigger is rendered as a type selector preset to Manual. Mode
    ''' flags on the trigger may be cleared as a side effect.
    ''' </summary>
    Private Shared Function Content_SingleEvent_Triggers_SingleTriggerRow(ByRef ev As EventClass, ByRef Trig As EvTrig_BASE, ByRef sUnique As String, ByRef iTrig As Integer, ByRef TrigGroup As Integer, ByVal LastOne As Boolean, Optional ByVal ForceEdit As Boolean = False) As String

        If ev Is Nothing Then Return "Error rendering trigger row (Group=" & TrigGroup.ToString & ", TrigIndex=" & iTrig.ToString & "): The event reference passed is NOTHING."
        If StringIsNullOrEmpty(sUnique) Then Return "Error rendering trigger row (Group=" & TrigGroup.ToString & ", TrigIndex=" & iTrig.ToString & "): The unique ID string is NOTHING."

        Dim str As New Text.StringBuilder
        Dim bEditMode As Boolean = False
        Dim bForceUITrig As Boolean = False
        ' Row colour alternates by index within the group: even indices use event_Triggers_0 and
        ' odd indices use event_Triggers_1.
        Dim sCssClass As String = IIf(iTrig Mod 2 = 0, "event_Triggers_0", "event_Triggers_1")

        Try

            ' In forced edit mode, a configured trigger loses its ShowUIError flag, but edit mode
            ' is kept either way.
            If ForceEdit Then
                bEditMode = True

                If Trig IsNot Nothing Then
                    If Trig.TriggerConfigured Then
                        If Trig.Misc(evTrigMISC.ShowUIError) Then
                            Trig.Misc_Clear(evTrigMISC.ShowUIError)
                        End If
                    End If
                End If
            Else

                ' Without forcing, edit mode comes from an unconfigured trigger, the ShowError
                ' flag or a lingering ShowUIError. For configured triggers ShowUIError is cleared
                ' first, so only ShowError can push them into edit mode.
                If Trig IsNot Nothing Then

                    Dim bShowError As Boolean = Trig.Misc(evTrigMISC.ShowError)

                    If Trig.TriggerConfigured Then
                        ' Trigger is configured. Trigger is not in Edit Mode. Don' show the edit trigger line.
                        If Trig.Misc(evTrigMISC.ShowUIError) Then
                            Trig.Misc_Clear(evTrigMISC.ShowUIError)
                        End If
                    Else
                        ' Trigger is not configured. Show the edit trigger line.
                        bEditMode = True
                    End If

                    If bShowError Then
                        bEditMode = True
                    End If

                    If Trig.Misc(evTrigMISC.ShowUIError) Then
                        bEditMode = True
                    End If

                Else
                    ' With no trigger object, the row must be editable so a trigger type can be
                    ' chosen.
                    bEditMode = True
                End If
            End If

            Dim tAndOr As enumAndOr = Nothing

            ' The label comes from position. Group 0, index 0 gives IF. The first trigger of any
            ' later group gives OR IF, for example group 1 index 0. Every other trigger gives AND
            ' IF, for example group 1 index 2.
            If iTrig = 0 And TrigGroup = 0 Then
                tAndOr = enumAndOr._If
            Else
                If iTrig = 0 Then
                    tAndOr = enumAndOr._Or
                Else
                    tAndOr = enumAndOr._And
                End If
            End If

            Dim ddl_AndOr As clsJQuery.jqDropList

            ' OR IF rows start a new group, so a blank spacer row spanning 20 columns goes above
            ' them.
            If tAndOr = enumAndOr._Or Then
                str.Append(HTML_StartRow(sCssClass) + vbCrLf)
                str.Append(HTML_StartCell("event_CondThen_Width_Or_Spacer", 20, HTML_Align.None, True, 6) + vbCrLf)
                str.Append(AddNBSP(1))
                str.Append("</td>" + vbCrLf)
                str.Append("</tr>" + vbCrLf + vbCrLf)
            End If

            If Trig IsNot Nothing Then
                ' UIMessage is shown once in its own row and then cleared, so it does not appear
                ' again on the next render.
                If Not String.IsNullOrEmpty(Trig.UIMessage.Trim) Then
                    str.Append(HTML_StartRow() + vbCrLf)
                    str.Append(HTML_StartCell("event_Message", 20, HTML_Align.Left, True) + vbCrLf)
                    str.Append(Trig.UIMessage)
                    Trig.UIMessage = ""
                    str.Append("</td>" + vbCrLf)
                    str.Append("</tr>" + vbCrLf + vbCrLf)
                End If
            End If


            str.Append(HTML_StartRow(sCssClass) + vbCrLf)


            str.Append(HTML_StartCell("event_CondThen_Width", 1, HTML_Align.None, True) + vbCrLf)

            ddl_AndOr = New clsJQuery.jqDropList("TrigIFANDIFORIF" & sUnique, "Events", True)

            ' AND IF rows are indented three spaces so they read as part of the group above.
            If tAndOr = enumAndOr._And Then
                str.Append(AddNBSP(3) & vbCrLf)
            End If

            ' The AND/OR dropdown appears only in edit mode and never for the first trigger of
            ' group 0, which always shows plain IF. An undefined label prints "(Error)".
            If bEditMode And ((iTrig > 0) Or (TrigGroup > 0)) Then
                ddl_AndOr.AddItem("AND IF", "and if", IIf(tAndOr = enumAndOr._And, True, False))
                ddl_AndOr.AddItem("OR IF", "or if", IIf(tAndOr = enumAndOr._Or, True, False))
                str.Append(ddl_AndOr.Build())
            Else
                Select Case tAndOr
                    Case enumAndOr._And
                        str.Append("AND IF" + vbCrLf)
                    Case enumAndOr._If
                        str.Append("IF" + vbCrLf)
                    Case enumAndOr._Or
                        str.Append("OR IF" + vbCrLf)
                    Case enumAndOr._Undefined
                        str.Append("(Error)" + vbCrLf)
                End Select
            End If

            str.Append("</td>" + vbCrLf)

            str.Append(HTML_StartCell("event_if_then_text", 16, HTML_Align.Left, False) + vbCrLf)

            ' Triggers in an AND position are marked as conditions. The first trigger of each
            ' group is not.
            If Trig IsNot Nothing Then
                If tAndOr = enumAndOr._And Then
                    Trig.Condition = True
                Else
                    Trig.Condition = False
                End If

                Dim SubTrigNames() As structTNUI
                ' The sub-trigger names are fetched with the same AND flag. A Nothing result
                ' prints "Error." and no selector at all.
                SubTrigNames = Util_SubTriggerNames(Trig, IIf(tAndOr = enumAndOr._And, True, False), True)

                If SubTrigNames Is Nothing Then
                    str.Append("Error.")

                Else
                    ' With ShowUIError set, the full trigger list is shown. For an AND row whose
                    ' type is Manual, the list is built with an undefined type instead. A
                    ' sub-trigger list follows only when there are at least two names.
                    If Trig.Misc(evTrigMISC.ShowUIError) Then
                        If tAndOr = enumAndOr._And And Trig.TriggerType = TRIGGER_TYPE.Manual Then

                            str.Append(Util_GetFullTriggerList(TRIGGER_TYPE.undefined, Trig, "Trig" & sUnique, "DivTrigger" & sUnique, IIf(tAndOr = enumAndOr._And, True, False), True).Build())
                        Else

                            str.Append(Util_GetFullTriggerList(Trig.TriggerType, Trig, "Trig" & sUnique, "DivTrigger" & sUnique, IIf(tAndOr = enumAndOr._And, True, False), True).Build())
                        End If


                        If SubTrigNames.Count > 1 Then
                            str.Append(Util_SubTNUI_To_DropList(SubTrigNames, "SubTrig" & sUnique, Trig, Trig.TriggerSubType, "DivTrigger" & sUnique).Build())
                        End If
                    Else
                        ' In edit mode with several sub-triggers, the type list is shown only
                        ' while the subtype is still negative, then the subtype list follows. With
                        ' one or no sub-trigger, only the type list is shown.
                        If bEditMode Then
                            If SubTrigNames.Count > 1 Then
                                If Trig.TriggerSubType < 0 Then
                                    str.Append(Util_GetFullTriggerList(Trig.TriggerType, Trig, "Trig" & sUnique, "DivTrigger" & sUnique, IIf(tAndOr = enumAndOr._And, True, False), True).Build())
                                End If

                                str.Append(Util_SubTNUI_To_DropList(SubTrigNames, "SubTrig" & sUnique, Trig, Trig.TriggerSubType, "DivTrigger" & sUnique).Build())
                            Else
                                str.Append(Util_GetFullTriggerList(Trig.TriggerType, Trig, "Trig" & sUnique, "DivTrigger" & sUnique, IIf(tAndOr = enumAndOr._And, True, False), True).Build())
                            End If
                        Else
                            ' Display mode shows the trigger's formatted text. bForceUITrig stops
                            ' the trigger's editing UI from being added below.
                            str.Append(Trig.FormatUI())
                            bForceUITrig = True
                        End If
                    End If
                End If

            Else
                str.Append(Util_GetFullTriggerList(TRIGGER_TYPE.Manual, Trig, "Trig" & sUnique, "DivTrigger" & sUnique, IIf(tAndOr = enumAndOr._And, True, False), True).Build())
            End If

            str.Append("</td>" + vbCrLf)

            str.Append(HTML_StartCell("", 3, HTML_Align.Center, True) + vbCrLf)
            ' CInt gives -1 for True and 0 for False, and that value is cast to
            ' enumEditButtonMode. The fourth-from-last Boolean is True only when the event holds
            ' two or more triggers.
            str.Append(Util_Add_Event_End_Buttons(sUnique, "EventTrigForm" & sUnique, ev.evRef, CType(CInt(bEditMode), enumEditButtonMode), False, False, False,
                                                    IIf(ev.Triggers.Count < 2, False, True), LastOne, enumAddButtonsType.Trigger, False))
            str.Append("</td>" + vbCrLf)

            str.Append("</tr>" + vbCrLf + vbCrLf)

            Dim UIString As String = ""

            ' The trigger's own editor row is added in edit mode or when ShowUIError is set,
            ' unless display text was already emitted. Its cells span 1 plus 19 columns, matching
            ' the 1 + 16 + 3 of the main row.
            If Trig IsNot Nothing AndAlso Not bForceUITrig AndAlso (Trig.Misc(evTrigMISC.ShowUIError) Or bEditMode) Then

                UIString = Trig.BuildUI(sUnique)

                If Not StringIsNullOrEmpty(UIString) Then
                    str.Append(HTML_StartRow(sCssClass) + vbCrLf)
                    str.Append(HTML_StartCell("", 1, HTML_Align.Center, True) + vbCrLf)
                    str.Append(AddNBSP(1) + vbCrLf)
                    str.Append("</td>" + vbCrLf)

                    str.Append(HTML_StartCell("", 19, HTML_Align.Left, False) + vbCrLf)
                    str.Append(UIString)

                    str.Append("</td>" + vbCrLf)
                    str.Append("</tr>" + vbCrLf + vbCrLf)
                End If
            End If


            Return str.ToString()

        Catch ex As Exception
            ' Any exception yields the message as the row's content, so one faulty trigger does
            ' not break the whole list.
            Return "Exception rendering Trigger Row: " & ex.Message
        End Try
    End Function
#End Region

#Region "Old Content Functions - Events Tab Behavior"
    ''' <summary>
    ''' Returns the HTML for one toggle button. Its ID uses the incoming bAdvanced before any
    ''' inversion: "AdvancedMode_L", "5", True gives "AdvancedMode_L5_True". When bFromActions is
    ''' True, the flag is inverted only to choose the icon and tooltip.
    ''' </summary>
    Public Shared Function AddAdvancedButton(ByVal id As String, ByVal bAdvanced As Boolean, ByVal sGroupID As String, ByVal bFromActions As Boolean) As String

        Dim jq_ToggleAdvanced As clsJQuery.jqButton = Nothing

        jq_ToggleAdvanced = New clsJQuery.jqButton(id & sGroupID & "_" & bAdvanced.ToString, "", "Events", False)

        If bFromActions Then bAdvanced = Not bAdvanced

        If bAdvanced Then
            jq_ToggleAdvanced.imagePathNormal = "\images\HomeSeer\ui\" & "advanced.png"
            If bFromActions Then
                jq_ToggleAdvanced.toolTip = "Advanced Options are Available, Click to Enable"
            Else
                jq_ToggleAdvanced.toolTip = "Advanced Editing Mode is Enabled"
            End If
        Else
            jq_ToggleAdvanced.imagePathNormal = "\images\HomeSeer\ui\" & "basic.png"
            jq_ToggleAdvanced.toolTip = "Standard Editing Mode is Enabled"
        End If

        Return jq_ToggleAdvanced.Build


    End Function

    ''' <summary>
    ''' Builds the header table of one event group, with the Add, Expand/Collapse, Advanced and
    ''' Delete buttons and a solid separator line. It returns error text when the user name is
    ''' Nothing or blank.
    ''' </summary>
    Private Shared Function Content_Tab_Selected_Group_Events(ByRef sGroup As String, ByRef sGroupID As String, ByVal UName As String) As String

        If UName Is Nothing Then Return "Error, user name is nothing."
        If String.IsNullOrEmpty(UName.Trim) Then Return "Error, user name is an empty value."

        Dim str As New Text.StringBuilder()
        Dim jq_NewButton As clsJQuery.jqButton = Nothing

        str.Append(HTML_StartTable(0, 0, 100) + vbCrLf)

        str.Append(HTML_StartRow() + vbCrLf)
        str.Append(HTML_StartCell("", 3, HTML_Align.Left, True) + vbCrLf)

        str.Append("Events:")
        str.Append(AddNBSP(4) + vbCrLf)
        jq_NewButton = New clsJQuery.jqButton("AddEventTo_" & sGroupID, "", "Events", False)
        jq_NewButton.toolTip = "Add an event to the group"
        jq_NewButton.imagePathNormal = "\images\HomeSeer\ui\" & "Add_Below.png"

        str.Append(jq_NewButton.Build + vbCrLf)


        Dim bExpandAll As Boolean = False
        Dim CurrentEvGroup As EventGroup = Nothing

        Try
            ' The group is looked up by name first, then by numeric ID. Val takes the leading
            ' number of the string, so "12abc" becomes 12, and text with no leading digits becomes
            ' 0.
            CurrentEvGroup = EventManager.GetEvGroup(sGroup)
        Catch ex As Exception
            CurrentEvGroup = Nothing
        End Try

        If CurrentEvGroup Is Nothing Then
            Try
                CurrentEvGroup = EventManager.GetEvGroup(Convert.ToInt32(Val(sGroupID.Trim)))
            Catch ex As Exception
                CurrentEvGroup = Nothing
            End Try
        End If

        If CurrentEvGroup IsNot Nothing Then
            Dim events As List(Of EventClass) = EventManager.GetEvents(CurrentEvGroup.Ref, "All Types")

            ' If any event in the group is expanded, a Collapse All button is shown. With no group
            ' found, or no expanded events, Expand All is shown.
            If events IsNot Nothing AndAlso events.Count > 0 Then
                For Each ev As EventClass In events
                    If ev IsNot Nothing Then
                        If ev.UIExpanded Then
                            bExpandAll = True
                            Exit For
                        End If
                    End If
                Next
            End If
        Else
            bExpandAll = False
        End If

        If bExpandAll Then
            jq_NewButton = New clsJQuery.jqButton("CollapseAllEventsIn_" & sGroupID, "", "Events", False)
            jq_NewButton.imagePathNormal = "\images\HomeSeer\ui\" & "Collapse.png"
            jq_NewButton.toolTip = "Collapse all of the events in this event group."
        Else
            jq_NewButton = New clsJQuery.jqButton("ExpandAllEventsIn_" & sGroupID, "", "Events", False)
            jq_NewButton.imagePathNormal = "\images\HomeSeer\ui\" & "Expand.png"
            jq_NewButton.toolTip = "Expand all of the events in this event group."
        End If
        str.Append(jq_NewButton.Build + vbCrLf)

        Dim bAdvanced As Boolean = False

        ' The shared user information store is created on first use so that Data(UName) can be
        ' read.
        If WebUserInformation Is Nothing Then WebUserInformation = New clsWebUserInformation

        If Not StringIsNullOrEmpty(UName) Then
            Try
                ' A failed lookup for this user falls back to standard mode.
                bAdvanced = WebUserInformation.Data(UName).ActionModeAdvanced
            Catch ex As Exception
                bAdvanced = False
            End Try
        End If


        ' bFromActions is False here, so the icon shows the user's stored mode directly.
        str.Append(AddAdvancedButton("AdvancedMode_L", bAdvanced, sGroupID, False))

        jq_NewButton = New clsJQuery.jqButton("DeleteAllEventsIn_" & sGroupID, "", "Events", False)
        jq_NewButton.imagePathNormal = "\images\HomeSeer\ui\" & "Delete.png"
        jq_NewButton.toolTip = "Delete this event group and all events in it."


        str.Append(jq_NewButton.Build)

        str.Append("</td>" + vbCrLf)

        ' The middle cell spans 14 columns, so the header row totals 3 + 14 + 3 = 20.
        str.Append(HTML_StartCell("", 14, HTML_Align.Center, False) + vbCrLf)
        str.Append(AddNBSP(4) + vbCrLf)
        str.Append("  ")

        str.Append(AddNBSP(4) + vbCrLf)
        str.Append("  ")
        str.Append(AddNBSP(4) + vbCrLf)
        str.Append("  ")
        str.Append(AddNBSP(4) + vbCrLf)
        str.Append("  ")
        str.Append("</td>" + vbCrLf)

        str.Append(HTML_StartCell("", 3, HTML_Align.Left, True) + vbCrLf)
        str.Append(AddNBSP(8))
        str.Append("</td>" + vbCrLf)
        str.Append("</tr>" + vbCrLf + vbCrLf)


        ' The separator row draws a solid line across 17 and then 3 columns, followed by a
        ' one-column cell with extra-small font.
        str.Append(HTML_StartRow("SolidLine_RowHeight"))

        str.Append(HTML_StartCell("SolidLine", 17, HTML_Align.Left, False))
        str.Append(AddNBSP(2))
        str.Append("  ")
        str.Append(AddNBSP(2))
        str.Append("  ")
        str.Append(AddNBSP(2))
        str.Append("  ")
        str.Append(AddNBSP(2))
        str.Append("  ")
        str.Append("</td>" + vbCrLf)

        str.Append(HTML_StartCell("SolidLine", 3, HTML_Align.Left, False))
        str.Append(AddNBSP(2))
        str.Append("  ")
        str.Append(AddNBSP(2))
        str.Append("  ")
        str.Append("</td>" + vbCrLf)

        str.Append(HTML_StartCell("", 1, HTML_Align.Center, False, , "font-size: xx-small;"))
        str.Append(AddNBSP(2))
        str.Append("</td>" + vbCrLf)

        str.Append("</tr>" + vbCrLf + vbCrLf)

        ' The table is closed here, so the caller receives a complete, self-contained table.
        str.Append("</table>" + vbCrLf + vbCrLf)

        Return str.ToString()
    End Function
#End Region


End Class
End Namespace
