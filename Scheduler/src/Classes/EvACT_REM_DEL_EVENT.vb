' Stores one event reference, evRef_Remove, naming the event whose delayed run this event action
' cancels, and renders and edits it on the events page. BuildUI and event_list both list all
' events sorted by group and name, with the stored event pre-selected. ProcessPostUI takes the
' posted EventChoice value and stores it only when EventManager still returns that event.
' ActionConfigured and FormatUI look the reference up again each time, so an event deleted later
' shows as not configured. ActionConfigured also keeps the ACTION_CONFIGURED bit in Misc matched
' to its answer.
Option Strict On
Option Explicit On
Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace Classes
<Serializable()>
Public Class EvACT_REM_DEL_EVENT
    Implements EvAct_BASE

    Private mvarevref As Integer 'local copy
    Private mvaraction_order As Integer
    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Bit set of evActMISC flags behind MiscCheck, Misc_Set, Misc_Clear and Misc.
    ''' </summary>
    Private mvar_aMisc As UInt32 ' used as miscellaneous storage as needed
    ''' <summary>
    ''' OptionalField lets binary data written without this field still load. The field then stays
    ''' 0, which every method here treats as no event chosen.
    ''' </summary>
    <Runtime.Serialization.OptionalField(VersionAdded:=2)> Public evRef_Remove As Integer

    Private mvarActionAdvanced As Boolean
    <JsonIgnore()>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            ' A Nothing backing field becomes an empty string on read.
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
    Private mvarMessage As String = ""
    Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            Return "Cancel a Delayed Event"
        End Get
    End Property
    ''' <summary>
    ''' Check for 1 or more options in Misc var
    ''' </summary>
    ''' <param name="CheckMisc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' Any shared bit is enough. A Misc of 5 with a mask of 4 returns True.
        If (mvar_aMisc And CType(CheckMisc, Integer)) <> 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Set one or more options in misc var
    ''' </summary>
    ''' <param name="Misc"></param>
    ''' <remarks></remarks>
    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' The Long result of UInt32 Or Integer is converted back to UInt32 under Option Strict.
        mvar_aMisc = CType(mvar_aMisc Or CType(Misc, Integer), UInt32)
    End Sub

    ''' <summary>
    ''' Clear one or mor options in misc var
    ''' </summary>
    ''' <param name="Misc"></param>
    ''' <remarks></remarks>
    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' Not yields a negative mask. After widening, the And keeps only existing bits, so the
        ' value fits back. Example: Misc 5 and mask 4 give 1.
        mvar_aMisc = CType(mvar_aMisc And Not CType(Misc, Integer), UInt32)
    End Sub

    ''' <summary>
    ''' Misc variable to use as storage
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Misc As UInt32 Implements EvAct_BASE.Misc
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
    ''' Action Order in a group of events
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.DefaultValue(0)>
    <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order As Integer Implements EvAct_BASE.Action_Order
        Get
            ' With IgnoreAndPopulate, Newtonsoft.Json omits an order of 0 when writing and
            ' supplies 0 when the property is missing.
            Return mvaraction_order
        End Get
        Set(ByVal Value As Integer)
            mvaraction_order = Value
        End Set
    End Property
    Public ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            ' Fixed tag identifying the cancel-delayed-event action type.
            Return ACTION_TYPE.ACTION_REMOVE_DELAYED_EV
        End Get
    End Property

    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            ' Always reported as advanced, and an assigned value is not kept.
            Return True
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property
    Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            Dim ret As Boolean
            ret = False
            ' References below 1, including the 0 left by older data, are never looked up.
            If evRef_Remove < 1 Then
                ret = False
            Else
                Dim EV As EventClass
                EV = Nothing
                Try
                    ' Any exception from GetEvent counts the same as a missing event.
                    EV = EventManager.GetEvent(evRef_Remove)
                Catch ex As Exception
                    EV = Nothing
                End Try
                If Not EV Is Nothing Then
                    ret = True
                Else
                    ret = False
                End If
            End If
            ' Side effect: reading the property sets or clears ACTION_CONFIGURED in Misc to match
            ' the answer.
            If ret = True Then
                Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If

            Return ret
        End Get
    End Property
    ''' <summary>
    ''' Creates a list of events
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property event_list() As List(Of DVSPair)

        Get
            ' Builds the same choices as BuildUI as DVSPair items. A blank "-1" entry comes first
            ' and is always marked selected, then every event sorted by group and name, with the
            ' one matching evRef_Remove marked selected. The setter ignores its value.
            Dim List As New List(Of DVSPair)
            Try
                Dim sorted As New SortedList
                Dim s As String = ""
                Dim List2 As List(Of EventClass) = Nothing
                List2 = EventManager.GetEvents("All Groups", "All Types")
                If (List2 IsNot Nothing) AndAlso (List2.Count > 0) Then
                    List.Add(New DVSPair(" ", CType(-1, String), True))
                    Dim EV As EventClass
                    For Each EV In List2
                        If Not EV Is Nothing Then
                            s = ""
                            If Not EV.EvGroup Is Nothing Then
                                ' Empty group names, and missing event names below, are written
                                ' back onto the event objects themselves.
                                If EV.EvGroup.Group Is Nothing Then EV.EvGroup.Group = ""
                                If String.IsNullOrEmpty(EV.EvGroup.Group.Trim) Then
                                    s = "(No Group Name) "
                                Else
                                    s = EV.EvGroup.Group & " "
                                End If
                            Else
                                s = "(No Group Name) "
                            End If
                            ' The name written here includes the reference, so the second loop's
                            ' "Unnamed Event" fallback only applies to events this loop did not
                            ' name.
                            If EV.Name Is Nothing Then EV.Name = "Unnamed Event " & EV.evRef.ToString
                            s &= EV.Name
                            ' Repeated display texts get "__" and the reference appended until
                            ' unique. Two events named Lights in group Home with references 12 and
                            ' 15 give the keys "Home Lights" and "Home Lights__15".
                            If sorted.ContainsKey(s) = True Then
                                Do
                                    s &= "__" & EV.evRef.ToString
                                Loop While (sorted.ContainsKey(s) = True)
                            End If
                            Try
                                ' The Catch swallows Add's exception on a repeated key, and the
                                ' event already added stays.
                                sorted.Add(s, EV)
                            Catch ex As Exception
                                'already exists
                            End Try
                        End If
                    Next EV
                    For I = 0 To sorted.Count - 1
                        ' The display text is rebuilt from group and name, so the "__" suffix used
                        ' for sorting is never shown.
                        EV = CType(sorted.GetByIndex(I), EventClass)
                        If Not EV Is Nothing Then
                            s = ""
                            If Not EV.EvGroup Is Nothing Then
                                If EV.EvGroup.Group Is Nothing Then EV.EvGroup.Group = ""
                                If String.IsNullOrEmpty(EV.EvGroup.Group.Trim) Then
                                    s = "(No Group Name) "
                                Else
                                    s = EV.EvGroup.Group & " "
                                End If
                            Else
                                s = "(No Group Name) "
                            End If
                            If EV.Name Is Nothing Then EV.Name = "Unnamed Event"
                            s &= EV.Name
                            List.Add(New DVSPair(s, EV.evRef.ToString, CType(IIf(EV.evRef = evRef_Remove, True, False), Boolean)))
                        End If
                    Next
                End If
            Catch ex As Exception
                ' Errors are logged, and the list is returned as built so far, possibly empty.
                WriteMon("Error", "Exception in Remove Delayed EVENT Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
            Return List
        End Get
        Set(ByVal value As List(Of DVSPair))
        End Set
    End Property
    ''' <summary>
    ''' Javascript to render the action block
    ''' </summary>
    ''' <param name="sUnique"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        ' Renders the same sorted event listing as event_list as a drop list named "EventChoice"
        ' plus sUnique, the name ProcessPostUI looks for.
        Dim stb As New System.Text.StringBuilder
        Try
            Dim sorted As New SortedList
            Dim s As String = ""
            Dim List As List(Of EventClass) = Nothing
            List = EventManager.GetEvents("All Groups", "All Types")
            If (List IsNot Nothing) AndAlso (List.Count > 0) Then
                Dim DL2 As clsJQuery.jqDropList
                DL2 = New clsJQuery.jqDropList("EventChoice" & sUnique, "Events", True)
                ' The blank entry is passed as selected even when a stored event is also marked
                ' selected below.
                DL2.AddItem(" ", "-1", True)
                Dim EV As EventClass
                For Each EV In List
                    If Not EV Is Nothing Then
                        s = ""
                        If Not EV.EvGroup Is Nothing Then
                            If EV.EvGroup.Group Is Nothing Then EV.EvGroup.Group = ""
                            If String.IsNullOrEmpty(EV.EvGroup.Group.Trim) Then
                                s = "(No Group Name) "
                            Else
                                s = EV.EvGroup.Group & " "
                            End If
                        Else
                            s = "(No Group Name) "
                        End If
                        If EV.Name Is Nothing Then EV.Name = "Unnamed Event " & EV.evRef.ToString
                        s &= EV.Name
                        If sorted.ContainsKey(s) = True Then
                            Do
                                s &= "__" & EV.evRef.ToString
                            Loop While (sorted.ContainsKey(s) = True)
                        End If
                        Try
                            sorted.Add(s, EV)
                        Catch ex As Exception
                            'already exists
                        End Try
                    End If
                Next EV
                For I = 0 To sorted.Count - 1
                    EV = CType(sorted.GetByIndex(I), EventClass)
                    If Not EV Is Nothing Then
                        s = ""
                        If Not EV.EvGroup Is Nothing Then
                            If EV.EvGroup.Group Is Nothing Then EV.EvGroup.Group = ""
                            If String.IsNullOrEmpty(EV.EvGroup.Group.Trim) Then
                                s = "(No Group Name) "
                            Else
                                s = EV.EvGroup.Group & " "
                            End If
                        Else
                            s = "(No Group Name) "
                        End If
                        If EV.Name Is Nothing Then EV.Name = "Unnamed Event"
                        s &= EV.Name
                        DL2.AddItem(s, EV.evRef.ToString, CType(IIf(EV.evRef = evRef_Remove, True, False), Boolean))
                    End If
                Next
                stb.Append("Select Event: " & DL2.Build())
            Else
                ' Shown when GetEvents returns Nothing or an empty list.
                stb.Append(HTML_Font("", "", "event_Txt_Error") & "(There are no events configured in the system.)</font>")
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Remove Delayed EVENT Action/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Remove Delayed EVENT Action/Build UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Returns "" for empty Data or a clean pass, otherwise the exception text. Only the
    ''' EventChoice control decoded to this ActionID is read.
    ''' </summary>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        If Not StringIsNullOrEmpty(Data) Then
            Dim stb As New System.Text.StringBuilder
            Try
                Dim parts As System.Collections.Specialized.NameValueCollection
                ' ParseQueryString URL-decodes the form body into key/value pairs.
                parts = Web.HttpUtility.ParseQueryString(Data)
                Dim s As String
                Dim value As String
                If (parts IsNot Nothing) AndAlso (parts.Count > 0) Then
                    For i = 0 To parts.Count - 1
                        s = parts.GetKey(i)

                        '_____ NOTE: Use of the format "[name]_" at the beginning of the key  ________________
                        value = parts(s).Trim
                        If Not StringIsNullOrEmpty(s) Then
                            If s.Trim <> "id" Then
                                Dim ctlInfo As eventsPageBuilder.EventWebControlInfo
                                ctlInfo = eventsPageBuilder.Util_Get_Control_Info(s.Trim)

                                If ctlInfo.Decoded Then
                                    If ctlInfo.TriggerORActionID = ActionID Then
                                        Dim EV As EventClass
                                        Select Case ctlInfo.Name_or_ID
                                            Case Is = "EventChoice"
                                                Dim chosenRef As Integer = -1
                                                Try
                                                    ' Val gives 0 for text and -1 for the blank entry.
                                                    ' Neither passes the next check, so the stored
                                                    ' choice stays as it was.
                                                    chosenRef = CInt(Val(value.Trim))
                                                Catch ex As Exception
                                                    chosenRef = -1
                                                End Try
                                                If (chosenRef > 0) Then
                                                    EV = Nothing
                                                    Try
                                                        EV = EventManager.GetEvent(chosenRef)
                                                    Catch ex As Exception
                                                        EV = Nothing
                                                    End Try
                                                    ' Only a reference that EventManager still returns
                                                    ' is stored.
                                                    If (EV IsNot Nothing) Then
                                                        Me.evRef_Remove = chosenRef
                                                    End If
                                                End If
                                        End Select
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in Remove Delayed EVENT Action/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
                stb.Append("Exception in Remove Delayed EVENT Action/Process Post UI: " & ex.Message)
            End Try
            Return stb.ToString
        Else
            Return ""
        End If
    End Function
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function
    ''' <summary>
    ''' Javascript to show the selected action
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        ' Produces one of three texts: no reference chosen, the chosen event's name, or an error
        ' when the stored event can no longer be found.
        Dim stb As New System.Text.StringBuilder
        Try
            Dim Ev As EventClass = Nothing
            If (Me.evRef_Remove < 1) Then
                stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No Event Has Been Selected)</font>")
            Else
                Ev = Nothing
                Try
                    ' The event is looked up fresh on every render, so renames and deletions show
                    ' at once.
                    Ev = EventManager.GetEvent(Me.evRef_Remove)
                Catch ex As Exception
                    Ev = Nothing
                End Try
                If (Ev IsNot Nothing) Then
                    stb.Append("Remove Delayed Execution of Event " & HTML_Font("", "", "event_Txt_Selection") & EventName(Ev) & "</font>")
                Else
                    stb.Append(HTML_Font("", "", "event_Txt_Error") & "(No Event Has Been Selected or the Selected Event Is No Longer in the System)</font>")
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception in Remove Delayed EVENT Action/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in Remove Delayed EVENT Action/Format UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function


End Class
End Namespace
