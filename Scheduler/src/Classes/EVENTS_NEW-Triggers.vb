' Holds an action template that meets the EvAct_BASE contract with empty UI output, a named event
' group carrying global actions and conditions, and the container that files an event's triggers
' into numbered groups. clsTriggersInEvent keeps a SortedList whose keys are "K" plus the group
' number and whose values are lists of triggers; TrigComparer orders the keys by number. The first
' trigger of a group is its main trigger and the rest are conditions, except in a global-condition
' container, where all are conditions. Add and RemoveAt keep each trigger's group number, event
' reference and Condition flag in step with its position. They also register or release plugin
' trigger references, raise a configuration-change event and rebuild voice commands when a voice
' trigger is involved. Access to the SortedList is serialized on its SyncRoot, and each group list
' is locked while it is changed.
Imports System.Reflection.Emit
Imports System.Runtime.Serialization
Imports Newtonsoft.Json

Namespace Classes
'====================================================================================================== class ACTIONS
<Serializable()> _
Public Class EvACT_zzzz_Template
    Implements EvAct_BASE
    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Bit set of evActMISC flags, read and changed through MiscCheck, Misc_Set, Misc_Clear and the
    ''' Misc property.
    ''' </summary>
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean
    Private mvarMessage As String


    ''' <summary>
    ''' Starts the message as empty so UIMessage never has to hand out Nothing.
    ''' </summary>
    Public Sub New()
        mvarMessage = ""
    End Sub
    ''' <summary>
    ''' Left out of JSON; both getter and setter turn Nothing into an empty string, so readers can
    ''' rely on a non-null value.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnoreAttribute()>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            If mvarMessage Is Nothing Then mvarMessage = ""
            Return mvarMessage
        End Get
        Set(value As String)
            If value Is Nothing Then
                mvarMessage = ""
            Else
                mvarMessage = value
            End If
        End Set
    End Property
    Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            ActionName = "Goona Geeben Gobbin Gloten"
        End Get
    End Property
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' True when any bit of CheckMisc is set in the flags; with flags 0b0101, a check of 0b0100
        ' gives True and a check of 0b0010 gives False.
        MiscCheck = (mvar_aMisc And CheckMisc) <> 0
    End Function
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' OR adds the given bits without touching the others; setting a bit that is already set
        ' changes nothing.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' AND NOT clears only the given bits, so flags 0b0111 cleared with 0b0010 leave 0b0101.
        mvar_aMisc = mvar_aMisc And Not Misc
    End Sub
    Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(ByVal Value As UInt32)
            mvar_aMisc = Value
        End Set
    End Property
    Public Property evRef() As Integer Implements EvAct_BASE.evRef
        Get
            Return mvarevref
        End Get
        Set(ByVal Value As Integer)
            mvarevref = Value
        End Set
    End Property
    ''' <summary>
    ''' A zero order is omitted when writing JSON and is filled back in as zero when the property is
    ''' missing on read.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
        Get
            Return mvaraction_order
        End Get
        Set(ByVal Value As Integer)
            mvaraction_order = Value
        End Set
    End Property
    Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Action_Type = ACTION_TYPE.ACTION_CANCEL_EVENT
        End Get
    End Property


    ''' <summary>
    ''' Reading this always returns False and, as a side effect, clears the ACTION_CONFIGURED bit,
    ''' so MiscCheck for that bit is False after any read.
    ''' </summary>
    Public ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            ActionConfigured = False
            If False Then
                Misc_Set(evActMISC.ACTION_CONFIGURED) ' make sure it is set
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED) ' make sure it is clear
            End If
        End Get
    End Property

    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return mvarActionAdvanced
        End Get
        Set(ByVal Value As Boolean)
            mvarActionAdvanced = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string; the builder receives nothing and sUnique is not used.
    ''' </summary>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim stb As New Text.StringBuilder
        Return stb.ToString
    End Function
    ''' <summary>
    ''' Takes posted form data in query-string form and walks its keys, skipping the "id" key and
    ''' any key that does not decode to a control belonging to ActionID. The result is empty unless
    ''' an exception is caught, in which case the message is both logged and returned.
    ''' </summary>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        ' Empty or missing data ends processing at once with an empty result.
        If StringIsNullOrEmpty(Data) Then Return ""
        Dim parts As Specialized.NameValueCollection
        Dim stb As New Text.StringBuilder
        Try
            parts = System.Web.HttpUtility.ParseQueryString(Data)

            If parts Is Nothing Then Return ""

            If parts.Count > 0 Then
                Dim sKey As String
                Dim sValue As String
                Dim objInfo As eventsPageBuilder.EventWebControlInfo
                For i = 0 To parts.Count - 1
                    sKey = parts.GetKey(i)
                    sValue = parts(sKey).Trim
                    If StringIsNullOrEmpty(sKey) Then
                    Else
                        If sKey.Trim = "id" Then Continue For
                        ' Each remaining key is decoded into control information; only keys whose
                        ' decoded trigger-or-action ID equals ActionID are looked at further.
                        objInfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                        If objInfo.Decoded = False Then
                        Else
                            If objInfo.TriggerORActionID = ActionID Then
                                Select Case objInfo.Name_or_ID
                                    Case ""
                                    Case Else
                                End Select
                            End If
                        End If
                    End If
                Next

            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in (Action Name)/Process Post UI: " & ex.Message)
            stb.Append("Exception in (Action Name)/Process Post UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Returns FormatUI's result unchanged.
    ''' </summary>
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function

    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim stb As New Text.StringBuilder
        Return stb.ToString
    End Function
