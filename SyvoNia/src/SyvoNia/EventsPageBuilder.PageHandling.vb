' Handles postbacks from the events page's filter selectors and builds small pieces of event-row
' markup. postBackProc_Selectors reads the posted name/value pairs and loads or creates the page
' user's selector record through gSelectors. It updates the group, type and device filter
' selections and saves them. It then queues replacement HTML for the selector, content and heading
' divs in divToUpdate, and jQuery snippets in pageCommands. Util_AddToGroupSelector and
' Util_AddToTypeSelector add missing values to the same stored record. Util_ActionNameUIStart
' builds the list of action choices that Util_ANUI_To_String turns into a display name, while
' Util_Add_Event_End_Buttons and Util_BuildUserNoteSpan emit button markup.
Imports System.Collections.Generic
Imports Scheduler
Imports HomeSeerAPI
Imports System.Text
Imports Scheduler.clsDeviceEnumeration
Imports System.Web
Imports System.Collections.Specialized
Imports System.Linq

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder


#Region "Parts of Page Event Handling"

    ''' <summary>
    ''' Processes one postback from the selector controls. A reset key wins over every other key in
    ''' the same post: when "event_filter_reset" is present, the second pass never runs. Otherwise,
    ''' the close events of the group, type and device multiselects replace Select1, Select2 and
    ''' Select4. Any change saves the selector and triggers one rebuild of the selector, content and
    ''' heading divs.
    ''' </summary>
    Private Sub postBackProc_Selectors(ByRef Parts As NameValueCollection, _
                                ByRef Data As String)

        ' Nothing posted means nothing to change and nothing to redraw.
        If Parts Is Nothing OrElse Parts.Count < 1 Then Exit Sub

        Dim kName As String = ""
        Dim kValue As String = ""
        Dim selectorData As clsSelector.clsSelectorData = Nothing
        Dim setToDefault As Boolean = False
        Dim UpdatePage As Boolean = False

        Try
            ' Selector data is kept per page user and per kind (events here). A lookup failure is
            ' treated the same as having no record.
            selectorData = gSelectors.GetSelector(PageUserName, clsSelector.D_or_E.Events)

        Catch ex As Exception
            selectorData = Nothing
        End Try

        ' On a user's first visit a fresh record is created and saved at once, so later lookups in
        ' this and other handlers find it.
        If selectorData Is Nothing Then
            'Create the data associated with this selector
            selectorData = New clsSelector.clsSelectorData(PageUserName)

            If selectorData Is Nothing Then Exit Sub

            'Save it to disk
            gSelectors.Save(selectorData, clsSelector.D_or_E.Events)
        End If

        ' The first pass only detects a reset request and reacts to single checkbox clicks in the
        ' device filter. Those clicks adjust the client-side widget and change no stored data.
        For idx As Integer = 0 To Parts.Count - 1
            kName = Parts.GetKey(idx)
            kValue = Parts(kName).Trim
            If kValue Is Nothing Then kValue = ""

            If StringIsNullOrEmpty(kName) Then Continue For


            ' Key names are compared trimmed and lower-cased, so case and surrounding spaces in
            ' the posted names do not matter.
            If kName.Trim.ToLower = "event_filter_reset" Then
                setToDefault = True

            ElseIf kName.Trim.ToLower.StartsWith("device_filter_0_") = True Then
                'control sets from changing the all. Remove All when we add something to the list if any drop-downs.
                'if all and something else, then remove all when it is clicked.
                Dim ddlData As String = kName.Substring(16)
                ' The 16 characters removed above are the "device_filter_0_" prefix, leaving the
                ' option value; for example "device_filter_0_All" gives "All". Only a check
                ' reacts. Checking All clears every other option and reselects All. Checking
                ' anything else unselects All.
                If kValue = "checked" = True Then
                    If ddlData = "All" Then
                        ' The scripts run in the browser in the order they were added, and the
                        ' refresh comes last so the widget shows the new selection.
                        pageCommands.Add("executefunction", "$('#ms_device_filter_0_1').multiselect('uncheckAll');")
                        pageCommands.Add("executefunction", "$(""#ms_device_filter_0_1 option[value='All']"").attr('selected', 'selected');")
                        pageCommands.Add("executefunction", "$('#ms_device_filter_0_1').multiselect('refresh');")
                    Else
                        pageCommands.Add("executefunction", "$(""#ms_device_filter_0_1 option[value='All']"").removeAttr('selected');")
                        pageCommands.Add("executefunction", "$('#ms_device_filter_0_1').multiselect('refresh');")
                    End If
                End If

            End If

        Next
        If setToDefault Then
            'If setting to default this is the only event action taken
            If Not selectorData Is Nothing Then
                ' A reset puts the group, type and device filters back to the single value "All"
                ' and leaves every other selection as it was.
                Dim allSelection() As String = {"All"}
                selectorData.Select1 = allSelection
                selectorData.Select2 = allSelection
                selectorData.Select4 = allSelection       'device filtering

                'Save it to disk
                gSelectors.Save(selectorData, clsSelector.D_or_E.Events)

                ' The flag defers the redraw until after the loops.
                UpdatePage = True
            End If
        Else
            ' The second pass runs only without a reset. Each ".close" key carries the final
            ' multiselect value as a pipe-separated list. For example, "Kitchen|Lights" becomes
            ' {"Kitchen", "Lights"}, and a value without a pipe becomes a one-item array.
            For idx As Integer = 0 To Parts.Count - 1
                kName = Parts.GetKey(idx)
                kValue = Parts(kName).Trim
                If kValue Is Nothing Then kValue = ""

                If StringIsNullOrEmpty(kName) Then Continue For

                If (kName.Trim.ToLower = "set_group.close") Then
                    If Not selectorData Is Nothing Then
                        If Not kValue.Contains("|") Then
                            selectorData.Select1 = {kValue.Trim}
                        Else
                            ' Pieces from Split are kept as posted, without the trim the
                            ' single-value branch applies.
                            Dim selections() As String = Split(kValue, "|")
                            selectorData.Select1 = selections
                        End If

                        'Save it to disk
                        gSelectors.Save(selectorData, clsSelector.D_or_E.Events)

                        ' Setting a flag instead of redrawing here means several closes in one
                        ' post still cause only one rebuild.
                        UpdatePage = True
                    End If

                ElseIf (kName.Trim.ToLower = "set_type.close") Then
                    If Not selectorData Is Nothing Then
                        If Not kValue.Contains("|") Then
                            selectorData.Select2 = {kValue.Trim}
                        Else
                            Dim selections() As String = Split(kValue, "|")
                            selectorData.Select2 = selections
                        End If

                        'Save it to disk
                        gSelectors.Save(selectorData, clsSelector.D_or_E.Events)

                        UpdatePage = True
                    End If

                ElseIf (kName.Trim.ToLower = "device_filter_0.close") Then
                    If Not selectorData Is Nothing Then
                        'control sets from changing the all. Remove All when someghing is selected.
                        'if all and something else, then remove all when it is deselected.
                        If Not kValue.Contains("|") Then
                            selectorData.Select4 = {kValue.Trim}
                        Else
                            Dim selections() As String = Split(kValue, "|")
                            ' With more than one selection, every "All" entry (compared
                            ' case-insensitively) is removed, and a single "All" is put at the
                            ' front when one was present. The order of the other entries is kept.
                            ' For example, "Dev1|all|Dev2" becomes {"All", "Dev1", "Dev2"}.
                            If selections IsNot Nothing AndAlso selections.Count > 1 Then
                                Dim newList As New List(Of String)
                                Dim bHasAll As Boolean = False
                                For Each s As String In selections
                                    If s IsNot Nothing Then
                                        'remove All from the list.
                                        If s.Trim.ToLower = "all" Then
                                            bHasAll = True
                                        Else
                                            newList.Add(s)
                                        End If
                                    End If
                                Next
                                'now put All back at the beginning of the list if found originally
                                If bHasAll Then newList.Insert(0, "All")
                                selections = newList.ToArray
                            End If

                            ' A one-item split result is stored as it came, without the All
                            ' reordering.
                            selectorData.Select4 = selections
                        End If

                        'Save it to disk
                        gSelectors.Save(selectorData, clsSelector.D_or_E.Events)

                        UpdatePage = True
                    End If
                End If
            Next
        End If
        ' The page is redrawn only when a selection changed. A failure while building the selector
        ' HTML is swallowed and does not stop the event list rebuild.
        If UpdatePage Then
            Try
                divToUpdate.Add("EventPageSelectors", GetPage_Selectors())
            Catch
            End Try


            'add a new one if there are no events
            If EventManager.Count() < 1 Then
                ' When the manager holds no events, one is created before the list is built, so
                ' the rebuilt content always has an event to show.
                Util_CreateNewEvent()
            End If


            'Rebuild the event list
            Try
                Dim EvInGroups As List(Of List(Of Scheduler.Classes.EventClass)) = Nothing

                ' Events come back as one list per group, filtered for this page user. The same
                ' grouping feeds both the main content and the count shown in the heading.
                EvInGroups = EventManager.EventsbyGroup(True, True, PageUserName)


                divToUpdate.Add("EventPageContent", GetPage_MainContent(EvInGroups, PageUserName) & vbCrLf)

                ' The heading is built last because it needs the count derived from the grouped
                ' list.
                Dim iCount As Integer = Util_GetPage_EventCount(EvInGroups)

                divToUpdate.Add("EventPageHeading", Util_GetPage_Heading(iCount) & vbCrLf)
            Catch
            End Try


        End If
    End Sub

    '//   |ActionSelText|ActionNum|PlugInName|PlugInAction|  |ActionText|ActionNum|PI Name|PI Action|

    Public Shared Function Util_ActionNameUIStart(ByVal action_type As Scheduler.Classes.ACTION_TYPE) As structANUI()
        ' Builds the list of action choices for an action type. A throwaway action is created from
        ' the type. For a plug-in type, one entry is produced for each named action of each
        ' plug-in holder that has an interface, plus the actions of gHSTouchPlug. For any other
        ' type, a single entry carries the action's own name and sub-number 0. Returns Nothing
        ' when there is no manager or the type yields no action.
        If EventManager Is Nothing Then Return Nothing
        Dim Actions() As structANUI = Nothing
        Dim tmpEvAction As Scheduler.Classes.EvAct_BASE = Nothing

        tmpEvAction = EventManager.CreateAction(action_type)

        If tmpEvAction Is Nothing Then Return Nothing

        Dim AllActions As New List(Of structANUI)
        Dim anui As structANUI

        'we have an action. Gather a list of all actions into a structure.
        If tmpEvAction.Action_Type = Scheduler.Classes.ACTION_TYPE.fromPlugin Then

            ' Without the plug-in host objects the result is an empty array rather than Nothing.
            ' Callers can therefore tell a plug-in type with nothing available apart from an
            ' unknown type.
            If gHSPI Is Nothing Then
                Return AllActions.ToArray
            End If

            Dim PlugInCount As Integer = 0
            If PluginUtil.IOobjs Is Nothing Then
                Return AllActions.ToArray
            End If

            Dim PlugInObj As AbstractPluginHolder = Nothing
            For idx As Integer = 0 To PluginUtil.IOobjs.Count - 1
                PlugInObj = PluginUtil.IOobjs.Values(idx)

                If PlugInObj IsNot Nothing Then
                    If PlugInObj.HasNoInterface() Then Continue For 'Don't add the null interface actions to the "external" actions list!
                    PlugInCount += 1
                    ' An exception from one plug-in's count or names abandons only that plug-in,
                    ' and the loop moves on to the next holder.
                    Try
                        If PlugInObj.ActionCount() < 1 Then
                            Continue For
                        End If
                        Try
                            ' Plug-in action numbers run from 1 to ActionCount. The number is kept
                            ' as Action_Sub so a chosen entry can be mapped back to the plug-in's
                            ' action together with PlugIn and PlugInInst.
                            For k As Integer = 1 To PlugInObj.ActionCount()
                                ' Resetting the structure each time keeps fields from the previous
                                ' action out of this entry. An exception while reading the name
                                ' marks the entry as unnamed, so it is skipped below.
                                anui = Nothing
                                Try
                                    anui.Text = PlugInObj.ActionName(k)

                                    anui.PlugIn = PlugInObj.PluginName
                                    anui.PlugInInst = PlugInObj.InstanceName
                                    anui.Action = Scheduler.Classes.ACTION_TYPE.fromPlugin
                                    anui.Action_Sub = k
                                Catch
                                    anui.Text = Nothing
                                End Try

                                ' Entries whose name is missing or only whitespace are dropped, so
                                ' the list offers only selectable text.
                                If anui.Text Is Nothing OrElse String.IsNullOrEmpty(anui.Text.Trim) Then
                                Else
                                    AllActions.Add(anui)
                                End If
                            Next
                        Catch
                        End Try
                    Catch
                    End Try
                End If
            Next

            'Add in the actions from the hstouch server plug in until it is a true plug in of it's own.
            If (gHSTouchPlug IsNot Nothing) AndAlso (gHSTouchPlug.ActionCount >= 1) Then
                ' These entries get a fixed plug-in label and an empty instance name, and they are
                ' numbered from 1 like the other plug-in actions.
                Try
                    For i As Integer = 1 To gHSTouchPlug.ActionCount
                        anui = Nothing
                        Try
                            anui.Text = gHSTouchPlug.ActionName(i)
                            anui.PlugIn = "HSTouch Server"
                            anui.PlugInInst = ""
                            anui.Action = Scheduler.Classes.ACTION_TYPE.fromPlugin
                            anui.Action_Sub = i
                        Catch
                            anui.Text = Nothing
                        End Try

                        If anui.Text Is Nothing OrElse String.IsNullOrEmpty(anui.Text.Trim) Then
                        Else
                            AllActions.Add(anui)
                        End If
                    Next
                Catch
                End Try

            End If

        Else
            ' For built-in action types the list has exactly one entry.
            anui = Nothing
            'Fill in the data for non plugin triggers.
            anui.Action = tmpEvAction.Action_Type
            anui.Action_Sub = 0
            anui.PlugIn = ""
            anui.Text = tmpEvAction.ActionName
            AllActions.Add(anui)
        End If

        Actions = AllActions.ToArray

        Return Actions
    End Function
    ''' <summary>
    ''' Builds the row of five image buttons that closes an event, trigger, action or global part:
    ''' run, enable/disable, edit or save, delete, and add or copy. Each unwanted slot gets a
    ''' transparent 20x20 placeholder with a "Dummy" id, so the buttons line up across rows. Button
    ''' ids join a prefix naming the action with sUnique or evRef. Returns an empty string when
    ''' sUnique or FormToPost is blank or evRef is below 1.
    ''' </summary>
    Private Shared Function Util_Add_Event_End_Buttons(sUnique As String, FormToPost As String, evRef As Integer, Edit As enumEditButtonMode, Run As Boolean, Enabled As Boolean, EventDisabled As Boolean, Delete As Boolean, Add As Boolean, AddType As enumAddButtonsType, Copy As Boolean) As String
        If StringIsNullOrEmpty(sUnique) Then Return ""
        If StringIsNullOrEmpty(FormToPost) Then Return ""
        If evRef < 1 Then Return ""

        Dim idButton As String = ""
        ' The output starts with a closing div that ends the block opened before this row.
        Dim EndButtons As New Text.StringBuilder
        Dim jqButton As clsJQuery.jqButton

        'Close the DIV from addaction
        EndButtons.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)

        If Run Then
            ' The Run and Enable/Disable ids use evRef rather than sUnique, so they identify the
            ' event itself. For example, evRef 7 gives "Run_7".
            jqButton = New clsJQuery.jqButton("Run_" & evRef.ToString, "Run", "Events", True)
            jqButton.imagePathNormal = "\images\HomeSeer\ui\run-event.png"
            jqButton.imagePathPressed = "\images\HomeSeer\ui\run-event-pressed.png"
            jqButton.toolTip = "Run the event actions. Note that the event trigger is ignored."
        Else
            'Place a 20 x 20 transparent image if we don't need an add button.
            jqButton = New clsJQuery.jqButton("RunDummy" & sUnique, "", "Events", False)
            jqButton.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"
        End If
        EndButtons.Append(jqButton.Build & vbCrLf)


        If Enabled Then
            ' The icon shows the current state, and the id names the action a click takes. A
            ' disabled event gets "Enable_", and an enabled one gets "Disable_".
            If EventDisabled Then
                jqButton = New clsJQuery.jqButton("Enable_" & evRef.ToString, "", "Events", True)
                jqButton.imagePathNormal = "\images\HomeSeer\ui\Disable.png"
                jqButton.toolTip = "Event is currently disabled, click to enable."
            Else
                jqButton = New clsJQuery.jqButton("Disable_" & evRef.ToString, "", "Events", True)
                jqButton.imagePathNormal = "\images\HomeSeer\ui\Enable-Check.png"
                jqButton.toolTip = "Event is enabled, click to disable."
            End If
        Else
            'Place a 20 x 20 transparent image if we don't need an add button.
            jqButton = New clsJQuery.jqButton("EnableDummy" & sUnique, "", "Events", False)
            jqButton.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"

        End If
        EndButtons.Append(jqButton.Build & vbCrLf)



        ' In the edit slot, the top modes toggle all parts of the event, or all group conditions,
        ' between expand and collapse. The bottom modes act on a single part, either opening it
        ' ("Edit" ids) or saving and collapsing it ("Save" ids). Any mode other than NoButton, the
        ' two top modes and EditBottom_Expand falls through to the save branch.
        If Edit = enumEditButtonMode.NoButton Then
            'Place a 20 x 20 transparent image if we don't need an edit button.
            jqButton = New clsJQuery.jqButton("EditDummy" & sUnique, "", "Events", False)
            jqButton.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"

        ElseIf Edit = enumEditButtonMode.EditTop_Expand Then
            ' The top modes only tell global conditions apart from everything else. For example,
            ' sUnique "12" gives "GlobalCondEditAll12" or "EditAll_12".
            Select Case AddType
                Case enumAddButtonsType.GlobalConditions
                    idButton = "GlobalCondEditAll" & sUnique
                Case Else
                    idButton = "EditAll_" & sUnique
            End Select

            jqButton = New clsJQuery.jqButton(idButton, "Edit", "Events", False)
            jqButton.imagePathNormal = "\images\HomeSeer\ui\Expand.png"
            Select Case AddType
                Case enumAddButtonsType.GlobalConditions
                    jqButton.toolTip = "Edit all Group Conditions"
                Case Else
                    jqButton.toolTip = "Edit all parts of this event."
            End Select


        ElseIf Edit = enumEditButtonMode.EditTop_Collapse Then

            Select Case AddType
                Case enumAddButtonsType.GlobalConditions
                    idButton = "GlobalCondEditAll" & sUnique
                Case Else
                    idButton = "EditAll_" & sUnique
            End Select


            jqButton = New clsJQuery.jqButton(idButton, "Edit", "Events", False)
            jqButton.imagePathNormal = "\images\HomeSeer\ui\Collapse.png"

            Select Case AddType
                Case enumAddButtonsType.GlobalConditions
                    jqButton.toolTip = "Collapse all Group Conditions which are configured."
                Case Else
                    jqButton.toolTip = "Collapse all Event parts which are configured."
            End Select


        Else
            If Edit = enumEditButtonMode.EditBottom_Expand Then
                ' If AddType matches none of these cases, idButton keeps its earlier value, which
                ' is still empty because no earlier slot assigns it.
                Select Case AddType
                    Case enumAddButtonsType.Events
                        idButton = "EditAll_" & sUnique
                    Case enumAddButtonsType.Action
                        idButton = "EditAct_" & sUnique
                    Case enumAddButtonsType.Trigger
                        idButton = "EditTrig_" & sUnique
                    Case enumAddButtonsType.GlobalActions
                        idButton = "EditGlobalAct_" & sUnique
                    Case enumAddButtonsType.GlobalConditions
                        idButton = "EditGlobalCond_" & sUnique
                End Select


                jqButton = New clsJQuery.jqButton(idButton, "Edit", "Events", False)
                jqButton.imagePathNormal = "\images\HomeSeer\ui\Expand.png"
                Select Case AddType
                    Case enumAddButtonsType.Events
                        jqButton.toolTip = "Make changes to this event."
                    Case enumAddButtonsType.Action
                        jqButton.toolTip = "Make changes to this event action."
                    Case enumAddButtonsType.Trigger
                        jqButton.toolTip = "Make changes to this trigger or condition."
                    Case enumAddButtonsType.GlobalActions
                        jqButton.toolTip = "Make changes to this global action."
                    Case enumAddButtonsType.GlobalConditions
                        jqButton.toolTip = "Make changes to this global condition."
                End Select
            Else
                Select Case AddType
                    Case enumAddButtonsType.Events
                        idButton = "EditAll_" & sUnique
                    Case enumAddButtonsType.Action
                        idButton = "SaveAct_" & sUnique
                    Case enumAddButtonsType.Trigger
                        idButton = "SaveTrig_" & sUnique
                    Case enumAddButtonsType.GlobalActions
                        idButton = "SaveGlobalAct_" & sUnique
                    Case enumAddButtonsType.GlobalConditions
                        idButton = "SaveGlobalCond_" & sUnique
                End Select

                jqButton = New clsJQuery.jqButton(idButton, "Save", "Events", False)
                jqButton.imagePathNormal = "\images\HomeSeer\ui\Collapse.png"
                Select Case AddType
                    Case enumAddButtonsType.Events
                        jqButton.toolTip = "Collapse this event if it is configured properly."
                    Case enumAddButtonsType.Action
                        jqButton.toolTip = "Collapse this action if it is configured properly."
                    Case enumAddButtonsType.Trigger
                        jqButton.toolTip = "Collapse this trigger or condition if it is configured properly."
                    Case enumAddButtonsType.GlobalActions
                        jqButton.toolTip = "Collapse this global action if it is configured properly."
                    Case enumAddButtonsType.GlobalConditions
                        jqButton.toolTip = "Collapse this global condition if it is configured properly."
                End Select
            End If
        End If
        EndButtons.Append(jqButton.Build & vbCrLf)

        If Delete Then
            ' Events and triggers share the "Delete" prefix, so their ids differ only by sUnique.
            Select Case AddType
                Case enumAddButtonsType.Events
                    idButton = "Delete" & sUnique
                Case enumAddButtonsType.Action
                    idButton = "DeleteAct" & sUnique
                Case enumAddButtonsType.Trigger
                    idButton = "Delete" & sUnique
                Case enumAddButtonsType.GlobalActions
                    idButton = "DeleteGlobalAct" & sUnique
                Case enumAddButtonsType.GlobalConditions
                    idButton = "DeleteGlobalCond" & sUnique
            End Select

            jqButton = New clsJQuery.jqButton(idButton, "", "Events", True)
            jqButton.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
            Select Case AddType
                Case enumAddButtonsType.Events
                    jqButton.toolTip = "Delete this event."
                Case enumAddButtonsType.Action
                    jqButton.toolTip = "Delete this action."
                Case enumAddButtonsType.Trigger
                    jqButton.toolTip = "Delete this trigger."
                Case enumAddButtonsType.GlobalActions
                    jqButton.toolTip = "Delete this global action."
                Case enumAddButtonsType.GlobalConditions
                    jqButton.toolTip = "Delete this global condition."
            End Select
        Else
            'Place a 20 x 20 transparent image if we don't need an delete button.
            jqButton = New clsJQuery.jqButton("DeleteDummy" & sUnique, "", "Events", False)
            jqButton.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"
        End If
        EndButtons.Append(jqButton.Build & vbCrLf)

        ' Add takes precedence over Copy, so a copy button appears only when Add is False. For
        ' events the add id uses "AddTrigger", the same prefix as for triggers.
        If Add Then
            Select Case AddType
                Case enumAddButtonsType.Events
                    idButton = "AddTrigger" & sUnique
                Case enumAddButtonsType.Action
                    idButton = "AddAction" & sUnique
                Case enumAddButtonsType.Trigger
                    idButton = "AddTrigger" & sUnique
                Case enumAddButtonsType.GlobalActions
                    idButton = "AddGlobalAction" & sUnique
                Case enumAddButtonsType.GlobalConditions
                    idButton = "AddGlobalCondition" & sUnique
            End Select
            jqButton = New clsJQuery.jqButton(idButton, "", "Events", True)
            jqButton.imagePathNormal = "\images\HomeSeer\ui\Add_Below.png"
            Select Case AddType
                Case enumAddButtonsType.Events
                    jqButton.toolTip = "Add an event."
                Case enumAddButtonsType.Action
                    jqButton.toolTip = "Add an action."
                Case enumAddButtonsType.Trigger
                    jqButton.toolTip = "Add a trigger or condition."
                Case enumAddButtonsType.GlobalActions
                    jqButton.toolTip = "Add a global action."
                Case enumAddButtonsType.GlobalConditions
                    jqButton.toolTip = "Add a global condition."
            End Select
        ElseIf Copy Then
            jqButton = New clsJQuery.jqButton("Copy" & sUnique, "", "Events", True)
            jqButton.imagePathNormal = "\images\HomeSeer\ui\duplicate.png"
            jqButton.toolTip = "Copy this Event."
        Else
            'Place a 20 x 20 transparent image if we don't need an add button.
            jqButton = New clsJQuery.jqButton("AddDummy" & sUnique, "", "Events", False)
            jqButton.imagePathNormal = "\images\HomeSeer\ui\20-x-20_trans.png"
        End If


        EndButtons.Append(jqButton.Build & vbCrLf)

        Return EndButtons.ToString
    End Function

    'fires when the select needs to be updated - when an event changes or is added that is not in it.
    Private Sub Util_AddToGroupSelector(ByVal sGroup As String)
        ' Adds a group name to the user's group filter list when it is absent, then saves. A blank
        ' name is recorded as "Null", and Nothing means there is nothing to add.
        If sGroup Is Nothing Then Exit Sub
        sGroup = sGroup.Trim

        Dim selectorData As clsSelector.clsSelectorData = Nothing

        Try
            selectorData = gSelectors.GetSelector(PageUserName, clsSelector.D_or_E.Events)
        Catch ex As Exception
            selectorData = Nothing
        End Try

        ' A newly created record is not saved here. It reaches storage through the saves after the
        ' addition below.
        If selectorData Is Nothing Then
            'Create the data associated with this selector
            selectorData = New clsSelector.clsSelectorData(PageUserName)

            If selectorData Is Nothing Then Exit Sub
        End If

        ' The list is created when missing so Select1AddIfMissing has a collection to add to.
        If selectorData.colSelect1 Is Nothing Then selectorData.colSelect1 = New List(Of String)

        If sGroup.Trim = "" Then
            selectorData.Select1AddIfMissing("Null")

            gSelectors.Save(selectorData, clsSelector.D_or_E.Events)
            Exit Sub
        End If

        Dim selection As String = sGroup
        selectorData.Select1AddIfMissing(selection)

        gSelectors.Save(selectorData, clsSelector.D_or_E.Events)

    End Sub

    'fires when the select needs to be updated - when an event changes or is added that is not in it.
    Private Sub Util_AddToTypeSelector(sType As String)
        ' Works like the group version but on the type filter (Select2). A blank or Nothing type
        ' returns here, unlike a blank group, which is recorded as "Null".
        If sType Is Nothing OrElse String.IsNullOrEmpty(sType.Trim) Then Exit Sub
        sType = sType.Trim

        Dim selectorData As clsSelector.clsSelectorData = Nothing

        Try
            selectorData = gSelectors.GetSelector(PageUserName, clsSelector.D_or_E.Events)
        Catch ex As Exception
            selectorData = Nothing
        End Try

        If selectorData Is Nothing Then
            'Create the data associated with this selector
            selectorData = New clsSelector.clsSelectorData(PageUserName)

            If selectorData Is Nothing Then Exit Sub
        End If

        ' The list is created when missing so Select2AddIfMissing has a collection to add to.
        If selectorData.colSelect2 Is Nothing Then selectorData.colSelect2 = New List(Of String)

        If sType.Trim = "" Then
            selectorData.Select2AddIfMissing("Null")

            gSelectors.Save(selectorData, clsSelector.D_or_E.Events)
            Exit Sub
        End If

        Dim selection As String = sType
        selectorData.Select2AddIfMissing(selection)

        gSelectors.Save(selectorData, clsSelector.D_or_E.Events)
    End Sub

    ''' <summary>
    ''' Returns the display text for an action from a choice list. With SelIndex at 0 or above, the
    ''' first entry whose Action equals SelIndex wins. With a negative SelIndex, the second kept
    ''' entry is returned. Otherwise the first entry is used. For example, with {A (Action 3), B
    ''' (Action 5)}, SelIndex 5 gives "B", -1 gives "B" and 9 gives "A". A Nothing or empty list
    ''' gives "".
    ''' </summary>
    Private Shared Function Util_ANUI_To_String(ByRef ANUI() As structANUI, SelIndex As Integer) As String
        If ANUI Is Nothing Then Return ""
        If ANUI.Count < 1 Then Return ""

        Dim Found As Boolean = False
        Dim ByActionCode As Boolean = False
        If SelIndex >= 0 Then ByActionCode = True

        Dim AllActTypes As New List(Of Pair)
        Dim aPair As Pair
        For Each tANUI As structANUI In ANUI
            ' Entries with blank text are skipped, so positions and the fallback refer only to
            ' named entries.
            If Not StringIsNullOrEmpty(tANUI.Text) Then
                aPair = Nothing
                aPair.Name = tANUI.Text.Trim
                ' The Action enum is stored as its integer text and parsed back below to compare
                ' with SelIndex.
                aPair.Value = Convert.ToInt32(tANUI.Action).ToString
                AllActTypes.Add(aPair)
            End If
        Next

        Dim PairCount As Integer = 0

        For Each thePair As Pair In AllActTypes
            Found = False
            If ByActionCode Then
                If Convert.ToInt32(thePair.Value) = SelIndex Then
                    Found = True
                End If
            Else
                ' PairCount counts named entries from 0, so a count of 1 picks the second one.
                If PairCount = 1 Then Found = True
            End If

            If Found Then
                Return thePair.Name
            End If

            PairCount += 1
        Next

        'no event selected, then return the first item in the list
        Return AllActTypes(0).Name

    End Function

    ''' <summary>
    ''' Builds the note button for an event, with id "note_" plus evRef. A blank note shows the
    ''' empty note icon and any other note shows the filled icon. The note text becomes the tooltip.
    ''' </summary>
    Private Shared Function Util_BuildUserNoteSpan(ByRef ev As Scheduler.Classes.EventClass) As String

        Dim sBuild As New StringBuilder

        Dim jqButton As New clsJQuery.jqButton("note_" & ev.evRef.ToString, "", "Events", False)
        ' A Nothing note is replaced by an empty string on the event object itself, not only for
        ' this markup.
        If ev.UserNote Is Nothing Then ev.UserNote = ""
        If String.IsNullOrEmpty(ev.UserNote.Trim) Then
            jqButton.imagePathNormal = "images/HomeSeer/ui/note.gif"
        Else
            jqButton.imagePathNormal = "images/HomeSeer/ui/note-filled.gif"
        End If
        jqButton.toolTip = ev.UserNote

        sBuild.Append(jqButton.Build)

        Return sBuild.ToString

    End Function


#End Region

End Class
End Namespace
