' Keeps one event's actions in an OrderedDictionary keyed "K" plus each action's Action_Order, and
' its conditions in a List, each guarded by its own lock object. Adding or removing a plug-in
' action or condition also registers or drops its UID with EventManager, and changes raise a
' config-change notice for the event. GetAll sorts the dictionary by Action_Order once, on its
' first call, and from then on reads entries in stored order. Setting evRef pushes the event
' reference into every held action and condition. PluginReferencedDevices caches, per plug-in
' trigger or action, the device refs it reports.
Option Explicit On
Imports System.Collections.Specialized
Imports System.Runtime.Serialization
Namespace Classes
<Serializable()> Public Class clsActionsInEvent

    ' Actions are whats
    <OptionalField(VersionAdded:=2)> Public mvarActions As OrderedDictionary

    ' Conditions are whens
    <OptionalField(VersionAdded:=3)> Public mvarConditions As List(Of EvTrig_BASE) = New List(Of EvTrig_BASE)

    ''' <summary>
    ''' Not reset by SetActionLockDefault, so it stays Nothing when a deserialized stream lacks it;
    ''' the evRef setter recreates it in that case.
    ''' </summary>
    <OptionalField(VersionAdded:=3)> Private conditionLock As New Object
    Private mvarevRef As Integer           'holds the Event reference
    <OptionalField(VersionAdded:=2)> Private actionLock As New Object

    ''' <summary>
    ''' False until GetAll has rebuilt the dictionary in Action_Order sequence; after that GetAll
    ''' returns entries as stored. Being serialized, a saved True carries over into a loaded copy.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> Private loaded As Boolean

    ''' <summary>
    ''' Omitted from JSON output while False, and set to False when the JSON has no value for it.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Disabled As Boolean = False

    ''' <summary>
    ''' Runs before the stream's fields are assigned, so actionLock is never Nothing for SyncLock
    ''' even when the stream has no value for it; a stored value simply replaces this one.
    ''' </summary>
    <OnDeserializing()> Private Sub SetActionLockDefault(ByVal sc As StreamingContext)
        ' Default logic based on https://docs.microsoft.com/en-us/dotnet/standard/serialization/version-tolerant-serialization-callbacks
        ' empty on Deserializing method will initialize all instances which are not OptionalField with a new `Object`

        actionLock = New Object()
    End Sub

    ''' <summary>
    ''' Leaves mvarActions Nothing; RenumberActions and GenerateActionOrder create an empty
    ''' dictionary on demand.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal evRef As Integer)
        mvarevRef = evRef
        mvarActions = New OrderedDictionary
    End Sub

    ''' <summary>
    ''' Calls GetAll first, which takes actionLock itself and may do the one-time sort. It then
    ''' stamps the new reference into each non-null action, and into each condition under
    ''' conditionLock, creating an empty condition list if none exists.
    ''' </summary>
    Friend WriteOnly Property evRef() As Integer
        Set(ByVal value As Integer)
            Me.mvarevRef = value
            Dim allActions As EvAct_BASE() = GetAll()
            If Me.actionLock Is Nothing Then Me.actionLock = New Object()
            SyncLock actionLock
                For Each itm As EvAct_BASE In allActions
                    If itm IsNot Nothing Then
                        itm.evRef = Me.mvarevRef
                    End If
                Next
            End SyncLock
            If Me.conditionLock Is Nothing Then Me.conditionLock = New Object()
            SyncLock conditionLock
                If Me.mvarConditions Is Nothing Then
                    mvarConditions = New List(Of EvTrig_BASE)
                Else
                    For Each itm As EvTrig_BASE In mvarConditions
                        If itm IsNot Nothing Then
                            itm.evRef = Me.mvarevRef
                        End If
                    Next
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Reassigns orders 0, 1, 2… in dictionary order, drops null entries, and leaves SkipNumber
    ''' free. Example: orders 0, 2, 5 with SkipNumber 1 become 0, 2, 3 with keys K0, K2, K3. Add
    ''' uses the gap to insert at an order that is already taken.
    ''' </summary>
    Public Sub RenumberActions(Optional ByVal SkipNumber As Integer = -1)
        SyncLock actionLock
            If mvarActions Is Nothing Then
                mvarActions = New OrderedDictionary
            ElseIf mvarActions.Count < 1 Then
            Else
                Dim i As Integer = 0
                Dim items As New List(Of EvAct_BASE)
                Dim itm As EvAct_BASE

                For k = 0 To mvarActions.Count - 1
                    itm = mvarActions(k)
                    If itm IsNot Nothing Then
                        If SkipNumber = i Then i = i + 1
                        itm.Action_Order = i
                        i = i + 1
                        items.Add(itm)
                    End If
                Next
                ' Cleared and refilled because each key is built from the new Action_Order, so old
                ' keys would no longer match.
                mvarActions.Clear()

                ' A failed Add drops that action silently; the renumbering above keeps keys
                ' distinct.
                For Each itm In items
                    Try
                        itm.evRef = mvarevRef
                        mvarActions.Add("K" & itm.Action_Order.ToString, itm)
                    Catch ex As Exception

                    End Try
                Next


            End If
        End SyncLock

    End Sub
    ''' <summary>
    ''' Takes the highest Action_Order and adds one. Orders 0, 3, 1 give 4. An empty or missing
    ''' dictionary gives 0, and a single action at order 0 gives 1. The lock is re-entrant, so Add
    ''' can call this while already holding actionLock.
    ''' </summary>
    Public Function GenerateActionOrder() As Integer
        ' returns the next available sequence for the actions
        SyncLock actionLock
            Dim itm As EvAct_BASE
            Dim i As Integer
            If mvarActions Is Nothing Then
                mvarActions = New OrderedDictionary
                Return 0
            ElseIf mvarActions.Count < 1 Then
                Return 0
            Else
                i = 0
                For k = 0 To mvarActions.Count - 1
                    itm = CType(mvarActions(k), EvAct_BASE)
                    If itm IsNot Nothing AndAlso itm.Action_Order > i Then
                        i = itm.Action_Order
                    End If
                Next
                i = (i + 1)
                Return i
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' A negative Action_Order appends the action with the next free order. Otherwise an order
    ''' already in use first shifts later actions up by one, and the action is then inserted at
    ''' dictionary position Action_Order. Example: orders 0, 1, 2 plus a new order 1 becomes 0, 2,
    ''' 3, and the new K1 goes in at position 1. An order beyond the current count makes Insert
    ''' throw; the outer Catch logs it and the action is not added.
    ''' </summary>
    Public Sub Add(ByRef Act As EvAct_BASE)

        Try
            If Act Is Nothing Then Exit Sub
            ' Make sure our evref is correct.
            Act.evRef = Me.mvarevRef

            ' If this is a plugin action, call the functions to add the reference to the imageuid.

            If Act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                Dim apl As EvACT_PLUGIN = Nothing
                Try
                    apl = CType(Act, EvACT_PLUGIN)

                Catch ex As Exception
                    apl = Nothing
                End Try
                If apl IsNot Nothing Then

                    ' Gives the plug-in action a UID before registering it. A status value below 2
                    ' is logged as a failure, but the action is still added below.
                    If apl.mvarAI.UID < 1 Then apl.mvarAI.UID = EventManager.GenActRef
                    Dim status As clsEventManager.eTrigActRefStatus = clsEventManager.eTrigActRefStatus.Error_Unknown
                    status = EventManager.AddActRef(Act)
                    If Convert.ToInt32(status) < 2 Then
                        WriteMon("Error", "Failed to add action reference to event " & EventName(Act.evRef) & ", Plug-In action.  Status is " & status.ToString, "", 0, "HomeSeer", 0, True)
                    End If
                End If


            End If

            SyncLock actionLock
                If Act.Action_Order < 0 Then
                    Dim ord As Integer = GenerateActionOrder()
                    Act.Action_Order = ord
                    mvarActions.Add("K" & ord.ToString, Act)
                Else
                    If mvarActions.Contains("K" & Act.Action_Order.ToString) Then RenumberActions(Act.Action_Order)
                    mvarActions.Insert(Act.Action_Order, "K" & Act.Action_Order.ToString, Act)
                End If
            End SyncLock

            Scheduler.SyvoNiaEvents.SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.kEvent, 0, Me.mvarevRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.kAction, "Event Action Added")


        Catch ex As Exception
            WriteMon("Error", "Adding action:" & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

    End Sub

    ''' <summary>
    ''' Removes by key and does not renumber, so a gap remains in the orders. The change notice is
    ''' raised even when the key is absent. mvarActions must already exist.
    ''' </summary>
    Public Sub Remove(ByVal Action_Order As Integer)

        SyncLock actionLock
            If mvarActions.Contains("K" & Action_Order.ToString) Then
                Dim itm As EvAct_BASE = mvarActions("K" & Action_Order.ToString)
                ' If this is a plugin action, call the functions to remove the reference to the imageuid.

                If itm IsNot Nothing Then
                    If itm.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                        Dim apl As EvACT_PLUGIN = Nothing
                        Try
                            apl = CType(itm, EvACT_PLUGIN)

                        Catch ex As Exception
                            apl = Nothing
                        End Try
                        If apl IsNot Nothing Then

                            ' Only a UID above zero was ever registered, so only then is the
                            ' reference dropped.
                            If apl.mvarAI.UID > 0 Then
                                Dim status As clsEventManager.eTrigActRefStatus = clsEventManager.eTrigActRefStatus.Error_Unknown
                                status = EventManager.RemoveActRef(apl.mvarAI.UID)
                                If Convert.ToInt32(status) < 2 Then
                                    WriteMon("Error", "Failed to remove action reference from event " & EventName(itm.evRef) & ", Plug-In action.  Status is " & status.ToString, "", 0, "HomeSeer", 0, True)
                                End If
                            End If
                        End If


                    End If
                End If

                mvarActions.Remove("K" & Action_Order.ToString)
            End If
        End SyncLock
        Scheduler.SyvoNiaEvents.SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.kEvent, 0, Me.mvarevRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.kAction, "Event Action Removed")

    End Sub
    Public Function Count() As Integer
        SyncLock actionLock
            Return mvarActions.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' On the first call, for each position i from 0 to Count-1, keeps the first action whose
    ''' Action_Order equals i, then rebuilds the dictionary from that list. Only orders 0 through
    ''' Count-1 survive. Example: orders 0 and 2 give Count 2, so only the order-0 action is kept.
    ''' Each later call returns the non-null entries in stored order.
    ''' </summary>
    Public Function GetAll() As EvAct_BASE()

        SyncLock actionLock
            Dim actionList As List(Of EvAct_BASE) = New List(Of EvAct_BASE)
            Dim itm As EvAct_BASE = Nothing
            If mvarActions Is Nothing Then

            Else
                If loaded = False Then
                    For i As Integer = 0 To mvarActions.Count - 1
                        For t As Integer = 0 To mvarActions.Count - 1
                            itm = mvarActions(t)
                            If itm IsNot Nothing Then
                                If itm.Action_Order = i Then
                                    If itm.Action_Type = ACTION_TYPE.ACTION_SPEAK Then
                                        Dim speakAct As EvACT_SPEAK = itm

                                    End If
                                    actionList.Add(itm)
                                    Exit For
                                End If
                            End If
                        Next
                    Next

                    mvarActions.Clear()
                    For i As Integer = 0 To actionList.Count - 1
                        mvarActions.Add("K" & actionList(i).Action_Order.ToString, actionList(i))
                    Next
                    loaded = True
                Else

                    For i As Integer = 0 To mvarActions.Count - 1
                        itm = mvarActions(i)
                        If itm IsNot Nothing Then
                            actionList.Add(itm)
                        End If
                    Next

                End If
            End If
            Return actionList.ToArray
        End SyncLock
    End Function

    ''' <summary>
    ''' OrderedDictionary returns Nothing for a missing string key. The Catch covers a missing
    ''' dictionary or an entry that is not an EvAct_BASE.
    ''' </summary>
    Public Function GetOne(ByVal Action_Order As Integer) As EvAct_BASE

        Try
            Dim r As EvAct_BASE
            SyncLock actionLock
                r = mvarActions("K" & Action_Order.ToString)
            End SyncLock

            Return r
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Clears both collections without the EventManager reference removal that Remove and
    ''' RemoveConditionAt perform.
    ''' </summary>
    Public Sub ClearAll()

        SyncLock actionLock
            mvarActions.Clear()
        End SyncLock
        SyncLock conditionLock
            mvarConditions.Clear()
        End SyncLock
        Scheduler.SyvoNiaEvents.SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.kEvent, 0, Me.mvarevRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.kAction, "All Event Actions Removed")

    End Sub


    ''
    ' Action Conditions Section
    ''
    Public Sub AddCondition(ByRef cond As EvTrig_BASE, Optional ByVal InsertAt As Integer = -1)

        ' Negative group IDs are clamped to 0, and Condition is forced True so the trigger is
        ' treated as an action condition. The event reference is stamped before AddTrigRef is
        ' called.
        If cond Is Nothing Then Exit Sub
        If cond.TriggerGroupID < 0 Then cond.TriggerGroupID = 0
        cond.evRef = Me.mvarevRef
        cond.Condition = True

        If cond.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
            Dim apl As EvTrig_PLUGIN = Nothing
            Try
                apl = CType(cond, EvTrig_PLUGIN)
            Catch ex As Exception
                apl = Nothing
            End Try
            If apl IsNot Nothing Then
                If apl.mvarTI.UID < 1 Then apl.mvarTI.UID = EventManager.GenTrigRef
                Dim status As clsEventManager.eTrigActRefStatus = EventManager.AddTrigRef(cond)
                If Convert.ToInt32(status) < 2 Then
                    WriteMon("Error", "Failed to add action condition reference to event " & EventName(cond.evRef) & ", Plug-In condition.  Status is " & status.ToString, "", 0, "HomeSeer", 0, True)
                End If
            End If

        End If

        ' With InsertAt at -1 the condition is appended. An index above Count makes List.Insert
        ' throw to the caller, after the plug-in reference has already been added.
        SyncLock conditionLock
            If InsertAt < 0 Then
                mvarConditions.Add(cond)
            Else
                mvarConditions.Insert(InsertAt, cond)
            End If
        End SyncLock
        Scheduler.SyvoNiaEvents.SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.kEvent, 0, Me.mvarevRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.kAction, "Event Action Condition Added")


    End Sub

    ''' <summary>
    ''' An out-of-range index returns silently, with no notice. A plug-in condition with a UID above
    ''' zero is unregistered before it is removed.
    ''' </summary>
    Public Sub RemoveConditionAt(ByVal Index As Integer)

        SyncLock conditionLock
            Dim itm As EvTrig_BASE = Nothing

            If Index < 0 Or Index > mvarConditions.Count - 1 Then Exit Sub

            Try
                itm = mvarConditions(Index)
            Catch ex As Exception
                itm = Nothing
            End Try
            If itm IsNot Nothing Then
                If itm.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                    Dim apl As EvTrig_PLUGIN = Nothing
                    Try
                        apl = CType(itm, EvTrig_PLUGIN)

                    Catch ex As Exception
                        apl = Nothing
                    End Try
                    If apl IsNot Nothing Then
                        If apl.mvarTI.UID > 0 Then
                            Dim status As clsEventManager.eTrigActRefStatus = EventManager.RemoveTrigRef(apl.mvarTI.UID)
                            If Convert.ToInt32(status) < 2 Then
                                WriteMon("Error", "Failed to remove action condition reference from event " & EventName(itm.evRef) & ", Plug-In condition.  Status is " & status.ToString, "", 0, "HomeSeer", 0, True)
                            End If
                        End If

                    End If

                End If

                mvarConditions.RemoveAt(Index)

            End If

        End SyncLock
        Scheduler.SyvoNiaEvents.SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.kEvent, 0, Me.mvarevRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.kAction, "Event Action Condition Removed")

        ' Runs outside conditionLock. Once the last condition is gone, every ACTION_END_EVENT
        ' action is removed, with a renumber after each one.
        Try
            If mvarConditions.Count = 0 Then
                ' see if we got an end event
                Dim moreList As Boolean = True
                ' Remove and RenumberActions change the dictionary, so the scan restarts from the
                ' first entry after each removal. It ends after a full pass finds no end-event
                ' action.
                While moreList
                    moreList = False
                    For i = 0 To mvarActions.Count - 1
                        Dim itm2 As EvAct_BASE = mvarActions(i)
                        If itm2 IsNot Nothing AndAlso itm2.Action_Type = ACTION_TYPE.ACTION_END_EVENT Then
                            Remove(itm2.Action_Order)
                            RenumberActions()
                            moreList = True
                            Exit For
                        End If
                    Next
                End While
            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' An out-of-range index yields Nothing through the Catch. This method does not take
    ''' conditionLock.
    ''' </summary>
    Public Function GetOneCondition(ByVal index As Integer) As EvTrig_BASE
        Try
            Return mvarConditions(index)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the list itself rather than a copy, so changes made by callers alter this event's
    ''' conditions directly and bypass conditionLock.
    ''' </summary>
    Public Function GetAllConditions() As List(Of EvTrig_BASE)
        Return mvarConditions
    End Function

