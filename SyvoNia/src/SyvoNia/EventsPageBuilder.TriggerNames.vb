' Builds the choice lists behind the Events page's trigger and sub-trigger pickers.
' Util_TriggerNameUIStart lists the top-level choices for one trigger type: one entry per plugin
' trigger number for plugin triggers, otherwise a single entry. Util_SubTriggerNames lists the
' sub-trigger choices for an existing trigger, headed by a "(Choose Another)" placeholder.
' Util_SubTNUI_To_DropList turns such a list into a jQuery drop list and marks one item selected.
' Plugin data is read from the shared IOobjs holder collection, and plugin lists stay empty while
' gHSPI or IOobjs is unset.
Imports System.Web.UI
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits clsPageBuilder

#Region "Types, Enums, & Arrays"

    Public Enum enumEditButtonMode
        Edit
        NoEdit
        NoButton
        EditTop_Expand
        EditTop_Collapse
        EditBottom_Expand
    End Enum
    ''' <summary>
    ''' Kind of event element a web control refers to; EventWebControlInfo.TrigActGroup holds one of
    ''' these values.
    ''' </summary>
    Public Enum enumTAG
        Unknown
        Trigger
        Action
        Group
        ActionCondition
    End Enum
    Private Enum enumAndOr
        _Undefined
        _If
        _And
        _Or
    End Enum
    Friend Enum enumAddButtonsType
        Trigger
        Action
        Events
        GlobalActions
        GlobalConditions
    End Enum

    Public Structure EventWebControlInfo
        Public Additional As String
        Public Decoded As Boolean
        Public EventTriggerGroupID As Integer
        Public EvRef As Integer
        Public GroupID As Integer
        Public Name_or_ID As String
        Public TrigActGroup As enumTAG
        Public TriggerORActionID As Integer
    End Structure

    Private Structure strGRef
        Public Ref As Integer
        Public sGroup As String
        Public sGroupID As String
    End Structure

    Public Structure structANUI 'Action Name User Interface
        Public Action As ACTION_TYPE 'required. Use -1 for (Choose Another).
        Public Action_Sub As Integer 'optional. This MAY matter for plugins, depending on what structure Conditions is. If there is no sub-trigger, just use 0.
        Public PlugIn As String 'Not required for -1 Action. Just provide "" for HS actions.
        Public PlugInInst As String 'Not required for -1 Action (the default blank value is fine) as the UI builder will replace it with vbNullString.
        Public Text As String '^^^required for all.
    End Structure

    ''' <summary>
    ''' One entry of a trigger picker list. Trigger -1 marks the "(Choose Another)" placeholder;
    ''' Plug_Trigger is the plugin's 1-based trigger number and SubTrigger the 1-based sub-trigger.
    ''' </summary>
    Public Structure structTNUI 'Trigger Name User Interface
        Public PlugIn As String
        Public PlugInInst As String
        Public Text As String
        Public Trigger As TRIGGER_TYPE
        Public Plug_Trigger As Integer 'required. This MAY matter for plugins, depending on what structure Conditions is. If there is no sub-trigger, just use 0.
        Public SubTrigger As Integer 'optional. This MAY matter for plugins, depending on what structure Conditions is. If there is no sub-trigger, just use 0.
    End Structure

#End Region

#Region "Util Functions"