End Class

#Region "Event- and Trigger-Groups"
''' <summary>
''' A named event group with its own global actions and global condition list, identified by a Ref
''' that the event manager issues.
''' </summary>
<Serializable()>
Public Class EventGroup

    Private mvarGroup As String = ""
    Private mvarRef As Integer = -1

    ''' <summary>
    ''' Both lists are built with event reference -1; the conditions list is flagged as global, so
    ''' none of its triggers is treated as a main trigger.
    ''' </summary>
    Public GlobalActions As New clsActionsInEvent(-1)
    Public GlobalConditions As New clsTriggersInEvent(-1, True)
    Public EditAll As Boolean = False


    ''' <summary>
    ''' Draws a unique group ID from the event manager when one exists; if the manager is absent or
    ''' the call throws, Ref stays at -1.
    ''' </summary>
    Public Sub New()
        Try
            If EventManager IsNot Nothing Then
                mvarRef = EventManager.GetUniqueEvGroupID
            End If
        Catch ex As Exception

        End Try
    End Sub


    Public ReadOnly Property Version As Double
        Get
            Return 1.2
        End Get
    End Property
    Public Property Group As String
        Get
            If mvarGroup Is Nothing Then mvarGroup = ""
            Return mvarGroup
        End Get
        Set(value As String)
            ' Null or empty input becomes empty; other input goes through StripHTML and then loses
            ' every single and double quote.
            If String.IsNullOrEmpty(value) Then
                mvarGroup = ""
            Else
                mvarGroup = StripHTML(value, False).Replace("'", "").Replace("""", "")
            End If
        End Set
    End Property
    Public Property Ref As Integer
        Get
            Return mvarRef
        End Get
        Set(value As Integer)
            mvarRef = value
        End Set
    End Property

    ''' <summary>
    ''' IsGlobalConditions is excluded from JSON, so after deserialization it is set back to True on
    ''' the conditions list here.
    ''' </summary>
    <OnDeserialized()>
    Private Sub OnDeserialized(ByVal sc As StreamingContext)
        If Me.GlobalConditions IsNot Nothing Then Me.GlobalConditions.IsGlobalConditions = True
    End Sub

End Class
''' <summary>
''' Orders keys of the form "K&lt;number&gt;" by the number after the first character, so "K2" sorts
''' before "K10" where plain string order would put "K10" first. A key whose remainder is not an
''' integer makes Convert.ToInt32 throw.
''' </summary>
<Serializable()> _
Public Class TrigComparer : Implements System.Collections.IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        ' The first character is dropped whatever it is; only the rest is converted and compared.
        x = x.Substring(1)
        y = y.Substring(1)
        Dim i1 As Integer
        Dim i2 As Integer
        Compare = 0
        i1 = Convert.ToInt32(x)
        i2 = Convert.ToInt32(y)
        Select Case True
            Case i1 < i2
                Compare = -1
            Case i1 = i2
                Compare = 0
            Case i1 > i2
                Compare = 1
        End Select
    End Function
End Class
'============================================================================= TRIGGER GROUP - CLASS
<Serializable()> _
Public Class clsTriggersInEvent
    ''' <summary>
    ''' Marked optional so binary streams written without these fields still deserialize; the list
    ''' is Nothing after the parameterless constructor, and most members check for that.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> Public TrigGroups As Collections.SortedList
    <OptionalField(VersionAdded:=2)> Private mvarevRef As Integer
    Private _IsGlobalConditions As Boolean

    ''' <summary>
    ''' Not written to JSON; a global-condition container makes every trigger a condition, including
    ''' the first of each group.
    ''' </summary>
    <JsonIgnoreAttribute()>
    Friend Property IsGlobalConditions As Boolean
        Get
            Return Me._IsGlobalConditions
        End Get
        Set(value As Boolean)
            Me._IsGlobalConditions = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves TrigGroups as Nothing; the other constructors create it with the numeric comparer.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal evRef As Integer)
        mvarevRef = evRef
        TrigGroups = New Collections.SortedList(New TrigComparer)
    End Sub
    Public Sub New(ByVal evRef As Integer, ByVal isGlobalConditions As Boolean)
        Me.New(evRef)
        Me.IsGlobalConditions = isGlobalConditions
    End Sub
    ''' <summary>
    ''' Setting the event reference also copies it onto every stored trigger, so they keep pointing
    ''' at the owning event.
    ''' </summary>
    Friend WriteOnly Property evRef As Integer
        Set(ByVal value As Integer)
            mvarevRef = value
            Dim aTrigs() As EvTrig_BASE = Me.GetAll
            For Each ATrig In aTrigs
                If ATrig IsNot Nothing Then ATrig.evRef = mvarevRef
            Next
        End Set
    End Property
    ''' <summary>
    ''' Returns the list for a group number, creating and storing an empty list under "K&lt;n&gt;"
    ''' when none exists, so merely asking for a group adds it. A negative number or a missing
    ''' SortedList returns Nothing.
    ''' </summary>
    Private Function GetTrigGroup(ByVal TriggerGroup As Short) As List(Of EvTrig_BASE)
        If TriggerGroup < 0 Then Return Nothing
        If TrigGroups Is Nothing Then Return Nothing
        Dim strKey As String = "K" & TriggerGroup.ToString
        Dim tg As List(Of EvTrig_BASE) = Nothing
        Try
            SyncLock TrigGroups.SyncRoot
                ' A missing key yields Nothing from the SortedList, and any throw is treated the
                ' same way.
                tg = TrigGroups.Item(strKey)
            End SyncLock
        Catch ex As Exception
            tg = Nothing
        End Try
        If tg Is Nothing Then
            tg = New List(Of EvTrig_BASE)
            Try
                SyncLock TrigGroups.SyncRoot
                    ' Removing first clears a key stored with a Nothing value, since
                    ' SortedList.Add throws on a key that already exists.
                    TrigGroups.Remove(strKey)
                End SyncLock
            Catch ex As Exception
            End Try
            Try
                SyncLock TrigGroups.SyncRoot
                    TrigGroups.Add(strKey, tg)
                End SyncLock
            Catch ex As Exception
            End Try
        End If
        Return tg
    End Function
    ''' <summary>
    ''' Stores a trigger in its group, at InsertAt when that is zero or greater and otherwise at the
    ''' end. It then recomputes the Condition flags of that group.
    ''' </summary>
    Public Sub Add(ByRef Trig As EvTrig_BASE, Optional ByVal InsertAt As Integer = -1)
        If Trig Is Nothing Then Return
        If Trig.TriggerGroupID < 0 Then Trig.TriggerGroupID = 0 'put it in the main level if not set to something

        ' Time triggers get a freshly generated security offset each time they are added.
        If Trig.TriggerType = TRIGGER_TYPE.TYPE_TIME Then
            Dim ETT As EvTrig_TIME = Nothing
            Try
                ETT = DirectCast(Trig, EvTrig_TIME)
            Catch ex As Exception
                ETT = Nothing
            End Try
            If ETT IsNot Nothing Then
                ETT.security_offset = GenerateSecurityOffset()
            End If
        End If

        Dim aT As List(Of EvTrig_BASE) = Nothing
        aT = Me.GetTrigGroup(Trig.TriggerGroupID)
        ' Nothing here means the SortedList is missing, so the trigger is not stored.
        If aT Is Nothing Then Return

        ' The trigger takes this container's event reference before the plugin registration below
        ' uses it.
        Trig.evRef = mvarevRef

        If Trig.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
            Dim tp As EvTrig_PLUGIN = Nothing
            Try
                tp = DirectCast(Trig, EvTrig_PLUGIN)
            Catch ex As Exception
                tp = Nothing
            End Try
            If tp IsNot Nothing Then
                ' If the user is assigning this to be always available we will create a unique ID
                ' Each plugin trigger needs a UID because it will become a plugin callback
                If tp.mvarTI.UID < 1 Then
                    tp.mvarTI.UID = EventManager.GenTrigRef
                End If
                ' Registration with the event manager happens before storage; a failed status is
                ' only logged, and the trigger is still added below.
                Dim eTrigRef As New clsEventManager.eTrigActRefStatus
                eTrigRef = EventManager.AddTrigRef(Trig)
                If CInt(eTrigRef) < 2 Then ' this is failed or unknown
                    WriteMon("Error", "Failed to add trigger reference to event " & EventName(Trig.evRef) & ", Plug-In trigger.  Status is " & eTrigRef.ToString)
                End If
            End If
        End If

        ' The group is fetched again under the SortedList lock, and the list itself is then locked
        ' for the insert; Monitor locks are re-entrant, so the nested SyncLock inside GetTrigGroup
        ' does not block.
        SyncLock TrigGroups.SyncRoot
            aT = Me.GetTrigGroup(Trig.TriggerGroupID)
            SyncLock aT
                If InsertAt >= 0 Then
                    aT.Insert(InsertAt, Trig)
                Else
                    aT.Add(Trig)
                End If
            End SyncLock
        End SyncLock
        ' Position alone decides the role. In a normal event, index 0 becomes the main trigger
        ' (Condition False) and indexes 1 and up become conditions, so inserting at 0 turns the
        ' old main trigger into a condition.
        If aT.Count > 0 Then
            Dim aT_Temp As EvTrig_BASE = Nothing
            For i As Integer = 0 To aT.Count - 1
                aT_Temp = aT.Item(i)
                If aT_Temp Is Nothing Then Continue For
                If i = 0 AndAlso IsGlobalConditions = False Then
                    aT_Temp.Condition = False
                Else
                    aT_Temp.Condition = True
                End If

            Next
        End If

        SyvoNiaEvents.SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.ConditionalEvent, 0, mvarevRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Edit, "Event Trigger Added")
        ' Voice commands are regenerated only when the added trigger is a voice-recognition
        ' trigger.
        If Trig.TriggerType = TRIGGER_TYPE.TYPE_VOICE_REC Then CreateVoiceCommands()
    End Sub
    ''' <summary>
    ''' Removes one trigger, then compacts all groups so that empty ones vanish and the rest are
    ''' renumbered from 0.
    ''' </summary>
    Public Sub RemoveAt(ByVal Index As Integer, ByVal TriggerGroup As Short)
        If TriggerGroup < 0 Then Return
        Dim aT As List(Of EvTrig_BASE) = Nothing
        Dim revT As EvTrig_BASE = Nothing
        Dim NeedsVR As Boolean = False
        aT = Me.GetTrigGroup(TriggerGroup)
        ' A negative group, a missing group or an index outside 0..Count-1 leaves everything
        ' untouched.
        If aT Is Nothing OrElse Index < 0 OrElse Index > aT.Count - 1 Then Return
        revT = Nothing
        Try
            revT = aT.Item(Index)
        Catch ex As Exception
            revT = Nothing
        End Try
        If revT IsNot Nothing Then
            Select Case revT.TriggerType
                ' Counter and timer triggers need no extra work; a voice trigger marks voice
                ' commands for rebuilding after the removal.
                Case TRIGGER_TYPE.TYPE_COUNTER, TRIGGER_TYPE.TYPE_TIMER
                Case TRIGGER_TYPE.TYPE_VOICE_REC
                    NeedsVR = True
            End Select
            If revT.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                Dim EvTr As EvTrig_PLUGIN = Nothing
                Try
                    EvTr = DirectCast(revT, EvTrig_PLUGIN)
                Catch ex As Exception
                    EvTr = Nothing
                End Try
                If EvTr IsNot Nothing Then
                    ' Only plugin triggers with a UID above 0 are released; a failed status is
                    ' logged and the removal still goes ahead.
                    If EvTr.mvarTI.UID > 0 Then
                        Dim eTrigRef As New clsEventManager.eTrigActRefStatus
                        eTrigRef = EventManager.RemoveTrigRef(EvTr.mvarTI.UID)
                        If CInt(eTrigRef) < 2 Then ' this is failed or unknown
                            WriteMon("Error", "Failed to remove trigger reference from event " & EventName(revT.evRef) & ", Plug-In trigger.  Status is " & eTrigRef.ToString)
                        End If
                    End If
                End If
            End If
            revT = Nothing
            SyncLock aT
                aT.RemoveAt(Index)
            End SyncLock
        End If

        Try
            SyncLock TrigGroups.SyncRoot
                ' Copies the non-null groups into a new list, clears the original and re-adds only
                ' groups holding at least one trigger, under consecutive keys. With K0 (1
                ' trigger), K1 (now empty) and K2 (2 triggers), the result is K0 and K1, and the
                ' two former K2 triggers get TriggerGroupID 1.
                Dim NewTrigs As New Collections.SortedList(New TrigComparer)
                Dim trigTemp As List(Of EvTrig_BASE) = Nothing
                For i As Integer = 0 To Me.TrigGroups.Count - 1
                    trigTemp = Me.TrigGroups.GetByIndex(i)
                    If trigTemp IsNot Nothing Then
                        NewTrigs.Add(Me.TrigGroups.GetKey(i), trigTemp)
                    End If
                Next
                Me.TrigGroups.Clear()
                Dim iTG As Integer = -1
                For tg As Integer = 0 To NewTrigs.Count - 1
                    aT = NewTrigs.GetByIndex(tg)
                    If aT IsNot Nothing AndAlso aT.Count >= 1 Then
                        iTG += 1
                        trigTemp = New List(Of EvTrig_BASE)
                        For t As Integer = 0 To aT.Count - 1
                            revT = aT.Item(t)
                            If revT IsNot Nothing Then
                                revT.TriggerGroupID = CType(iTG, Short)
                                revT.evRef = mvarevRef
                                ' Roles are reassigned as in Add: the first trigger of each group
                                ' is the main one unless this is a global-condition container.
                                If t = 0 AndAlso IsGlobalConditions = False Then
                                    revT.Condition = False
                                Else
                                    revT.Condition = True
                                End If
                                trigTemp.Add(revT)
                            End If
                        Next
                        TrigGroups.Add("K" & iTG.ToString, trigTemp)
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            WriteMon("Error", "Triggers.RemoveAt Exception: " & ex.Message)
        End Try

        SyvoNiaEvents.SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.ConditionalEvent, 0, mvarevRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Edit, "Event Trigger Removed")
        Try
            If NeedsVR Then CreateVoiceCommands()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Counts keys whose value is a list, including empty lists that GetTrigGroup may have created.
    ''' </summary>
    Public Function GroupCount() As Integer
        If TrigGroups Is Nothing Then Return 0
        If TrigGroups.Count < 1 Then Return 0
        Dim tc As Integer
        For i As Integer = 0 To TrigGroups.Count - 1
            If DirectCast(TrigGroups.GetByIndex(i), List(Of EvTrig_BASE)) IsNot Nothing Then tc += 1
        Next
        Return tc
    End Function
    ''' <summary>
    ''' Picks a group number for a new group: the first existing empty group whose key number is
    ''' above 0, otherwise the number of stored keys. With K0 (2 triggers), K1 (empty) and K2 (1),
    ''' it returns 1; with K0 and K1 both filled, it returns 2.
    ''' </summary>
    Public Function GetNextEmptyGroup() As Integer
        If TrigGroups Is Nothing Then Return 0
        Dim aT As List(Of EvTrig_BASE) = Nothing
        SyncLock TrigGroups.SyncRoot
            If TrigGroups.Count < 1 Then Return 0
            Dim t As Integer
            For i As Integer = 0 To TrigGroups.Count - 1
                aT = TrigGroups.GetByIndex(i)
                If aT Is Nothing Then Continue For
                Try
                    ' The number comes from the key text after the first character; a key that
                    ' throws gets -1 and one with no leading digits reads as 0, so neither is ever
                    ' chosen.
                    t = CInt(Val(TrigGroups.GetKey(i).ToString.Substring(1).Trim))
                Catch ex As Exception
                    t = -1
                End Try
                If aT.Count < 1 And t > 0 Then Return t 'match empty group with clean number, not 0 and no holes
            Next
            Return TrigGroups.Count 'first empty number, would also pick up any holes
        End SyncLock
    End Function
    ''' <summary>
    ''' Total triggers across all groups, skipping Nothing group values; Nothing entries inside a
    ''' list still count.
    ''' </summary>
    Public Function Count() As Integer
        Dim c As Integer
        Dim aT As List(Of EvTrig_BASE) = Nothing
        If TrigGroups Is Nothing Then Return 0
        SyncLock TrigGroups.SyncRoot
            If TrigGroups.Count < 1 Then Return 0
            For tg As Integer = 0 To TrigGroups.Count - 1
                aT = TrigGroups.GetByIndex(tg)
                If aT Is Nothing Then Continue For
                c += aT.Count
            Next
        End SyncLock
        Return c
    End Function
    ''' <summary>
    ''' Goes through GetTrigGroup, so asking about a group that does not exist creates it empty and
    ''' returns 0.
    ''' </summary>
    Public Function CountInGroup(ByVal TrigGroup As Short) As Integer
        Dim aT As List(Of EvTrig_BASE) = Nothing
        aT = Me.GetTrigGroup(TrigGroup)
        If aT Is Nothing Then Return 0
        If aT.Count < 0 Then Return 0
        Return aT.Count
    End Function
    ''' <summary>
    ''' Flattens all groups in key order, which is numeric group order, into a new array and skips
    ''' Nothing entries; an empty array is returned when there is nothing to return.
    ''' </summary>
    Public Function GetAll() As EvTrig_BASE()
        Dim oT As New List(Of EvTrig_BASE)
        Dim aT As List(Of EvTrig_BASE) = Nothing
        If TrigGroups Is Nothing Then Return oT.ToArray
        SyncLock TrigGroups.SyncRoot
            If TrigGroups.Count < 1 Then Return oT.ToArray
            For tg As Integer = 0 To TrigGroups.Count - 1
                aT = TrigGroups.GetByIndex(tg)
                If aT Is Nothing Then Continue For
                For Each T In aT
                    If T IsNot Nothing Then oT.Add(T)
                Next
            Next
        End SyncLock
        Return oT.ToArray
    End Function
    Public Function GetAllOf(ByVal TrigType As TRIGGER_TYPE) As List(Of EvTrig_BASE)
        Dim allT As EvTrig_BASE() = GetAll()
        Dim sameT As New List(Of EvTrig_BASE)
        For Each trig In allT
            If trig IsNot Nothing AndAlso trig.TriggerType = TrigType Then
                sameT.Add(trig)
            End If
        Next
        Return sameT
    End Function
    ''' <summary>
    ''' Returns the conditions of one group, meaning everything after index 0; a group with zero or
    ''' one trigger gives an empty array. Unlike GetAll, Nothing entries are copied as they are.
    ''' </summary>
    Public Function GetAllButMain(ByVal TriggerGroup As Short) As EvTrig_BASE()
        Dim oT As New List(Of EvTrig_BASE)
        Dim aT As List(Of EvTrig_BASE) = Nothing
        aT = Me.GetTrigGroup(TriggerGroup)
        If aT Is Nothing Then Return oT.ToArray
        If aT.Count = 1 Then Return oT.ToArray
        SyncLock aT
            For t As Integer = 1 To aT.Count - 1
                oT.Add(aT(t))
            Next
        End SyncLock
        Return oT.ToArray
    End Function
    ''' <summary>
    ''' Any failure, including an index out of range, gives Nothing instead of an exception.
    ''' </summary>
    Public Function GetOne(ByVal Index As Integer, ByVal TriggerGroup As Short) As EvTrig_BASE
        Try
            Dim aT As List(Of EvTrig_BASE) = Nothing
            aT = Me.GetTrigGroup(TriggerGroup)
            If aT Is Nothing Then Return Nothing
            Return aT.Item(Index)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Takes index 0 of each non-empty group, which is each group's main trigger in group order; on
    ''' an exception it returns Nothing rather than an empty array.
    ''' </summary>
    Public Function GetAllMains() As EvTrig_BASE()
        Try
            Dim oT As New List(Of EvTrig_BASE)
            Dim aT As List(Of EvTrig_BASE) = Nothing
            If TrigGroups Is Nothing Then Return oT.ToArray
            SyncLock TrigGroups.SyncRoot
                If TrigGroups.Count < 1 Then Return oT.ToArray
                For tg As Integer = 0 To TrigGroups.Count - 1
                    aT = TrigGroups.GetByIndex(tg)
                    If aT Is Nothing OrElse aT.Count < 1 Then Continue For
                    oT.Add(aT.Item(0))
                Next
            End SyncLock
            Return oT.ToArray
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Drops every group at once; unlike RemoveAt, it releases no plugin reference, raises no
    ''' change event and does not rebuild voice commands.
    ''' </summary>
    Public Sub ClearAll()
        SyncLock TrigGroups.SyncRoot
            TrigGroups.Clear()
        End SyncLock
    End Sub

End Class

#End Region


End Namespace