End Class

''' <summary>
''' Cache that lives for the instance. Each trigger or action is queried for its device list only
''' once.
''' </summary>
Public Class PluginReferencedDevices
    Private ReadOnly _triggers As New Dictionary(Of EvTrig_PLUGIN, HashSet(Of Integer))
    Private ReadOnly _actions As New Dictionary(Of EvACT_PLUGIN, HashSet(Of Integer))

    ''' <summary>
    ''' On the first call for a trigger, reads TriggerReferencedDevices and stores it as a set. If
    ''' the list is Nothing, Nothing is stored, and every later call for that trigger asks it
    ''' directly through TriggerReferencesDevice.
    ''' </summary>
    Public Function TriggerReferencesDevice(trig As EvTrig_PLUGIN, dvRef As Integer) As Boolean
        Dim set_ As HashSet(Of Integer) = Nothing
        If Not _triggers.TryGetValue(trig, set_) Then
            Dim refs = trig.TriggerReferencedDevices
            If refs IsNot Nothing Then
                set_ = New HashSet(Of Integer)(refs)
            End If
            _triggers.Add(trig, set_)
        End If
        If set_ Is Nothing Then
            Return trig.TriggerReferencesDevice(dvRef)
        Else
            Return set_.Contains(dvRef)
        End If
    End Function

    ''' <summary>
    ''' Same caching as TriggerReferencesDevice, applied to plug-in actions through
    ''' ActionReferencedDevices, falling back to ActionReferencesDevice.
    ''' </summary>
    Public Function ActionReferencesDevice(act As EvACT_PLUGIN, dvRef As Integer) As Boolean
        Dim set_ As HashSet(Of Integer) = Nothing
        If Not _actions.TryGetValue(act, set_) Then
            Dim refs = act.ActionReferencedDevices
            If refs IsNot Nothing Then
                set_ = New HashSet(Of Integer)(refs)
            End If
            _actions.Add(act, set_)
        End If
        If set_ Is Nothing Then
            Return act.ActionReferencesDevice(dvRef)
        Else
            Return set_.Contains(dvRef)
        End If
    End Function
End Class
End Namespace
