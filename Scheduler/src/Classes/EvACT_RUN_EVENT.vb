' An action that names another event to run, with an optional delay and an option to run it only
' if that event's conditions are true. BuildUI renders the editing controls, and EventList builds
' the same choice list as data pairs. ProcessPostUI reads the posted form back into run_event_ref,
' Delay_Time and Check_Conditions, and FormatUI turns those fields into a one-line summary. Flags
' live in a single bitmask, and reading ActionConfigured rewrites the ACTION_CONFIGURED bit in it,
' so that property has a side effect.
Imports System.Text
Imports System.Runtime.Serialization
Imports Scheduler.Classes
Namespace Classes

''' <summary>
''' Serializable, and run_event_ref is marked OptionalField, so data saved without that field still
''' loads and leaves it at 0, which ActionConfigured treats as not configured.
''' </summary>
<Serializable()> Public Class EvACT_RUN_EVENT
    Implements EvAct_BASE

    Private mvarevref As Integer
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Bitmask of evActMISC flags; Misc_Set and Misc_Clear change single bits, while the Misc
    ''' property replaces the whole mask.
    ''' </summary>
    Private mvar_aMisc As UInt32
    Private mvarActionAdvanced As Boolean

    ''' <summary>
    ''' Set by ProcessPostUI only to a reference that resolved to an existing event; 0 or below
    ''' means nothing chosen.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> Public run_event_ref As Integer  'event that will be run
    ''' <summary>
    ''' Any positive total seconds adds the "After waiting" text to FormatUI's summary.
    ''' </summary>
    Public Delay_Time As TimeSpan 'Time To delay before running event
    Public Check_Conditions As Boolean = False    'Check Conditions of called event?
    Public RunInSequence As Boolean = False
    Private mvarMessage As String = ""

    <Newtonsoft.Json.JsonIgnore()>
    Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
        Get
            ' Normalizes a null field on read, so callers never receive Nothing even if the field
            ' was left unset.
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

    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            Return "Run Another Event"
        End Get
    End Property

    Public Function MiscCheck(CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' True if any bit of CheckMisc is set, not all of them; a mask of two flags with only one
        ' set still returns True.
        If (mvar_aMisc And CheckMisc) <> 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overloads Sub Misc_Set(Misc As evActMISC) Implements EvAct_BASE.Misc_Set

        ' OR adds the bits and leaves the others as they are; setting a bit twice changes nothing.
        mvar_aMisc = mvar_aMisc Or Misc

    End Sub

    Public Overloads Sub Misc_Clear(Misc As evActMISC) Implements EvAct_BASE.Misc_Clear

        ' And Not clears only the given bits.
        mvar_aMisc = mvar_aMisc And Not (Misc)

    End Sub

    Public Overloads Property Misc() As UInt32 Implements EvAct_BASE.Misc
        Get
            Return mvar_aMisc
        End Get
        Set(ByVal Value As UInt32)
            ' Overwrites every flag, including ACTION_CONFIGURED, until ActionConfigured is read
            ' again.
            mvar_aMisc = Value
        End Set
    End Property



    ''' <summary>
    ''' EventList and BuildUI look this reference up and leave that event's name out of the choices.
    ''' </summary>
    Public Overloads Property evRef() As Integer Implements EvAct_BASE.evRef
        Get
            Return mvarevref
        End Get
        Set(ByVal Value As Integer)
            mvarevref = Value
        End Set
    End Property

    ''' <summary>
    ''' With DefaultValue 0 and IgnoreAndPopulate, JSON omits an order of 0 when writing and fills
    ''' in 0 when the property is missing on read.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0),
    Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Overloads Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
        Get
            Return mvaraction_order
        End Get
        Set(ByVal Value As Integer)
            mvaraction_order = Value
        End Set
    End Property

    Public Overloads ReadOnly Property Action_Type() As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Return ACTION_TYPE.ACTION_RUN_EVENT
        End Get
    End Property

    ''' <summary>
    ''' The getter returns True whatever is assigned, so BuildUI's advanced branch with the delay
    ''' picker and checkbox is the one it renders.
    ''' </summary>
    Public Overloads Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    Public Overloads ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            ' Configured only when run_event_ref is positive and the lookup returns an event
            ' without throwing; e.g. run_event_ref = 0 gives False and clears the bit.
            Dim AC As Boolean
            AC = False
            If run_event_ref > 0 Then
                Dim e As EventClass = Nothing
                ' A lookup that throws counts the same as a missing event.
                Try
                    e = EventManager.GetEvent(run_event_ref)
                Catch ex As Exception
                    e = Nothing
                End Try
                If e Is Nothing Then
                    AC = False
                Else
                    AC = True
                End If
            Else
                AC = False
            End If

            ' Each read stores the result in the Misc mask, so MiscCheck(ACTION_CONFIGURED)
            ' reflects the last time this property was read.
            If AC Then
                Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If
            Return AC
        End Get

    End Property

    ''' <summary>
    ''' Same filtering, ordering and selection as BuildUI's drop list, returned as DVSPair items;
    ''' the setter discards its value.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property EventList() As List(Of DVSPair)
        Get

            Dim pList As New List(Of DVSPair)

            Try
                Dim allEvents As Generic.List(Of EventClass)
                Dim ev As EventClass
                Dim evList As New SortedList
                Dim tstring As String = ""
                ' "All Groups" and "All Types" are passed as the filters for every call that
                ' builds a choice list.
                allEvents = EventManager.GetEvents("All Groups", "All Types")
                ev = EventManager.GetEvent(evRef)
                Dim thisEvent As String = ""
                Dim currentGroup As String
                If Not ev Is Nothing Then
                    thisEvent = ev.Name
                    If Not ev.EvGroup Is Nothing Then currentGroup = ev.EvGroup.Group
                End If
                ' With no events the result is an empty list, without even the leading blank
                ' entry.
                If Not allEvents Is Nothing AndAlso allEvents.Count > 0 Then
                    pList.Add(New DVSPair("", -1, True))
                    For Each ev In allEvents
                        If Not ev Is Nothing Then
                            ' The label is the group name plus a space, or "(No Group Name) " when
                            ' the group is missing or blank; null group names and event names are
                            ' written back into the event objects.
                            tstring = ""
                            If Not ev.EvGroup Is Nothing Then
                                If ev.EvGroup.Group Is Nothing Then ev.EvGroup.Group = ""
                                If String.IsNullOrEmpty(ev.EvGroup.Group.Trim) Then
                                    tstring = "(No Group Name) "
                                Else
                                    tstring = ev.EvGroup.Group & " "
                                End If
                            Else
                                tstring = "(No Group Name) "
                            End If
                            If ev.Name Is Nothing Then ev.Name = "Unnamed Event " & ev.evRef.ToString
                            tstring = tstring & ev.Name


                            ' Keys must be unique, so "__" plus the ref is appended until free;
                            ' e.g. two "Hall Lights On" events with refs 5 and 9 give keys "Hall
                            ' Lights On" and "Hall Lights On__9".
                            If evList.ContainsKey(tstring) Then
                                Do Until evList.ContainsKey(tstring) = False
                                    tstring = tstring & "__" & ev.evRef.ToString
                                Loop
                            End If


                            ' The check compares names case-insensitively, so every event named
                            ' like the one at evRef is dropped, including ones in other groups; it
                            ' runs after the key is made unique.
                            If ev.Name.ToLower = If(thisEvent, "").ToLower Then Continue For
                            Try
                                ' A failed insert is skipped so one bad entry does not stop the
                                ' list.
                                evList.Add(tstring, ev)
                            Catch ex As Exception

                            End Try
                        End If
                    Next

                    ' SortedList yields entries in key order, so choices appear grouped by group
                    ' name, then by event name; labels are rebuilt here without any "__ref"
                    ' suffix.
                    For i = 0 To evList.Count - 1
                        ev = evList.GetByIndex(i)
                        If Not ev Is Nothing Then
                            tstring = ""
                            If Not ev.EvGroup Is Nothing Then
                                If ev.EvGroup.Group Is Nothing Then ev.EvGroup.Group = ""
                                If String.IsNullOrEmpty(ev.EvGroup.Group.Trim) Then
                                    tstring = "(No Group Name) "
                                Else
                                    tstring = ev.EvGroup.Group & " "
                                End If
                            Else
                                tstring = "(No Group Name) "
                            End If
                            If ev.Name Is Nothing Then ev.Name = "Unnamed Event"
                            tstring = tstring & ev.Name
                            ' The value is the event ref as text, and the entry is marked selected
                            ' when it equals run_event_ref.
                            pList.Add(New DVSPair(tstring, ev.evRef.ToString, IIf(ev.evRef = run_event_ref, True, False)))
                        End If
                    Next

                End If
            Catch ex As Exception
                ' Errors are logged and the pairs built so far are still returned.
                WriteMon("Error", "Exception in Run Event Action/Event List: " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
            Return pList
        End Get
        Set(value As List(Of DVSPair))
        End Set
    End Property

    ''' <summary>
    ''' sUnique is appended to each control id; the base names EventChoice, DelayEvent and
    ''' CheckConditions must match the Case labels in ProcessPostUI.
    ''' </summary>
    Friend Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        Dim stb As New StringBuilder

        Try
            Dim eventList As Generic.List(Of EventClass)
            Dim ev As EventClass
            Dim evList As New SortedList
            Dim tstring As String = ""
            eventList = EventManager.GetEvents("All Groups", "All Types")
            ev = EventManager.GetEvent(evRef)
            Dim thisEvent As String = ""
            Dim currentGroup As String
            If Not ev Is Nothing Then
                thisEvent = ev.Name
                If Not ev.EvGroup Is Nothing Then currentGroup = ev.EvGroup.Group
            End If
            If Not eventList Is Nothing AndAlso eventList.Count > 0 Then
                Dim dl As clsJQuery.jqDropList = New clsJQuery.jqDropList("EventChoice" & sUnique, "Events", True)
                ' The blank item posts "-1", which ProcessPostUI ignores, so choosing it leaves
                ' the current selection in place.
                dl.AddItem(" ", "-1", True)
                For Each ev In eventList
                    If Not ev Is Nothing Then
                        tstring = ""
                        If Not ev.EvGroup Is Nothing Then
                            If ev.EvGroup.Group Is Nothing Then ev.EvGroup.Group = ""
                            If String.IsNullOrEmpty(ev.EvGroup.Group.Trim) Then
                                tstring = "(No Group Name) "
                            Else
                                tstring = ev.EvGroup.Group & " "
                            End If
                        Else
                            tstring = "(No Group Name) "
                        End If
                        If ev.Name Is Nothing Then ev.Name = "Unnamed Event " & ev.evRef.ToString
                        tstring = tstring & ev.Name


                        If evList.ContainsKey(tstring) Then
                            Do Until evList.ContainsKey(tstring) = False
                                tstring = tstring & "__" & ev.evRef.ToString
                            Loop
                        End If


                        If ev.Name.ToLower = If(thisEvent, "").ToLower Then Continue For
                        Try
                            evList.Add(tstring, ev)
                        Catch ex As Exception

                        End Try
                    End If
                Next

                For i = 0 To evList.Count - 1
                    ev = evList.GetByIndex(i)
                    If Not ev Is Nothing Then
                        tstring = ""
                        If Not ev.EvGroup Is Nothing Then
                            If ev.EvGroup.Group Is Nothing Then ev.EvGroup.Group = ""
                            If String.IsNullOrEmpty(ev.EvGroup.Group.Trim) Then
                                tstring = "(No Group Name) "
                            Else
                                tstring = ev.EvGroup.Group & " "
                            End If
                        Else
                            tstring = "(No Group Name) "
                        End If
                        If ev.Name Is Nothing Then ev.Name = "Unnamed Event"
                        tstring = tstring & ev.Name
                        dl.AddItem(tstring, ev.evRef.ToString, IIf(ev.evRef = run_event_ref, True, False))
                    End If
                Next
                stb.Append("Select Event: " & dl.Build)
            Else
                ' Shown instead of the drop list when there are no events; the delay and checkbox
                ' controls are still appended after it.
                stb.Append(HTML_Font("", "", "event_Txt_Error") & "(There are no events configured in the system.)</font>")
            End If

            ' These assignments go to a setter that stores nothing; the constant True from the
            ' getter decides the branch below.
            If Me.Delay_Time.TotalSeconds > 0 Then ActionAdvancedMode = True
            If Me.Check_Conditions = True Then ActionAdvancedMode = True
            If ActionAdvancedMode = True Then
                stb.Append("Delay:")
                ' The picker starts at the current Delay_Time, shows seconds and hides days; its
                ' posted text is read with TimeSpan.TryParse.
                Dim tsp As New clsJQuery.jqTimeSpanPicker("DelayEvent" & sUnique, "Delay Event Period", "Events", True)
                tsp.defaultTimeSpan = Delay_Time
                tsp.showDays = False
                tsp.showSeconds = True
                stb.Append(tsp.Build)

                stb.Append("<br>" & vbCrLf)
                ' Posts "checked" or "unchecked", the two values ProcessPostUI recognizes.
                Dim ccb As New clsJQuery.jqCheckBox("CheckConditions" & sUnique, "", "Events", True, True)
                ccb.checked = Me.Check_Conditions
                stb.Append(ccb.Build & " Run Only If Other Event Conditions are TRUE")
            Else
                stb.Append("<br>" & vbCrLf)
                stb.Append(eventsPageBuilder.AddAdvancedButton("AdvancedModeA_", ActionAdvancedMode, Me.evRef.ToString, True))
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in Run Event Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            ' The error text is also added to the returned HTML so it appears on the page.
            stb.Append("Exception in Run Event Action/Build UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Data is a URL-encoded query string from the events page; the result is empty on success or
    ''' holds the exception text.
    ''' </summary>
    Friend Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        Dim stb As New StringBuilder

        If StringIsNullOrEmpty(Data) = True Then Return ""

        Try
            Dim parts As Collections.Specialized.NameValueCollection
            parts = System.Web.HttpUtility.ParseQueryString(Data)

            Dim OrigData As String, NewData As String
            Dim ctrlInfo As eventsPageBuilder.EventWebControlInfo
            Dim thisEvent As EventClass
            Dim eventChoice As Integer = -1

            If Not parts Is Nothing Then
                If parts.Count > 0 Then
                    For i = 0 To parts.Count - 1

                        OrigData = parts.GetKey(i)
                        NewData = parts(OrigData).Trim
                        If StringIsNullOrEmpty(OrigData) = True Then Continue For
                        If OrigData.Trim = "id" Then Continue For 'this one is produced automatically when Form.submit() is called in our web interface

                        'Process Original Data to find out which control this is from 
                        ctrlInfo = eventsPageBuilder.Util_Get_Control_Info(OrigData.Trim)

                        ' One post can carry controls for several triggers and actions, so keys
                        ' that do not decode or carry a different ID are skipped.
                        If ctrlInfo.Decoded = False Then Continue For
                        If ctrlInfo.TriggerORActionID <> ActionID Then Continue For 'not for this particular trigger, so continue

                        Select Case ctrlInfo.Name_or_ID
                            Case "EventChoice"
                                thisEvent = Nothing
                                Try
                                    ' Val reads the leading number, so non-numeric text gives 0
                                    ' and a value too large for Int32 throws and becomes -1; both
                                    ' are then skipped.
                                    eventChoice = Convert.ToInt32(Val(NewData.Trim))
                                Catch ex As Exception
                                    eventChoice = -1
                                End Try
                                ' A blank or invalid choice keeps the previous run_event_ref.
                                If eventChoice <= 0 Then Continue For
                                thisEvent = Nothing
                                Try
                                    thisEvent = EventManager.GetEvent(eventChoice)
                                Catch ex As Exception
                                    thisEvent = Nothing
                                End Try

                                ' Only a reference that resolves to an existing event is stored.
                                If thisEvent Is Nothing Then Continue For
                                run_event_ref = eventChoice

                            Case "DelayEvent"
                                ' TryParse sets its output to zero on failure, so the old delay is
                                ' saved first and restored; e.g. "abc" keeps a delay of 00:05:00.
                                Dim tempval As TimeSpan = Me.Delay_Time
                                If TimeSpan.TryParse(NewData.Trim, Me.Delay_Time) = False Then
                                    Me.Delay_Time = tempval
                                End If

                            Case "CheckConditions"
                                ' Matching ignores case; any other value leaves Check_Conditions
                                ' unchanged.
                                If NewData.ToLower = "checked" Then
                                    Check_Conditions = True
                                ElseIf NewData.ToLower = "unchecked" Then
                                    Check_Conditions = False
                                End If

                        End Select

                    Next

                End If
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in Run Event Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Run Event Action/Process Post UI: " & ex.Message)
        End Try

        Return stb.ToString
    End Function

    ''' <summary>
    ''' Returns the same summary as FormatUI.
    ''' </summary>
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function

    ''' <summary>
    ''' Builds the summary, e.g. with Check_Conditions set and a 30-second delay: "If the Event
    ''' Conditions are True, Run Event &lt;name&gt; After waiting &lt;time&gt;".
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim stb As New StringBuilder
        Try
            Dim e As EventClass = Nothing
            Try
                ' The lookup happens only for a positive ref; otherwise, or if it throws, the
                ' error text below is shown.
                If run_event_ref > 0 Then e = EventManager.GetEvent(run_event_ref)
            Catch ex As Exception
                e = Nothing
            End Try
            If Not e Is Nothing Then
                If Check_Conditions = True Then
                    stb.Append("If the Event Conditions are True, Run Event ")
                Else
                    stb.Append("Run Event ")
                End If
                stb.Append(HTML_Font("", "", "event_Txt_Selection") & EventName(e) & "</font>")
                If Me.Delay_Time.TotalSeconds > 0 Then
                    stb.Append(" After waiting " & HTML_Font("", "", "event_Txt_Selection") & FormatTimeSpan(Me.Delay_Time, True, True, False) & "</font>")
                End If
                ' Adds " And Run Events in Order" only when RunInSequence is True; nothing else in
                ' this file assigns that field.
                If Me.RunInSequence Then stb.Append(" And Run Events in Order")

            Else
                stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No Event Has Been Selected or the Selected Event Is No Longer in the System)</font>")
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Run Event Action/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Run Event Action/Format UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function

End Class
End Namespace
