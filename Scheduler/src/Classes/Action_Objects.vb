' Defines two scheduler action types that plug into the event engine through the EvAct_BASE
' interface: one with no settings that only shows fixed text, and one that cancels another running
' event. Each keeps a Misc bit field, the reference of the event that owns it, and an ordering
' value. Each also reports whether it is configured, and setting or clearing the ACTION_CONFIGURED
' bit is a side effect of reading ActionConfigured. For the cancel action, BuildUI renders an
' event drop list, ProcessPostUI reads the posted choice back into Cancel_evRef and
' Cancel_ANY_Event, FormatUI summarizes that choice, and Handle acts on it by aborting matching
' threads in gEventThreads. Exceptions in these paths are caught and mostly logged through
' WriteMon rather than rethrown.
Option Explicit On
Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports System.Web

Imports HomeSeerAPI

Imports Newtonsoft.Json

Namespace Classes


#Region "Specific Action Classes"

#Region "Event Misc - Run Actions of this Event"

    ''' <summary>
    ''' An action with no data of its own. It is always configured and always in advanced mode, its
    ''' edit UI is empty, and its summary is a constant sentence.
    ''' </summary>
    <Serializable()>
    Public Class EvACT_GLOBAL_ACTIONS
        Implements EvAct_BASE

        'Global Action
        '===========================================================================================
        'Get the name of the action type
        Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
            Get
                ActionName = "Run The Event Group Actions"
            End Get
        End Property

        ''' <summary>
        ''' True when at least one bit of CheckMisc is set. For example, with stored bits 0101 and
        ''' CheckMisc 0100, the AND is 0100, which is nonzero, so the result is True. A mask of
        ''' several flags returns True if any one of them is set.
        ''' </summary>
        Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            If ((mvar_aMisc And CheckMisc) <> 0) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' ORs the flag in, so setting a flag that is already present changes nothing.
        ''' </summary>
        Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            mvar_aMisc = mvar_aMisc Or Misc
        End Sub

        ''' <summary>
        ''' ANDs with the complement of the flag, which clears only those bits and leaves the other
        ''' Misc flags as they were.
        ''' </summary>
        Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            mvar_aMisc = mvar_aMisc And (Not Misc)
        End Sub

        ' increased for more Misc flags 10/7/2010
        Private mvar_aMisc As UInteger 'Miscellaneous bits used by the schedule

        ''' <summary>
        ''' Unlike Misc_Set and Misc_Clear, the setter replaces every flag at once, for example when
        ''' restoring saved data.
        ''' </summary>
        Public Property Misc() As UInteger Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set
                mvar_aMisc = Value
            End Set
        End Property

        Private mvarActionAdvanced As Boolean
        Private mvarMessage As String
        ''' <summary>
        ''' Excluded from JSON. Both the getter and the setter turn Nothing into an empty string, so
        ''' callers never get a null message.
        ''' </summary>
        <JsonIgnore()>
        Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set
                If Value Is Nothing Then
                    mvarMessage = ""
                Else
                    mvarMessage = Value
                End If
            End Set
        End Property

        Public Sub New()
            mvarMessage = ""
        End Sub

        Private mvarevref As Integer
        Public Property evRef() As Integer Implements EvAct_BASE.evRef
            Get
                evRef = mvarevref
            End Get
            Set
                mvarevref = Value
            End Set
        End Property

        Private mvaraction_order As Integer
        ''' <summary>
        ''' Json.NET leaves this out when it is 0 on write and fills in 0 when it is absent on read,
        ''' so saved data without an order loads as order 0.
        ''' </summary>
        <DefaultValue(0), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
            Get
                Action_Order = mvaraction_order
            End Get
            Set
                mvaraction_order = Value
            End Set
        End Property

        Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_GLOBAL_ACTIONS
            End Get
        End Property

        ''' <summary>
        ''' Reading this property has a side effect: it sets the ACTION_CONFIGURED bit in Misc on
        ''' every read. Code that later checks that flag relies on this getter having been read
        ''' first.
        ''' </summary>
        Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                ' always configured
                Misc_Set(evActMISC.ACTION_CONFIGURED)
                ActionConfigured = True
            End Get
        End Property

        ''' <summary>
        ''' The getter is fixed at True, and assigned values are discarded.
        ''' </summary>
        Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                Return True
            End Get
            Set
                ' Does nothing, always Advanced Mode
            End Set
        End Property

        ' There are no properties or data for this action type
        '===========================================
        'This builds the UI
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
            ' This action has no editable fields, so the returned markup is an empty string.
            Dim stb As New StringBuilder()

            Return stb.ToString
        End Function
        '==========================================================================
        'Process the returned data
        Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
            ' no Data needs to be processed for this action type
            Return ""
        End Function
        '===========================================================================
        'This formats the UI
        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            Return Me.FormatUI()
        End Function

        ''' <summary>
        ''' The text is constant, so the Catch exists only to keep any failure in the same logged
        ''' form the other actions use.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
            Dim stb As New StringBuilder
            Dim ex As Exception
            'Format the UI to be displayed on the event trigger vreiw page
            Try

                ' the Action Format is contants only, so just return the constant text
                stb.Append("Run the Event Group Actions")

            Catch ex
                WriteMon("Error", "Exception in (Action Name)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in (Action Name)/Format UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

    End Class

#End Region

#Region "Cancel Event Action"

    ''' <summary>
    ''' An action that stops a chosen running event, or every running event. The target is held in
    ''' Cancel_evRef and Cancel_ANY_Event; ProcessPostUI sets them and Handle reads them.
    ''' </summary>
    <Serializable()>
    Public Class EvACT_CANCEL_EVENT
        Implements EvAct_BASE
        '===========================================================================================
        'Cancel Event Action
        '===========================================================================================
        'Get the name of the action type
        Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
            Get
                ActionName = "Cancel Another Running Event"
            End Get
        End Property

        ''' <summary>
        ''' Same any-bit test as the other action: True if any bit of CheckMisc is present in Misc.
        ''' </summary>
        Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
            If ((mvar_aMisc And CheckMisc) <> 0) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
            mvar_aMisc = mvar_aMisc Or Misc
        End Sub

        Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
            mvar_aMisc = mvar_aMisc And (Not Misc)
        End Sub

        ' increased for more Misc flags 10/7/2010
        Private mvar_aMisc As UInteger 'Miscellaneous bits used by the schedule

        Public Property Misc() As UInteger Implements EvAct_BASE.Misc
            Get
                Return mvar_aMisc
            End Get
            Set
                mvar_aMisc = Value
            End Set
        End Property

        Private mvarActionAdvanced As Boolean
        Private mvarMessage As String
        <JsonIgnore()>
        Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
            Get
                If mvarMessage Is Nothing Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set
                If Value Is Nothing Then
                    mvarMessage = ""
                Else
                    mvarMessage = Value
                End If
            End Set
        End Property

        Public Sub New()
            mvarMessage = ""
        End Sub

        Private mvarevref As Integer
        Public Property evRef() As Integer Implements EvAct_BASE.evRef
            Get
                evRef = mvarevref
            End Get
            Set
                mvarevref = Value
            End Set
        End Property

        Private mvaraction_order As Integer
        <DefaultValue(0), JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
            Get
                Action_Order = mvaraction_order
            End Get
            Set
                mvaraction_order = Value
            End Set
        End Property

        Private mvarTriggerGroupID As Short

        Public ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
            Get
                Return ACTION_TYPE.ACTION_CANCEL_EVENT
            End Get
        End Property

        Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
            Get
                Return True
            End Get
            Set
                ' Does nothing, always Advanced Mode
            End Set
        End Property

        ''' <summary>
        ''' Configured when "any event" is chosen, or when Cancel_evRef is positive and EventManager
        ''' can still find that event. A lookup that throws is treated as not found. For example, if
        ''' evRef 15 was deleted, the result is False and the ACTION_CONFIGURED bit is cleared. The
        ''' Misc bit is updated to match the result on every read.
        ''' </summary>
        Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
            Get
                Dim ret As Boolean = False

                If Cancel_ANY_Event = True Then
                    ret = True
                ElseIf Cancel_evRef > 0 Then
                    Dim dev As EventClass
                    dev = Nothing
                    Try
                        dev = EventManager.GetEvent(Cancel_evRef)
                    Catch
                        dev = Nothing
                    End Try
                    If dev Is Nothing Then
                        ret = False
                    Else
                        ret = True
                    End If
                Else
                    ret = False
                End If

                If ret Then
                    Misc_Set(evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(evActMISC.ACTION_CONFIGURED)
                End If
                Return ret
            End Get
        End Property

        ''' <summary>
        ''' Marked optional for binary serialization so that saved data lacking these fields still
        ''' deserializes. The missing fields are then left at 0 and False.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField(VersionAdded:=2)> _
        Public Cancel_evRef As Integer

        <System.Runtime.Serialization.OptionalField(VersionAdded:=2)> _
        Public Cancel_ANY_Event As Boolean = False

        ''' <summary>
        ''' Excluded from JSON. Builds the same choices as BuildUI, but as DVSPair entries instead
        ''' of HTML. Assigned values are ignored.
        ''' </summary>
        <JsonIgnore()>
        Public Property EventList() As List(Of DVSPair)
            Get
                Dim stb As New StringBuilder
                Dim TE As EventClass = Nothing

                Dim EvList As List(Of EventClass)
                Dim sortedEvList As New SortedList
                Dim name As String
                Dim vClickEvent As Boolean = False
                Dim eventPair As List(Of DVSPair) = New List(Of DVSPair)
                Try

                    EvList = EventManager.GetEvents("All Groups", "All Types")
                    ' add each event to the sorted Event list, with the event name as the key
                    If EvList IsNot Nothing AndAlso EvList.Count > 0 Then
                        For Each TE In EvList
                            If TE IsNot Nothing Then
                                name = EventName(TE)
                                ' Records whether the currently stored target still exists. If it
                                ' does not, a blank entry is added first and marked selected.
                                If TE.evRef = Me.Cancel_evRef Then ' to select a Device that is no longer there
                                    vClickEvent = True
                                End If
                                ' The sort key must be unique, so a duplicate name gets "__" plus
                                ' its evRef appended. For example, a second "Lights" event with
                                ' ref 30 is keyed "Lights__30". The loop repeats until the key is
                                ' unused. The displayed text below still comes from EventName, so
                                ' the suffix never appears in the list.
                                If sortedEvList.ContainsKey(name) Then
                                    Do
                                        name = name & "__" & TE.evRef.ToString
                                    Loop While sortedEvList.ContainsKey(name)
                                End If
                                Try
                                    sortedEvList.Add(name, TE)
                                Catch
                                End Try
                            End If
                        Next
                    End If

                    If sortedEvList IsNot Nothing AndAlso sortedEvList.Count > 0 Then
                        ' if the device to select if triggered on was not found in devlist, add it
                        If vClickEvent = False Then
                            ' -1 is the value for "nothing selected". ProcessPostUI stores it as
                            ' Cancel_evRef, which leaves the action unconfigured.
                            eventPair.Add(New DVSPair(" ", -1, True))
                        End If
                        ' -2 is the sentinel for "any running event". ProcessPostUI maps it back
                        ' to Cancel_ANY_Event.
                        If Cancel_ANY_Event Then
                            eventPair.Add(New DVSPair("- ANY Currently Running Event -", -2, True))
                        Else
                            eventPair.Add(New DVSPair("(Cancel ANY Currently Running Event)", -2, False))
                        End If

                        ' now create the device pulldown list
                        For index As Integer = 0 To sortedEvList.Count - 1
                            ' SortedList keeps its items ordered by key, so reading by index lists
                            ' the events alphabetically by name.
                            TE = CType(sortedEvList.GetByIndex(index), EventClass)
                            If TE IsNot Nothing Then
                                If TE.evRef = Me.Cancel_evRef Then
                                    eventPair.Add(New DVSPair(EventName(TE), TE.evRef.ToString, True))
                                Else
                                    eventPair.Add(New DVSPair(EventName(TE), TE.evRef.ToString, False))
                                End If
                            End If
                        Next
                    End If

                Catch ex As Exception
                    WriteMon("Error", "Exception in Cancel Event/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    stb.Append("Exception in Cancel Event/Build UI: " & ex.Message)
                End Try
                Return eventPair
            End Get

            Set

            End Set
        End Property

        '===========================================================================
        'This builds the UI - returns an HTML string
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
            Dim stb As New StringBuilder
            Dim TE As EventClass = Nothing

            Dim EvList As List(Of EventClass)
            Dim sortedEvList As New SortedList
            Dim name As String
            Dim vClickEvent As Boolean = False
            Try

                ' Event collection and de-duplication follow the same steps as EventList, so the
                ' two lists stay consistent.
                EvList = EventManager.GetEvents("All Groups", "All Types")
                ' add each event to the sorted Event list, with the event name as the key
                If EvList IsNot Nothing AndAlso EvList.Count > 0 Then
                    For Each TE In EvList
                        If TE IsNot Nothing Then
                            name = EventName(TE)
                            If TE.evRef = Me.Cancel_evRef Then ' to select a Device that is no longer there
                                vClickEvent = True
                            End If
                            If sortedEvList.ContainsKey(name) Then
                                Do
                                    name = name & "__" & TE.evRef.ToString
                                Loop While sortedEvList.ContainsKey(name)
                            End If
                            Try
                                sortedEvList.Add(name, TE)
                            Catch

                            End Try
                        End If
                    Next
                End If

                If sortedEvList IsNot Nothing AndAlso sortedEvList.Count > 0 Then
                    ' The control id is "EventSelect" plus sUnique. ProcessPostUI expects
                    ' "EventSelect" as the decoded name of that control.
                    Dim html_select As New clsJQuery.jqDropList("EventSelect" & sUnique, "Events", True)

                    ' if the device to select if triggered on was not found in devlist, add it
                    If vClickEvent = False Then
                        html_select.AddItem(" ", "-1", True)
                    End If
                    If Cancel_ANY_Event Then
                        html_select.AddItem("- ANY Currently Running Event -", "-2", True)
                    Else
                        html_select.AddItem("(Cancel ANY Currently Running Event)", "-2", False)
                    End If

                    ' now create the device pulldown list
                    For index As Integer = 0 To sortedEvList.Count - 1
                        TE = CType(sortedEvList.GetByIndex(index), EventClass)
                        If TE IsNot Nothing Then
                            If TE.evRef = Me.Cancel_evRef Then
                                html_select.AddItem(EventName(TE), TE.evRef.ToString, True)
                            Else
                                html_select.AddItem(EventName(TE), TE.evRef.ToString, False)
                            End If
                        End If
                    Next

                    ' The lead-in text depends on the state. With no valid target and no "any"
                    ' choice, it prompts the user to select. With "any" chosen, it reads "Cancel",
                    ' and with a valid target it reads "Cancel Event".
                    If vClickEvent = False And Not Cancel_ANY_Event Then
                        stb.Append("Select the Event to be Cancelled:" & html_select.Build)
                    ElseIf Cancel_ANY_Event Then
                        stb.Append("Cancel " & html_select.Build)
                    Else
                        stb.Append("Cancel Event " & html_select.Build)
                    End If

                Else
                    ' This path is taken when GetEvents returned nothing or every entry was
                    ' Nothing.
                    stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No Events Were Found to Display)</font>")
                End If

            Catch ex As Exception
                WriteMon("Error", "Exception in Cancel Event/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in Cancel Event/Build UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function
        '==========================================================================
        'Process the returned data
        Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
            ' An empty post leaves the current settings unchanged. The result string only ever
            ' contains exception text, so an empty return means no error.
            If (StringIsNullOrEmpty(Data)) Then Return ""
            Dim stb As New StringBuilder()

            Try
                ' Data is a URL-encoded form post, which is split into name/value pairs.
                Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(Data)
                If parts IsNot Nothing AndAlso parts.Count > 0 Then
                    Dim name As String
                    Dim value As String
                    Dim ctrlInfo As eventsPageBuilder.EventWebControlInfo
                    For c As Integer = 0 To parts.Count - 1
                        name = parts.GetKey(c)
                        value = parts(name).Trim
                        ' The "id" field is not an action control, so it is skipped.
                        If Not StringIsNullOrEmpty(name) AndAlso name.Trim <> "id" Then

                            ctrlInfo = eventsPageBuilder.Util_Get_Control_Info(name.Trim)
                            ' Names that cannot be decoded, and controls belonging to other
                            ' triggers or actions on the same page, are ignored. Only controls
                            ' whose decoded ID equals ActionID change this object.
                            If Not ctrlInfo.Decoded Then
                                ' do nothing
                            ElseIf ctrlInfo.TriggerORActionID = ActionID Then
                                Dim ID As String
                                ID = ctrlInfo.Name_or_ID
                                If ID = "EventSelect" Then
                                    Dim selectedEvent As Integer
                                    Try
                                        ' Val reads a leading number and returns 0 for non-numeric
                                        ' text. "27" becomes 27, "-2" becomes -2, and "abc"
                                        ' becomes 0. The Catch only covers values that
                                        ' Convert.ToInt32 cannot hold.
                                        selectedEvent = Convert.ToInt32(Val(value.Trim))
                                    Catch
                                        selectedEvent = -1
                                    End Try
                                    ' Choosing -2 sets both fields together. Any other value,
                                    ' including -1 or 0, turns "any" off, and ActionConfigured
                                    ' then judges the stored ref.
                                    If selectedEvent = -2 Then 'Cancel ANY Event
                                        Me.Cancel_ANY_Event = True
                                        Me.Cancel_evRef = -2
                                    Else
                                        Me.Cancel_ANY_Event = False
                                        Me.Cancel_evRef = selectedEvent
                                    End If
                                End If
                            End If
                        End If
                    Next

                End If

            Catch ex As Exception
                WriteMon("Error", "Exception in Cancel Event/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in Cancel Event/Process Post UI: " & ex.Message)
            End Try
            Return stb.ToString()
        End Function
        '===========================================================================
        'This formats the UI
        Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
            Return Me.FormatUI()
        End Function

        ''' <summary>
        ''' Produces the read-only summary shown on the event page. A target that no longer exists
        ''' is shown as not configured rather than by its old number.
        ''' </summary>
        Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
            Dim stb As New StringBuilder

            Try
                If Cancel_ANY_Event = True Then
                    stb.Append("Cancel ANY Event That Is Currently Executing")
                Else
                    Dim cancelevent As EventClass = Nothing
                    Try
                        cancelevent = EventManager.GetEvent(Cancel_evRef)
                    Catch
                        cancelevent = Nothing
                    End Try
                    If Not cancelevent Is Nothing Then
                        stb.Append("Cancel Event " & HTML_Font("", "", "event_Txt_Selection") & EventName(cancelevent) & "</font>" & " If It Is Executing")
                    Else
                        stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No Event Has Been Selected/Configured)</font>")
                    End If
                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in (Action Name)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in (Action Name)/Format UI: " & ex.Message)
            End Try
            Return stb.ToString
        End Function

        ''' <summary>
        ''' Returns True only if at least one thread was aborted. It returns False if the action is
        ''' not configured, the target event is gone, nothing matched, or an exception occurred.
        ''' </summary>
        Public Function Handle() As Boolean
            ' This will search the running event threads for the event to cancel
            ' (or any event) and abort each thread that is running it.

            Dim cnt As Integer      ' counter for looking through the event/threads
            Dim evThread As Thread
            Dim CalledEventName As String = ""
            Dim CalledEventTriggerType As String = ""
            Dim evtSTRT As Date
            Dim ThreadRunningThisEvent As Boolean

            ' Returns early with no logging when no positive ref is stored and "any" is off, which
            ' covers the -1 blank choice.
            If Cancel_evRef < 1 And Cancel_ANY_Event = False Then
                Return False
            End If


            Dim TE As EventClass = Nothing
            Dim CancelTE As EventClass = Nothing
            Try
                ' The owning event is looked up only to name it in log messages and to check its
                ' logging flag. It may be Nothing.
                TE = EventManager.GetEvent(evRef)
            Catch
                TE = Nothing
            End Try

            ' if the name of the event to cancel is not found, get it for the log
            CancelTE = Nothing
            ' A specific target must still exist. Its names are needed below to match thread
            ' names, so a missing target logs a warning and stops here.
            If Cancel_ANY_Event = False Then
                Try
                    CancelTE = EventManager.GetEvent(Cancel_evRef)
                Catch
                    CancelTE = Nothing
                End Try
                If CancelTE Is Nothing Then
                    WriteMon("Warning", "Event " & EventName(TE) & " could not cancel the event referenced by ID " & Me.Cancel_evRef.ToString & " because it is no longer in the system.", "", 0, "HomeSeer", 0, True)
                    Return False
                End If
            End If

            Try
                Dim blnCancelled As Boolean = False
                ' Find events registered as Wait Actions
                cnt = 0
                ' The lock is held for the whole scan, including each Abort and Join. This keeps
                ' gEventThreads from changing while it is read by index, and it means other users
                ' of the lock wait until the cancelled threads finish.
                SyncLock gEventThreadsLock
                    Do While cnt < gEventThreads.Count
                        evThread = CType(gEventThreads.GetByIndex(cnt), Thread)
                        ThreadRunningThisEvent = False
                        ' Find registered event name
                        ' Only read events currently running on a thread (IsAlive = True)
                        If evThread.IsAlive = True Then
                            ' GetThreadName splits the thread's Name into the trigger type, start
                            ' time and event name read below.
                            GetThreadName(evThread.Name, CalledEventTriggerType, evtSTRT, CalledEventName)
                            'If a thread is still running but has no eventname in it's registry entry, skip to the next
                            If StringIsNullOrEmpty(CalledEventName) And Cancel_ANY_Event = False Then
                                cnt = cnt + 1
                                Continue Do ' blank threadnames should not be here, just skip them
                            End If
                            If Cancel_ANY_Event Then
                                ThreadRunningThisEvent = True
                            ElseIf Not CancelTE Is Nothing Then
                                ' The comparison is case-insensitive and ignores surrounding
                                ' spaces. A thread matches if its recorded name equals either the
                                ' display name from EventName or the event's plain Name.
                                If (CalledEventName.Trim.ToUpper = EventName(CancelTE).Trim.ToUpper) _
                                    Or (CalledEventName.Trim.ToUpper = CancelTE.Name.Trim.ToUpper) Then
                                    ThreadRunningThisEvent = True
                                End If
                            End If
                            If ThreadRunningThisEvent = True Then
                                blnCancelled = True
                                ' Abort raises ThreadAbortException in the target thread. Join
                                ' then blocks until that thread has ended, so Handle returns only
                                ' after every matched thread is gone.
                                evThread.Abort()
                                evThread.Join()
                            End If
                        End If

                        cnt = cnt + 1
                    Loop
                End SyncLock
                If blnCancelled = False Then
                    ' Warnings are written only when the owning event is known and does not have
                    ' EVNO_LOG set. The message names the target by name, as "any", or by ref
                    ' number, depending on which is available.
                    If Not TE Is Nothing AndAlso TE.MiscCheck(evMISC.EVNO_LOG) = False Then
                        If Not CancelTE Is Nothing Then
                            WriteMon("Warning", "Event " & EventName(CancelTE) & " could not be cancelled, it was not found.", "", 0, "HomeSeer", 0, True)
                        ElseIf Cancel_ANY_Event Then
                            WriteMon("Warning", "No Events were cancelled, none were found.", "", 0, "HomeSeer", 0, True)
                        Else
                            WriteMon("Warning", "Event at Ref ID=" & Cancel_evRef.ToString() & " could not be cancelled, it was not found.", "", 0, "HomeSeer", 0, True)
                        End If
                        ' Only threads registered in gEventThreads can be found by this scan, and
                        ' the message tells the user this applies to events with WAIT actions.
                        WriteMon("Warning", "Only events with 'WAIT' actions can be cancelled.", "", 0, "HomeSeer", 0, True)
                    End If
                    Return False
                End If

                Return True

            Catch ex As Exception
                ' Without the owning event there is no name to log, so the failure is returned
                ' silently. Otherwise the error is logged with a description of the target chosen
                ' the same way as the warnings above.
                If TE Is Nothing Then
                    Return False
                Else
                    If Not CancelTE Is Nothing Then
                        WriteMon("Error", "Event " & EventName(TE) & " action 'cancel event' (" & EventName(CancelTE) & ") failed: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    ElseIf Cancel_ANY_Event Then
                        WriteMon("Error", "Event " & EventName(TE) & " action 'cancel event' (Any Event) failed: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    Else
                        WriteMon("Error", "Event " & EventName(TE) & " action 'cancel event' (evRef=" & Cancel_evRef.ToString & ") failed: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    End If
                    Return False
                End If
            End Try

        End Function

    End Class

#End Region

#End Region

End Namespace
