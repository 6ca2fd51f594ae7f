' Implements a scheduler event action that changes a named counter in one of six ways: increment
' or decrement by one, increment or decrement by a given amount, reset, or set to a value. BuildUI
' renders the counter picker, the action drop list and, for value-based actions, a value box. The
' page posts the values back to ProcessPostUI, which matches each control to this action by its
' decoded name and action ID. It then updates CounterName, CounterAction and CounterActionValue,
' and can register a new counter or rename the current one through EventManager. ActionConfigured
' validates that combination and mirrors the result into the misc flags, and FormatUI turns it
' into a readable summary.
Imports System.Text
Imports Scheduler.clsJQuery

Namespace Classes

<Serializable()> _
Public Class EvACT_COUNTER
    Implements EvAct_BASE

    Private mvarevref As Integer
    Private mvaraction_order As Integer

    Private mvarTriggerGroupID As Short

    ''' <summary>
    ''' Bit set of evActMISC flags, tested and changed with bitwise And/Or below; reading
    ''' ActionConfigured rewrites the ACTION_CONFIGURED bit in it.
    ''' </summary>
    Private mvar_aMisc As UInt32

    Private mvarMessage As String = ""
    Private mvarActionAdvanced As Boolean
    Private mvarCName As String = ""
    ''' <summary>
    ''' Starts at -1, which is not a defined member, so a new action reports itself unconfigured and
    ''' its action drop list shows a "(Select Action)" placeholder until a real choice is posted.
    ''' </summary>
    Public CounterAction As COUNTER_ACTION_TYPE = -1
    ''' <summary>
    ''' mvarValue only counts as supplied once mvarValueSet is True; a stored 0 with the flag False
    ''' is treated as missing by ActionConfigured and shown as a blank box by BuildUI.
    ''' </summary>
    Private mvarValue As Double
    Private mvarValueSet As Boolean = False

    <Serializable()> _
    Public Enum COUNTER_ACTION_TYPE
        ''' <summary>
        ''' Members start at 1, so the "0" value of the drop list placeholder fails Enum.IsDefined
        ''' in ProcessPostUI and leaves the current action unchanged.
        ''' </summary>
        Increment = 1
        Decrement = 2
        IncrementByValue = 3
        DecrementByValue = 4
        Reset = 5
        ResetToValue = 6
    End Enum

    ''' <summary>
    ''' Excluded from JSON output; the getter turns a Nothing field into "" so callers always
    ''' receive a string.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public Property UIMessage() As String Implements EvAct_BASE.UIMessage
        Get
            'bury in property
            If mvarMessage Is Nothing Then
                mvarMessage = ""
            End If
            UIMessage = mvarMessage
        End Get
        Set(ByVal Value As String)
            'bury in property
            If Value Is Nothing Then
                mvarMessage = ""
            Else
                mvarMessage = Value
            End If
        End Set
    End Property

    'Must have
    Public ReadOnly Property ActionName() As String Implements EvAct_BASE.ActionName
        Get
            Return "Control a Counter"
        End Get
    End Property

    'MISC
    Public Function MiscCheck(ByVal CheckMisc As Scheduler.Classes.evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' True when any bit of CheckMisc is also set in the stored flags, because a nonzero And
        ' result converts to True; for example, stored 5 (bits 1 and 4) checked against 4 gives 4,
        ' so True.
        If (CheckMisc And mvar_aMisc) Then MiscCheck = True Else MiscCheck = False
    End Function
    Public Sub Misc_Set(ByVal Misc As Scheduler.Classes.evActMISC) Implements EvAct_BASE.Misc_Set
        ' Or adds the given bits and leaves all others as they were.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub
    Public Sub Misc_Clear(ByVal Misc As Scheduler.Classes.evActMISC) Implements EvAct_BASE.Misc_Clear
        ' And Not clears only the given bits; for example, stored 5 cleared of 4 leaves 1.
        mvar_aMisc = mvar_aMisc And Not Misc
    End Sub
    ''' <summary>
    ''' Replaces the whole flag word at once, including the ACTION_CONFIGURED bit that
    ''' ActionConfigured maintains.
    ''' </summary>
    Public Property Misc() As UInt32 Implements EvAct_BASE.Misc
        Get
            Misc = mvar_aMisc
        End Get
        Set(ByVal Value As UInt32)
            mvar_aMisc = Value
        End Set
    End Property
    'OK
    Public Property evRef() As Integer Implements EvAct_BASE.evRef
        Get
            evRef = mvarevref
        End Get
        Set(ByVal Value As Integer)
            mvarevref = Value
        End Set
    End Property
    'OK
    <System.ComponentModel.DefaultValue(0)>
    <Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order() As Integer Implements EvAct_BASE.Action_Order
        Get
            Action_Order = mvaraction_order
        End Get
        Set(ByVal Value As Integer)
            mvaraction_order = Value
        End Set
    End Property
    'Must have
    Public ReadOnly Property Action_Type() As Scheduler.Classes.ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Action_Type = ACTION_TYPE.ACTION_COUNTER
        End Get
    End Property

    'OK - specific to this action
    Public Property ActionAdvancedMode() As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            ' Always reports advanced mode; a value assigned through the setter is not stored.
            ActionAdvancedMode = True
        End Get
        Set(ByVal Value As Boolean)

        End Set

    End Property
    'Must have
    Public ReadOnly Property ActionConfigured() As Boolean Implements EvAct_BASE.ActionConfigured
        Get
            ' Configured means a non-empty counter name, a defined action and, for the three
            ' value-based actions, a value set through CounterActionValue; Increment, Decrement
            ' and Reset need nothing more, so they pass through the Select untouched.
            Dim result As Boolean = True
            If String.IsNullOrEmpty(CounterName) Then
                result = False
            Else
                ' Catches the initial -1 and any integer that was stored without a matching
                ' member.
                If [Enum].IsDefined(GetType(COUNTER_ACTION_TYPE), CounterAction) = False Then
                    result = False
                Else
                    Select Case CounterAction
                        Case Is = COUNTER_ACTION_TYPE.Increment
                            'all set
                        Case Is = COUNTER_ACTION_TYPE.Decrement
                            'all set
                        Case Is = COUNTER_ACTION_TYPE.IncrementByValue
                            If mvarValueSet = True Then
                                'all set
                            Else
                                result = False
                            End If
                        Case Is = COUNTER_ACTION_TYPE.DecrementByValue
                            If mvarValueSet = True Then
                                'all set
                            Else
                                result = False
                            End If
                        Case Is = COUNTER_ACTION_TYPE.ResetToValue
                            If mvarValueSet = True Then
                                'all set
                            Else
                                result = False
                            End If
                    End Select
                End If
            End If

            ' Reading this property has a side effect: the ACTION_CONFIGURED misc bit is brought
            ' in line with the result, so Misc reflects the most recent read.
            If result = True Then
                Misc_Set(evActMISC.ACTION_CONFIGURED)
            Else
                Misc_Clear(evActMISC.ACTION_CONFIGURED)
            End If

            ActionConfigured = result
        End Get
    End Property

    ''' <summary>
    ''' The counter picker is always emitted, while the action list and value box appear only when
    ''' EventManager reports at least one counter. Control IDs are base names plus sUnique, and
    ''' ProcessPostUI recognizes the same base names (CounterNameSelect, CounterAction,
    ''' CounterValue) when the page posts back.
    ''' </summary>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvAct_BASE.BuildUI
        'this is called by "ActionBuildUI" which returns the results to
        'the web page.  Note that more than one device and/or control
        'can be returned to the web page, and all will be processed PRIOR
        'to returning to this function.  
        Dim stb As New StringBuilder
        Try
            stb.Append(BuildCounterNameSelect(sUnique) & vbCrLf)

            Dim cnts As clsCOUNTER() = EventManager.GetCounters()
            If Not cnts Is Nothing AndAlso cnts.Count > 0 Then
                stb.Append(BuildCounterActionSelect(sUnique) & vbCrLf)
                Select Case CounterAction
                    ' Only actions that take an amount get a value box; the others use a fixed
                    ' step or target.
                    Case Is = COUNTER_ACTION_TYPE.IncrementByValue, COUNTER_ACTION_TYPE.DecrementByValue, COUNTER_ACTION_TYPE.ResetToValue
                        ' Shows a blank box until a value has really been set, so an unset 0 is
                        ' not presented as the user's choice.
                        Dim n = IIf(mvarValueSet, CounterActionValue.ToString, "")
                        Dim dbox = New clsJQuery.jqTextBox("CounterValue" & sUnique, "text", n, "Events", 8, True)
                        dbox.dialogCaption = "Counter Value"
                        stb.Append(dbox.Build & vbCrLf)
                End Select
            End If

        Catch ex As Exception
            ' The error is written to the log and also returned as text, so it appears in the page
            ' in place of the controls.
            WriteMon("Error", "Exception in (Action Name)/Build UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in (Action Name)/Build UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Builds the action drop list. Item values are the enum's integers as strings, which
    ''' ProcessPostUI converts back with Convert.ToInt32. Auto postback makes a change submit at
    ''' once, so BuildUI can add or drop the value box for the new action.
    ''' </summary>
    Private Function BuildCounterActionSelect(sUnique As String) As String
        Dim tDrop As clsJQuery.jqDropList
        tDrop = New jqDropList("CounterAction" & sUnique, "Events", True)
        Dim bSelected As Boolean = False
        If [Enum].IsDefined(GetType(COUNTER_ACTION_TYPE), CounterAction) Then
            bSelected = True
        End If
        tDrop.autoPostBack = True
        ' The placeholder is offered only while no defined action is stored; its value "0" matches
        ' no member.
        If bSelected = False Then tDrop.AddItem("(Select Action)", "0", True)
        Dim fSelected As Boolean
        ' Enum.GetValues returns members in value order, so the list reads Increment (1) through
        ' ResetToValue (6).
        For Each act As COUNTER_ACTION_TYPE In [Enum].GetValues(GetType(COUNTER_ACTION_TYPE))

            If act = CounterAction Then
                fSelected = True
            Else
                fSelected = False
            End If
            Select Case act
                Case Is = COUNTER_ACTION_TYPE.Increment
                    tDrop.AddItem("Increment Counter", Convert.ToInt32(act).ToString, fSelected)
                Case Is = COUNTER_ACTION_TYPE.Decrement
                    tDrop.AddItem("Decrement Counter", Convert.ToInt32(act).ToString, fSelected)
                Case Is = COUNTER_ACTION_TYPE.IncrementByValue
                    tDrop.AddItem("Increment Counter by...", Convert.ToInt32(act).ToString, fSelected)
                Case Is = COUNTER_ACTION_TYPE.DecrementByValue
                    tDrop.AddItem("Decrement Counter by...", Convert.ToInt32(act).ToString, fSelected)
                Case Is = COUNTER_ACTION_TYPE.Reset
                    tDrop.AddItem("Reset Counter", Convert.ToInt32(act).ToString, fSelected)
                Case Is = COUNTER_ACTION_TYPE.ResetToValue
                    tDrop.AddItem("Set Counter to...", Convert.ToInt32(act).ToString, fSelected)
            End Select
        Next
        Return tDrop.Build
    End Function

    ''' <summary>
    ''' Data is a URL-encoded form body; empty input returns "" and changes nothing. The return
    ''' value gathers messages for the user, and an empty string means nothing went wrong. Keys are
    ''' applied in posted order, and a rename is applied only after every key has been seen.
    ''' </summary>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI
        If Global_Utils.StringIsNullOrEmpty(Data) Then Return ""

        Dim parts As Specialized.NameValueCollection
        Dim stb As New StringBuilder
        Dim sKey As String
        Dim sValue As String

        Dim webinfo As eventsPageBuilder.EventWebControlInfo
        Dim fValid As Boolean = True
        Dim sNewCounterRegister As String = ""
        Dim fRegisteredNew As Boolean = False
        Dim sCounterNameSelect As String = ""
        Dim sCounterNameSelectTOO As String = ""
        Dim fSetFromSelect As Boolean = False

        Try
            parts = System.Web.HttpUtility.ParseQueryString(Data)

            If Not parts Is Nothing AndAlso parts.Count > 0 Then
                Dim i As Integer
                For i = 0 To parts.Count - 1
                    sKey = parts.GetKey(i)
                    Dim vtemp = parts(sKey).Trim
                    If vtemp Is Nothing Then vtemp = ""
                    sValue = vtemp
                    If Not Global_Utils.StringIsNullOrEmpty(sKey) Then
                        ' The plain "id" field belongs to no control and is skipped before
                        ' decoding.
                        If sKey.Trim = "id" Then
                            Continue For
                        End If
                        webinfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                        If webinfo.Decoded Then
                            ' Only controls decoded as belonging to this ActionID are applied, so
                            ' other actions' controls posted on the same page are ignored.
                            If webinfo.TriggerORActionID = ActionID Then
                                Select Case webinfo.Name_or_ID
                                    ' Only raises a flag; it decides after the loop whether the
                                    ' second picker's choice wins.
                                    Case Is = "SaveCounters"
                                        fSetFromSelect = True
                                    Case Is = "CounterAction"
                                        If Global_Utils.StringIsNullOrEmpty(sValue.Trim) Then
                                            'do nothing
                                        Else
                                            ' Conversion example: "3" becomes IncrementByValue.
                                            ' The placeholder's "0" fails IsDefined and is
                                            ' ignored. "2.5" passes IsNumeric, but Convert.ToInt32
                                            ' of that string throws, so the action falls back to
                                            ' -1 and is rejected.
                                            If IsNumeric(sValue) = True Then
                                                Dim action As COUNTER_ACTION_TYPE = -1
                                                Try
                                                    action = Convert.ToInt32(sValue.Trim)
                                                Catch ex As Exception
                                                    action = -1
                                                End Try
                                                If [Enum].IsDefined(GetType(COUNTER_ACTION_TYPE), action) = True Then
                                                    CounterAction = action
                                                    Select Case CounterAction
                                                        Case COUNTER_ACTION_TYPE.Increment, COUNTER_ACTION_TYPE.Decrement, COUNTER_ACTION_TYPE.Reset
                                                            ' Clearing the flag means that switching to a fixed
                                                            ' action and back to a value-based one leaves the
                                                            ' action unconfigured until a new value is posted.
                                                            mvarValueSet = False 'not applicable
                                                        ' This assignment writes the field directly, so
                                                        ' it does not change mvarValueSet. ResetToValue is
                                                        ' left alone here,
                                                        ' so any earlier value and its sign are kept.
                                                        Case COUNTER_ACTION_TYPE.IncrementByValue, COUNTER_ACTION_TYPE.DecrementByValue
                                                            'check value provided in next case
                                                            mvarValue = Math.Abs(mvarValue)
                                                    End Select
                                                End If
                                            End If
                                        End If
                                    ' Val reads the leading numeric part, so "12abc" gives 12 and
                                    ' "abc" gives 0; either way the setter marks the value as
                                    ' supplied. Text containing "(" is skipped like a placeholder
                                    ' entry.
                                    Case Is = "CounterValue"
                                        If Global_Utils.StringIsNullOrEmpty(sValue.Trim) Then
                                            'do nothing
                                        Else
                                            If sValue.Contains("(") Then
                                                'ignore
                                            Else
                                                Try
                                                    CounterActionValue = Val(sValue.Trim)
                                                    ' For the by-value actions the sign is dropped, so
                                                    ' "-5" is stored as 5 and the direction comes from
                                                    ' the action alone. This uses CounterAction as it
                                                    ' stands at this point in the loop, which is why the
                                                    ' CounterAction case also applies Math.Abs when it
                                                    ' arrives later.
                                                    Select Case CounterAction
                                                        Case COUNTER_ACTION_TYPE.IncrementByValue, COUNTER_ACTION_TYPE.DecrementByValue
                                                            CounterActionValue = Math.Abs(CounterActionValue)
                                                    End Select
                                                Catch ex As Exception
                                                    mvarValueSet = False
                                                End Try
                                            End If
                                        End If
                                    ' A picker value is accepted only if EventManager can return a
                                    ' counter for it. The stored name comes from that counter
                                    ' object rather than the posted text, and the two pickers are
                                    ' kept apart until after the loop.
                                    Case Is = "CounterNameSelect", "CounterNameSelectTOO"
                                        If Global_Utils.StringIsNullOrEmpty(sValue.Trim) Then
                                            'do nothing
                                        Else
                                            If sValue.Contains("(") Then
                                                'ignore
                                            Else
                                                ' Once a new counter was registered earlier in this
                                                ' post, later picker values are not looked up.
                                                If Not fRegisteredNew Then 'new name overrides
                                                    Dim cnter As clsCOUNTER = Nothing
                                                    Try
                                                        cnter = EventManager.CounterGet(sValue.Trim)
                                                    Catch ex As Exception
                                                        cnter = Nothing
                                                    End Try
                                                    If cnter Is Nothing Then
                                                        'do nothing
                                                    Else
                                                        If webinfo.Name_or_ID = "CounterNameSelect" Then
                                                            sCounterNameSelect = cnter.CounterName
                                                        Else
                                                            sCounterNameSelectTOO = cnter.CounterName
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    ' Only remembered here; the rename itself runs after the loop,
                                    ' once the final current name is known.
                                    Case Is = "CounterRename"
                                        If Global_Utils.StringIsNullOrEmpty(sValue.Trim) Then
                                            'do nothing
                                        Else
                                            If sValue.Contains("(") Then
                                                'ignore
                                            Else
                                                sNewCounterRegister = sValue
                                            End If
                                        End If
                                    ' Any non-empty new name clears fValid, which blocks the
                                    ' rename step for this post whether or not the add succeeds.
                                    Case Is = "NewCounter"
                                        If Global_Utils.StringIsNullOrEmpty(sValue.Trim) Then
                                            'do nothing
                                        Else
                                            If sValue.Contains("(") Then
                                                'ignore
                                            Else
                                                fValid = False
                                                'register the new counter
                                                Try
                                                    If EventManager.CounterExists(sValue.Trim) = True Then
                                                        stb.Append("The new counter name provided (" & sValue.Trim & ") already exists as a counter.  Please choose another.")
                                                    Else
                                                        Dim newCounter As New clsCOUNTER(sValue.Trim)
                                                        ' On success the new counter becomes this action's
                                                        ' counter, and later picker values in the same post
                                                        ' are not looked up.
                                                        If EventManager.AddCounter(newCounter) = True Then
                                                            mvarCName = newCounter.CounterName
                                                            fRegisteredNew = True
                                                        Else
                                                            stb.Append("Failed to add the new counter to the system.  Please try again.")
                                                        End If
                                                    End If
                                                Catch ex As Exception

                                                End Try
                                            End If
                                        End If
                                End Select
                            End If
                        End If
                    End If
                Next
                ' The second picker wins only when SaveCounters was posted and that picker
                ' resolved to an existing counter; otherwise a resolved main picker choice is
                ' used, and with neither the name is left as is.
                If fSetFromSelect And Not String.IsNullOrEmpty(sCounterNameSelectTOO) Then
                    mvarCName = sCounterNameSelectTOO
                ElseIf Not String.IsNullOrEmpty(sCounterNameSelect) Then
                    mvarCName = sCounterNameSelect
                End If

                ' The rename runs only when no new counter was requested and a current name
                ' exists; a target name that already exists produces a message instead. After
                ' EventManager renames the counter, the action follows it to the new name.
                If fValid Then
                    If Not Global_Utils.StringIsNullOrEmpty(sNewCounterRegister) Then
                        Try
                            If EventManager.CounterExists(sNewCounterRegister.Trim) = True Then
                                stb.Append("The counter name " & sNewCounterRegister.Trim & " already exists.  Please choose another.")
                            Else
                                Dim oldName As String = ""
                                If Not Global_Utils.StringIsNullOrEmpty(mvarCName) Then
                                    oldName = mvarCName
                                    If Not Global_Utils.StringIsNullOrEmpty(oldName) Then
                                        EventManager.CounterRename(oldName.Trim, sNewCounterRegister.Trim)
                                        mvarCName = sNewCounterRegister.Trim
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            stb.Append("Exception processing counter rename: " & ex.Message)
                        End Try
                    End If
                End If
            End If

        Catch ex As Exception
            ' Failures are logged and also returned, so the page can show them to the user.
            WriteMon("Error", "Exception in (Counter Action)/Process Post UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in (Counter Action)/Process Post UI: " & ex.Message)
        End Try
        Return stb.ToString

    End Function

    ''' <summary>
    ''' Returns the same text as FormatUI.
    ''' </summary>
    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        Return FormatUI()
    End Function

    ''' <summary>
    ''' Builds the summary shown for this action. Example: IncrementByValue with counter "Visits"
    ''' and value 2.5 gives "Increment counter Visits by 2.5". An undefined action matches no case
    ''' and yields "".
    ''' </summary>
    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim sResult As New StringBuilder
        Try
            Select Case CounterAction
                Case Is = COUNTER_ACTION_TYPE.Increment
                    sResult.Append("Increment counter " & CounterName)
                Case Is = COUNTER_ACTION_TYPE.Decrement
                    sResult.Append("Decrement counter " & CounterName)
                Case Is = COUNTER_ACTION_TYPE.IncrementByValue
                    sResult.Append("Increment counter " & CounterName & " by " & CounterActionValue.ToString)
                Case Is = COUNTER_ACTION_TYPE.DecrementByValue
                    sResult.Append("Decrement counter " & CounterName & " by " & CounterActionValue.ToString)
                Case Is = COUNTER_ACTION_TYPE.Reset
                    sResult.Append("Reset counter " & CounterName & " (To Zero)")
                Case Is = COUNTER_ACTION_TYPE.ResetToValue
                    sResult.Append("Reset counter " & CounterName & " to value " & CounterActionValue.ToString)
            End Select
        Catch ex As Exception
            WriteMon("Error", "Exception in (Counter Action)/Format UI: " & ex.Message, "", 0, "HomeSeer", 0, True)
            sResult.Append("Exception in (Counter Action)/Format UI: " & ex.Message)
        End Try
        Return sResult.ToString
    End Function

    ''' <summary>
    ''' Builds the counter picker. Names go into a SortedList keyed by the trimmed name, so the list
    ''' comes out sorted; a repeated name makes Add throw, and the exception is swallowed so each
    ''' name appears once. The CounterOverlay output is always appended, even when no counters
    ''' exist, while the drop list appears only when at least one name was collected.
    ''' </summary>
    Friend Function BuildCounterNameSelect(sUnique As String) As String
        Dim data As clsCOUNTER()
        Dim cnter As clsCOUNTER
        Dim hash As New SortedList
        Dim currentselect As Boolean = False
        Dim sb As New StringBuilder
        Dim selName As String = ""
        Try
            If Not String.IsNullOrEmpty(CounterName) Then selName = CounterName
            data = EventManager.GetCounters()
            If Not data Is Nothing AndAlso data.Count > 0 Then
                For Each cnter In data
                    If Not cnter Is Nothing Then
                        Try
                            hash.Add(cnter.CounterName.Trim, cnter.CounterName.Trim)
                            ' currentselect is set only when the stored name, trimmed, exactly
                            ' equals an existing counter's name, so the placeholder is shown
                            ' whenever the stored name is empty or unknown.
                            If Not mvarCName Is Nothing AndAlso cnter.CounterName.Trim = CounterName.Trim Then currentselect = True
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
            sb.Append(CounterOverlay(sUnique, selName, "events", False))
            sb.Append(AddNBSP(4))
            If hash.Count > 0 Then
                sb.Append("Counter:")
                Dim tDrop As clsJQuery.jqDropList
                tDrop = New jqDropList("CounterNameSelect" & sUnique, "Events", True)
                ' The placeholder has an empty value, which ProcessPostUI ignores, so posting it
                ' keeps the current counter.
                If currentselect = False Then tDrop.AddItem("(Select A Counter)", "", True)
                Dim sName As String = ""
                For i As Integer = 0 To hash.Count - 1
                    sName = hash.GetByIndex(i)
                    If Global_Utils.StringIsNullOrEmpty(sName) Then
                        'do nothing
                    Else
                        ' The stored name is marked selected by a comparison that ignores case.
                        If currentselect And sName.Trim.ToLower = selName.Trim.ToLower Then
                            tDrop.AddItem(sName, sName, True)
                        Else
                            tDrop.AddItem(sName, sName, False)
                        End If
                    End If
                Next
                sb.Append(tDrop.Build)
            End If
        Catch ex As Exception
            sb.Append("Error building Counter UI: " & ex.Message)
        End Try
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The getter never returns Nothing. The setter stores "" for anything
    ''' Global_Utils.StringIsNullOrEmpty reports as empty, which ActionConfigured then treats as
    ''' unconfigured.
    ''' </summary>
    Public Property CounterName() As String
        Get
            If Global_Utils.StringIsNullOrEmpty(mvarCName) Then
                CounterName = ""
            Else
                CounterName = mvarCName
            End If
        End Get
        Set(value As String)
            If Global_Utils.StringIsNullOrEmpty(value) Then
                value = ""
            End If
            mvarCName = value
        End Set
    End Property

    ''' <summary>
    ''' This setter is the only place that sets mvarValueSet to True, and it does so for any
    ''' assigned value, including 0.
    ''' </summary>
    Public Property CounterActionValue() As Double
        Get
            CounterActionValue = mvarValue
        End Get
        Set(value As Double)
            mvarValue = value
            mvarValueSet = True
        End Set
    End Property

End Class
End Namespace