#Region "Util Trigger Subs"

    ''' <summary>
    ''' Returns the placeholder entry followed by one entry per named sub-trigger of Trig. Any early
    ''' exit still returns an array holding at least the placeholder, so callers never get Nothing
    ''' or an empty array.
    ''' </summary>
    Friend Shared Function Util_SubTriggerNames(ByRef Trig As EvTrig_BASE, ByVal ConditionsOnly As Boolean, ByVal AllowGlobalCond As Boolean) As structTNUI()
        Dim TNUI As New List(Of structTNUI)
        Dim TNUIc As New structTNUI
        TNUIc.Text = "(Choose Another)"
        TNUIc.Trigger = -1
        TNUIc.Plug_Trigger = -1
        TNUIc.SubTrigger = -1
        TNUI.Add(TNUIc)
        ' A missing trigger yields only the placeholder, which Util_SubTNUI_To_DropList always
        ' keeps.
        If Trig Is Nothing Then Return TNUI.ToArray
        Dim EvT_Plug As EvTrig_PLUGIN = Nothing
        ' The plugin-specific fields (pi_Name, PlugTriggerType) live only on EvTrig_PLUGIN. If the
        ' cast fails, the placeholder-only list is returned.
        If Trig.TriggerType = TRIGGER_TYPE.pi_Trigger Then
            Try
                EvT_Plug = Trig
            Catch ex As Exception
                EvT_Plug = Nothing
            End Try
            If EvT_Plug Is Nothing Then Return TNUI.ToArray
        End If
        ' Device value triggers offer sub-triggers only when conditions or global conditions are
        ' being edited. A global condition needs AllowGlobalCond.
        Select Case Trig.TriggerType
            Case TRIGGER_TYPE.Device_Value_Is
                If (ConditionsOnly Or AllowGlobalCond) = False Then Return TNUI.ToArray
            Case TRIGGER_TYPE.Device_Value_Is_Delta
                If (ConditionsOnly Or AllowGlobalCond) = False Then Return TNUI.ToArray
            Case TRIGGER_TYPE.Global_Cond
                If AllowGlobalCond = False Then Return TNUI.ToArray
        End Select
        If Trig Is Nothing Then Return TNUI.ToArray
        'END All Checks/Special Cases

        If Trig.TriggerType = TRIGGER_TYPE.pi_Trigger Then 'Do not have 'pi_Name' and 'pi_Instance' as base-level properites.
            '1) Make sure that Global Plugin Refs are set and find the account.
            If gHSPI Is Nothing Then Return TNUI.ToArray
            If IOobjs Is Nothing Then Return TNUI.ToArray
            If IOobjs.Count < 1 Then Return TNUI.ToArray
            '2) Find the details for each action:
            Dim AhO As AbstractPluginHolder = Nothing
            Dim L As Integer
            For i = 0 To IOobjs.Count - 1
                AhO = IOobjs.Values(i)
                If AhO Is Nothing Then Continue For
                If AhO.HasNoInterface Then Continue For
                Try
                    ' Holders match on trimmed, case-insensitive plugin name only, so every
                    ' instance of that plugin adds its own entries, each tagged with its
                    ' InstanceName.
                    If AhO.PluginName.Trim.ToLower <> EvT_Plug.pi_Name.Trim.ToLower Then Continue For
                    If Not AhO.HasTriggers Then Continue For
                    ' When only conditions are wanted, a plugin whose trigger number is not usable
                    ' as a condition is skipped.
                    If (ConditionsOnly And AhO.HasConditions(EvT_Plug.PlugTriggerType) = False) Then Continue For
                    Try
                        ' A holder that throws or reports no sub-triggers for this trigger number
                        ' adds nothing.
                        L = AhO.SubTriggerCount(EvT_Plug.PlugTriggerType)
                    Catch
                        L = 0
                    End Try
                    If L < 1 Then Continue For
                    '3) Parse the Subtrigger count, assuming 1 plugin action per trigger
                    For p = 1 To L
                        TNUIc = New structTNUI
                        Try
                            TNUIc.Text = AhO.SubTriggerName(EvT_Plug.PlugTriggerType, p)
                            If TNUIc.Text Is Nothing Then TNUIc.Text = ""
                            ' Blank sub-trigger names are left out, so SubTrigger values in the
                            ' result can have gaps, e.g. 1 and 3 when name 2 is empty.
                            If StringIsNullOrEmpty(TNUIc.Text.Trim) Then Continue For
                            TNUIc.PlugIn = AhO.PluginName
                            If TNUIc.PlugIn Is Nothing Then TNUIc.PlugIn = ""
                            TNUIc.PlugInInst = AhO.InstanceName
                            If TNUIc.PlugInInst Is Nothing Then TNUIc.PlugInInst = ""
                            TNUIc.Trigger = Trig.TriggerType
                            TNUIc.Plug_Trigger = EvT_Plug.PlugTriggerType
                            TNUIc.SubTrigger = p
                            TNUI.Add(TNUIc)
                        Catch ex As Exception
                            Continue For
                        End Try
                    Next
                Catch ex As Exception
                    Continue For
                End Try
            Next
            '4) return structure
            Return TNUI.ToArray
        ElseIf Trig.SubTriggerCount > 0 Then
            ' Built-in triggers name their own sub-triggers; PlugIn and PlugInInst stay Nothing on
            ' these entries.
            For i = 1 To Trig.SubTriggerCount
                TNUIc = New structTNUI
                TNUIc.Text = Trig.SubTriggerName(i) 'need HSEvent set to work.
                If StringIsNullOrEmpty(TNUIc.Text) Then Continue For
                TNUIc.Trigger = Trig.TriggerType
                TNUIc.SubTrigger = i
                TNUI.Add(TNUIc)
            Next
            Return TNUI.ToArray
        End If
        Return TNUI.ToArray
    End Function

    ''' <summary>
    ''' Builds the named drop list from a TNUI array. It keeps the first placeholder and, for plugin
    ''' triggers, only the entries whose plugin name, instance and trigger number match Trig; other
    ''' trigger types keep every named entry.
    ''' </summary>
    Private Shared Function Util_SubTNUI_To_DropList(ByRef TNUI() As structTNUI, ByVal DLName As String, ByRef Trig As EvTrig_BASE, ByVal SubTrigSelected As Integer, ByVal DivUpdateOnChange As String) As clsJQuery.jqDropList
        Dim DL As New clsJQuery.jqDropList(DLName, "Events", True)
        ' The control id is always "ID_" plus the list name, even when an empty list is returned
        ' below.
        DL.id = "ID_" & DL.name
        If StringIsNullOrEmpty(DLName) Then Return DL
        If TNUI Is Nothing Then Return DL
        If TNUI.Count < 1 Then Return DL
        If Trig Is Nothing Then Return DL
        Dim DM As Boolean = False
        Dim DE As Boolean = False
        ' A SubTrigSelected of 0 or more asks for the item with that value to be preselected; a
        ' negative value means preselect the first item.
        If SubTrigSelected >= 0 Then DE = True

        Dim MatchFound As Boolean = False

        Dim Plug_Name As String = ""
        Dim Plug_Inst As String = ""
        Dim Plug_Cond As Integer = -1
        ' Plugin name, instance and trigger number of Trig are the filter keys; they stay "", ""
        ' and -1 when the cast fails.
        If Trig.TriggerType = TRIGGER_TYPE.pi_Trigger Then 'Narrow down the subtriggers selected
            Dim EvT_Plug As EvTrig_PLUGIN = Nothing
            Try
                EvT_Plug = Trig
            Catch ex As Exception
                EvT_Plug = Nothing
            End Try
            If EvT_Plug IsNot Nothing Then
                Plug_Name = EvT_Plug.pi_Name : If Plug_Name Is Nothing Then Plug_Name = ""
                Plug_Inst = EvT_Plug.pi_Instance : If Plug_Inst Is Nothing Then Plug_Inst = ""
                Plug_Cond = EvT_Plug.PlugTriggerType
            End If
        End If

        Dim p As HomeSeerAPI.Pair
        Dim AvailSUBtrigs As New List(Of HomeSeerAPI.Pair)
        Dim ChooseAnotherFound As Boolean = False
        For Each tnuiItem In TNUI
            If StringIsNullOrEmpty(tnuiItem.Text) Then Continue For
            p = New HomeSeerAPI.Pair
            ' Only the first Trigger = -1 entry becomes the placeholder item, with value "-1"; any
            ' later ones are dropped.
            If tnuiItem.Trigger = -1 AndAlso ChooseAnotherFound = False Then
                p.Name = tnuiItem.Text.Trim
                p.Value = tnuiItem.SubTrigger.ToString
                AvailSUBtrigs.Add(p)
                ChooseAnotherFound = True
            ElseIf Trig.TriggerType = TRIGGER_TYPE.pi_Trigger Then
                ' Plugin entries without a plugin name are skipped, as are all plugin entries when
                ' Trig has no pi_Name.
                If Not String.IsNullOrEmpty(Plug_Name.Trim) AndAlso Not tnuiItem.PlugIn Is Nothing AndAlso Not String.IsNullOrEmpty(tnuiItem.PlugIn.Trim) Then
                    If tnuiItem.PlugInInst Is Nothing Then tnuiItem.PlugInInst = ""
                    ' Name and instance compare trimmed and case-insensitively. The trigger number
                    ' must match exactly, so entries for another plugin or instance are filtered
                    ' out.
                    If tnuiItem.PlugIn.Trim.ToLower = Plug_Name.Trim.ToLower AndAlso tnuiItem.PlugInInst.Trim.ToLower = Plug_Inst.Trim.ToLower AndAlso Plug_Cond = tnuiItem.Plug_Trigger Then
                        MatchFound = True
                        p.Name = tnuiItem.Text.Trim
                        p.Value = tnuiItem.SubTrigger.ToString
                        AvailSUBtrigs.Add(p)
                    End If
                End If
            Else
                MatchFound = True
                p.Name = tnuiItem.Text.Trim
                p.Value = tnuiItem.SubTrigger.ToString
                AvailSUBtrigs.Add(p)
            End If
        Next
        ' With no real entries kept, a requested selection is dropped and the first item, normally
        ' the placeholder, is selected instead.
        If MatchFound = False Then DE = False

        Dim iCount As Integer = 0
        For Each p In AvailSUBtrigs
            DM = False
            ' Example: items "-1", "1", "2" with SubTrigSelected = 2 mark only "2". With
            ' SubTrigSelected = 5 nothing is marked. With -1, "-1" is marked.
            If DE = True Then
                Dim SubT As Integer = Convert.ToInt32(p.Value)
                If SubT = SubTrigSelected Then DM = True
            Else
                If iCount = 0 Then DM = True
            End If
            DL.AddItem(p.Name, p.Value, DM)
            iCount += 1
        Next
        Return DL
    End Function

    ''' <summary>
    ''' Lists the top-level choices for trigger type TT, with no placeholder. A plugin type gives
    ''' one entry per plugin trigger number; any other type gives at most one entry, named by a
    ''' newly created trigger of that type.
    ''' </summary>
    Public Shared Function Util_TriggerNameUIStart(ByVal TT As TRIGGER_TYPE, ByVal ConditionsOnly As Boolean, ByVal GlobalCond As Boolean) As structTNUI()
        'So: What is actually wanted here is a means of discriminating between the plugin triggers.
        Dim TNUI As New List(Of structTNUI)
        Dim EvTRIG As EvTrig_BASE = Nothing
        Dim TNUIc As structTNUI
        ' An undefined type value, or a global condition when GlobalCond is False, returns an
        ' empty array.
        If [Enum].IsDefined(GetType(TRIGGER_TYPE), TT) = False Then
            Return TNUI.ToArray
        ElseIf TT = TRIGGER_TYPE.Global_Cond And GlobalCond = False Then
            Return TNUI.ToArray
        End If
        Try
            ' A throwaway trigger instance supplies the name and the HasTriggers/HasConditions
            ' answers for built-in types.
            EvTRIG = EventManager.CreateTrigger(TT)
        Catch ex As Exception
            EvTRIG = Nothing
        End Try
        If EvTRIG Is Nothing Then
            Return TNUI.ToArray
        ElseIf TT = TRIGGER_TYPE.pi_Trigger Then
            If gHSPI Is Nothing Then Return TNUI.ToArray
            Dim TriggerPlugCount As Integer = 0
            If IOobjs Is Nothing Then Return TNUI.ToArray
            If IOobjs.Count < 1 Then Return TNUI.ToArray
            Dim AhO As AbstractPluginHolder = Nothing
            For i = 0 To IOobjs.Count - 1
                AhO = IOobjs.Values(i)
                If AhO Is Nothing Then Continue For
                If AhO.HasNoInterface Then Continue For
                TriggerPlugCount += 1
                Try
                    ' HasTriggers is checked only when ConditionsOnly is False; in conditions mode
                    ' each trigger number is checked with HasConditions instead.
                    If ConditionsOnly = False AndAlso Not AhO.HasTriggers Then Continue For
                    Try
                        For y = 1 To AhO.TriggerCount
                            Try
                                ' A trigger number whose HasConditions call throws is skipped, not
                                ' the whole plugin.
                                If ConditionsOnly = True AndAlso AhO.HasConditions(y) = False Then Continue For
                            Catch
                                Continue For
                            End Try
                            TNUIc = New structTNUI
                            Try
                                TNUIc.Text = AhO.TriggerName(y)
                                TNUIc.PlugIn = AhO.PluginName
                                ' A Nothing InstanceName is replaced with "" on the holder itself,
                                ' so later instance comparisons see "".
                                If AhO.InstanceName Is Nothing Then AhO.InstanceName = ""
                                TNUIc.PlugInInst = AhO.InstanceName
                                TNUIc.Trigger = Convert.ToInt32(TT)
                                TNUIc.Plug_Trigger = y
                                ' SubTrigger 0 marks a top-level plugin trigger; its sub-triggers
                                ' are listed later by Util_SubTriggerNames.
                                TNUIc.SubTrigger = 0
                            Catch ex As Exception
                                TNUIc.Text = Nothing
                            End Try
                            ' A failure while reading names sets Text to Nothing, so that entry is
                            ' dropped, like an entry with a blank name.
                            If TNUIc.Text Is Nothing Then Continue For
                            If String.IsNullOrEmpty(TNUIc.Text.Trim) Then Continue For
                            TNUI.Add(TNUIc)
                        Next
                    Catch
                    End Try
                Catch
                End Try
            Next
            Return TNUI.ToArray
        ElseIf ConditionsOnly Then
            If Not EvTRIG.HasConditions(0) Then Return TNUI.ToArray
        ElseIf Not EvTRIG.HasTriggers Then
            Return TNUI.ToArray
        End If
        ' Built-in types yield one entry with SubTrigger 0 and no plugin fields.
        TNUIc = New structTNUI
        TNUIc.Text = EvTRIG.TriggerName
        TNUIc.Trigger = Convert.ToInt32(TT)
        TNUIc.SubTrigger = 0
        TNUI.Add(TNUIc)
        Return TNUI.ToArray
    End Function

#End Region

#End Region

End Class
End Namespace
