Imports System.Text
Imports System.Collections.Specialized
Imports System.Web.HttpUtility
Imports Scheduler.clsEventStatus

Namespace Classes
<Serializable()> Public Class EvTrig_COUNTER
    Implements EvTrig_BASE

    ''' <summary>
    ''' Reads or writes the user-defined message to be used when this trigger triggers.
    ''' </summary>
    ''' <value>A String</value>
    ''' <returns>A String</returns>
    ''' <remarks></remarks>
    Private mvarMessage As String = ""
    <Newtonsoft.Json.JsonIgnore()> Public Property UIMessage() As String Implements EvTrig_BASE.UIMessage
        Get
            ' Nothing is turned into an empty string on both read and write, so callers never
            ' receive Nothing.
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

    Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Tells if this trigger type has subtriggers or not.
    ''' </summary>
    ''' <value></value>
    ''' <returns>A Boolean</returns>
    ''' <remarks>If not, this trigger is configured using the main GUI.  If this is true, clicking the trigger label calls
    ''' BuildSubtriggerList to populate the sub-dialog</remarks>
    Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Holds/sets which sub-trigger(-1) of evtrig_COUNTER this trigger is
    ''' </summary>
    ''' <value>an Integer</value>
    ''' <returns>an Integer</returns>
    ''' <remarks></remarks>
    Private mvarTriggerSubType As Integer
    Public Property TriggerSubType() As Integer Implements EvTrig_BASE.TriggerSubType
        Get
            Return mvarTriggerSubType
        End Get
        Set(ByVal Value As Integer)
            ' Each subtype from 1 to 8 sets all three flags, so CheckTrigger depends only on the
            ' subtype. Even subtypes test multiples, 3, 4, 7 and 8 test exceeding, and 5 to 8
            ' compare absolute values. A value outside 1 to 8 leaves the flags as they were.
            mvarTriggerSubType = Value
            ' Set the specific variables for the different subtrigger types
            Select Case mvarTriggerSubType
                Case 1  ' Counter Value Is This
                    Trigger_Every_Value = False
                    Trigger_Exceed = False
                    Trigger_Pos_and_Neg = False
                Case 2  ' Counter Value Is This or a multiple of this
                    Trigger_Every_Value = True
                    Trigger_Exceed = False
                    Trigger_Pos_and_Neg = False
                Case 3  ' Counter Value Exceeds this
                    Trigger_Every_Value = False
                    Trigger_Exceed = True
                    Trigger_Pos_and_Neg = False
                Case 4  ' Counter Value Exceeds this or a multiple of this
                    Trigger_Every_Value = True
                    Trigger_Exceed = True
                    Trigger_Pos_and_Neg = False
                Case 5  ' Counter Value Is this absolute value
                    Trigger_Every_Value = False
                    Trigger_Exceed = False
                    Trigger_Pos_and_Neg = True
                Case 6  ' Counter Value Is this or a multiple of this absolute value
                    Trigger_Every_Value = True
                    Trigger_Exceed = False
                    Trigger_Pos_and_Neg = True
                Case 7  ' Counter Value Exceeds this absolute value
                    Trigger_Every_Value = False
                    Trigger_Exceed = True
                    Trigger_Pos_and_Neg = True
                Case 8  ' Counter Value Exceeds this or a multiple of this absolute value
                    Trigger_Every_Value = True
                    Trigger_Exceed = True
                    Trigger_Pos_and_Neg = True
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Tells how many subtriggers (TriggerSubType) this trigger type has.
    ''' </summary>
    ''' <value>an Integer</value>
    ''' <returns>an Integer</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SubTriggerCount() As Integer Implements EvTrig_BASE.SubTriggerCount
        Get
            ' Subtypes are numbered 1 to 8; any other value makes TriggerConfigured False and
            ' leaves the UI text empty.
            Return 8
        End Get
    End Property

    ''' <summary>
    ''' Holds the name of this trigger type (if object is an evTRIGGER) or a specific trigger or action (if in an eAction)
    ''' </summary>
    ''' <value>a String</value>
    ''' <returns>a String</returns>
    ''' <remarks>Visible text</remarks>
    Public ReadOnly Property SubTriggerName() As String Implements EvTrig_BASE.SubTriggerName
        Get
            Return Me.SubTriggerName(-1)
        End Get
    End Property

    ''' <summary>
    ''' Holds the name of this trigger type (if object is an evTRIGGER) or a specific trigger or action (if in an eAction)
    ''' </summary>
    ''' <param name="iSubTrig">if provided, specifies which subtrigger for which the name is needed</param>
    ''' <value>a String</value>
    ''' <returns>a String</returns>
    ''' <remarks>Visible text</remarks>
    Public ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
        Get
            Dim sName As String
            Dim lindex As Integer
            ' Any negative argument means the current subtype; the parameterless overload passes
            ' -1.
            If iSubTrig < 0 Then lindex = mvarTriggerSubType Else lindex = iSubTrig

            Dim sCntr As String = ""
            ' Uses the resolved counter's name and falls back to generic text when the name does
            ' not resolve.
            If Me.mvarCounter IsNot Nothing Then
                sCntr = mvarCounter.CounterName
            Else
                sCntr = "A Counter's"
            End If

            Select Case lindex
                Case 1
                    sName = sCntr + " Value becomes this:"
                Case 2
                    sName = sCntr + " Value is this or a Multiple of this:"
                Case 3
                    sName = sCntr + " Value has Exceeded this:"
                Case 4
                    sName = sCntr + " Value has Exceeded this or a Multiple of this:"
                Case 5
                    sName = sCntr + " Value is this Absolute Value:"
                Case 6
                    sName = sCntr + " Value is this or a Multiple of this Absolute Value:"
                Case 7
                    sName = sCntr + " Value has Exceeded this Absolute Value:"
                Case 8
                    sName = sCntr + " Value has Exceeded this or a Multiple of this Absolute Value:"
                Case Else
                    sName = ""
            End Select
            Return sName
        End Get
    End Property

    ''' <summary>
    ''' If this trigger chosen and configured, this value is set to true (used to determine if action should be included in the event summary.
    ''' </summary>
    ''' <value>a Boolean</value>
    ''' <returns>a Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TriggerConfigured() As Boolean Implements EvTrig_BASE.TriggerConfigured
        Get
            ' Reading this property has a side effect: it sets or clears the TRIGGER_CONFIGURED
            ' bit in iTrigMisc to match the result.
            Dim bReturn As Boolean = True

            'check each variable for valid values (if a value is required)
            If Not Me.mvarValueTriggerSet Then bReturn = False 'Not sure we need this with Counters - we could test against an empty Counter to fire this type of event Trigger
            ' Also False when the stored name no longer resolves to a counter.
            If Me.mvarCounter Is Nothing Then bReturn = False
            Select Case Me.mvarTriggerSubType
                Case 1, 2, 3, 4, 5, 6, 7, 8
                    'layer for other sub-trigger options as they are created.
                Case Else
                    bReturn = False
            End Select

            'If checks out, set flag
            If bReturn Then
                Misc_Set((evTrigMISC.TRIGGER_CONFIGURED))
            Else
                Misc_Clear((evTrigMISC.TRIGGER_CONFIGURED))
            End If
            'Return result
            Return bReturn
        End Get
    End Property

    ''' <summary>
    ''' Holds the name of this trigger type (if object is an evTRIGGER) or a specific trigger or action (if in an eAction)
    ''' </summary>
    ''' <value>a String</value>
    ''' <returns>a String</returns>
    ''' <remarks>Visible text</remarks>
    Public ReadOnly Property TriggerName() As String Implements EvTrig_BASE.TriggerName
        Get
            Return "A Counter's Value is..."
        End Get
    End Property

    Private mvarCondition As Boolean
    ''' <summary>
    ''' Version of the class
    ''' </summary>
    ''' <value>Double</value>
    ''' <returns>Double</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Version() As Double
        Get
            Return 2.0
        End Get
    End Property

    Private mvarTriggerGroupID As Short
    ''' <summary>
    ''' Holds an identifier telling which Conditional Group this trigger belongs to.
    ''' </summary>
    ''' <value>a Short</value>
    ''' <returns>a Short</returns>
    ''' <remarks>Groups can be nested</remarks>
    <System.ComponentModel.DefaultValue(0), Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property TriggerGroupID() As Short Implements EvTrig_BASE.TriggerGroupID
        Get
            Return mvarTriggerGroupID
        End Get
        Set(ByVal Value As Short)
            mvarTriggerGroupID = Value
        End Set
    End Property

    Private mvarRef As Integer
    ''' <summary>
    ''' Holds the calling Event.ID when this object is read from the Event meta data.
    ''' </summary>
    ''' <value>an Integer</value>
    ''' <returns>an Integer</returns>
    ''' <remarks></remarks>
    Public Property evRef() As Integer Implements EvTrig_BASE.evRef
        Get
            Return mvarRef
        End Get
        Set(ByVal Value As Integer)
            mvarRef = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds a constant identifying what type of trigger this is
    ''' </summary>
    ''' <value>An EventType constant</value>
    ''' <returns>An EventType constant</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TriggerType() As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
        Get
            Return TRIGGER_TYPE.TYPE_COUNTER
        End Get
    End Property

    Private mvarTrigMISC As UInt32

    <Newtonsoft.Json.JsonIgnore()> Public Property iTrigMisc() As UInt32 Implements EvTrig_BASE.iTrigMisc
        Get
            Return mvarTrigMISC
        End Get
        Set(value As UInt32)
            mvarTrigMISC = value
        End Set
    End Property

    Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
        ' iTrigMisc is a bit set of evTrigMISC flags; the result is True when any bit of the given
        ' mask is set.
        Return If((mvarTrigMISC And CheckMisc) <> 0, True, False)
    End Function

    Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
        mvarTrigMISC = (mvarTrigMISC Or Misc)
    End Sub

    Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
        ' Clears only the bits in Misc and leaves the others as they were.
        mvarTrigMISC = (mvarTrigMISC And Not Misc)
    End Sub
#Region "Counter Trigger Dialog"
    ''' <summary>
    ''' Loads a String with the HTML needed to display the configured options in the Event UI.
    ''' </summary>
    ''' <returns>a String</returns>
    ''' <remarks></remarks>
    Friend Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI
        Dim sb As New Text.StringBuilder()
        'Add the appropriate controls as per the Trigger subtrigger type
        Try
            Select Case mvarTriggerSubType
                Case 1, 2, 3, 4, 5, 6, 7, 8

                    sb.Append(BuildCounterNameSelect(sUnique))
                    sb.Append(" Value:")
                    ' The box stays empty until a value has been set, so an unset trigger value is
                    ' not shown as 0.
                    Dim TV As New clsJQuery.jqTextBox("CounterValue" & sUnique, "text", IIf(mvarValueTriggerSet, mvarValueTrigger.ToString, ""), "Events", 3, True)
                    TV.dialogCaption = "Counter Value"
                    sb.Append(TV.Build)

                Case Else
                    'error built into trigger sub name
                    Return ""
            End Select
        Catch ex As Exception
            sb.Append("Error building Trigger UI: " & ex.Message)
        End Try

        Return sb.ToString
    End Function

    Friend Function BuildCounterNameSelect(ByVal sUnique As String) As String
        Dim CL() As clsCOUNTER    ' Counter list
        Dim CN As New SortedList
        Dim boolCounterFound As Boolean = False

        Dim stb As New StringBuilder
        Dim sCounterNameSelect As String = ""


        Try
            If Me.mvarCounter IsNot Nothing Then
                sCounterNameSelect = Me.mvarCounter.CounterName
            End If


            CL = EventManager.GetCounters
            If CL IsNot Nothing AndAlso CL.Count > 0 Then
                For Each counter As clsCOUNTER In CL
                    If counter IsNot Nothing Then
                        'Trigger Name Select
                        Try
                            ' SortedList rejects duplicate keys, so a second counter with the same
                            ' trimmed name throws and is skipped by the inner Catch. The list
                            ' comes out ordered by name.
                            CN.Add(counter.CounterName.Trim, counter.CounterName.Trim)
                            If mvarCounter IsNot Nothing Then
                                If counter.CounterName.Trim = mvarCounter.CounterName.Trim Then boolCounterFound = True
                            End If
                        Catch ex As Exception

                        End Try


                    End If
                Next
            End If


            ' The overlay is always added; the drop list below is added only when at least one
            ' counter exists.
            stb.Append(CounterOverlay(sUnique, sCounterNameSelect, "events", False))
            stb.Append(AddNBSP(4))

            If CN.Count > 0 Then
                stb.Append("Counter:")
                Dim DL As New clsJQuery.jqDropList("CounterNameSelect" & sUnique, "Events", True)
                ' When the stored counter is not in the list, a selected placeholder with an empty
                ' value is added first, so the post carries no stale name.
                If Not boolCounterFound Then DL.AddItem("(Select A Counter)", "", True)
                Dim sDevName As String = ""
                For i As Integer = 0 To CN.Count - 1
                    sDevName = CN.GetByIndex(i)
                    If Not StringIsNullOrEmpty(sDevName) Then
                        If boolCounterFound And sDevName.Trim.ToLower = sCounterNameSelect.Trim.ToLower Then
                            DL.AddItem(sDevName, sDevName, True)
                        Else
                            DL.AddItem(sDevName, sDevName, False)
                        End If

                    End If
                Next
                stb.Append(DL.Build)
            End If


        Catch ex As Exception
            stb.Append("Error building Counter UI: " & ex.Message)
        End Try
        Return stb.ToString

    End Function


    ''' <summary>
    ''' Process POST data from Trigger builder.
    ''' </summary>
    ''' <param name="Data">A String containing the POST data</param>
    ''' <returns>a String</returns>
    ''' <remarks></remarks>
    Friend Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
        If StringIsNullOrEmpty(Data) Then Return ""
        Dim stc As NameValueCollection
        Dim stb As New StringBuilder
        Dim sKey As String
        Dim sValue As String
        Dim ctrlInfo As eventsPageBuilder.EventWebControlInfo


        'Flag if we should save the new Counter Name (if created) or not
        Dim boolUpdateCounterName As Boolean = True

        'Don't delete a Counter we haven't fully validated
        Dim SenderCounterRename As String = ""
        Dim SenderTextChanged As Boolean = False

        'Had to add all this as it seems counters can be uncreated in the meta data but still have an entry in a lookup subTrigger
        'the only way it happens as yet has not been determined
        Dim CounterNameSelect As String = ""
        Dim CounterSelectTOO As String = ""
        Dim SaveDeviceClicked As Boolean = False

        Try
            ' ParseQueryString URL-decodes keys and values; a key posted more than once yields its
            ' values joined by commas.
            stc = System.Web.HttpUtility.ParseQueryString(Data)
            If Not stc Is Nothing Then
                If stc.Count > 0 Then

                    For i As Integer = 0 To stc.Count - 1
                        sKey = stc.GetKey(i)
                        sValue = stc(sKey).Trim
                        If sValue Is Nothing Then sValue = ""
                        If Not StringIsNullOrEmpty(sKey) Then
                            If Not sKey.Trim = "id" Then
                                ctrlInfo = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                                If ctrlInfo.Decoded Then
                                    ' Only controls encoded with this trigger's group and
                                    ' TriggerID are applied; the same post can carry controls of
                                    ' other triggers.
                                    If ctrlInfo.EventTriggerGroupID = mvarTriggerGroupID And ctrlInfo.TriggerORActionID = TriggerID Then
                                        Select Case ctrlInfo.Name_or_ID
                                            Case "SaveCounters"
                                                SaveDeviceClicked = True
                                            Case "CounterValue" ' Value entered
                                                If Not StringIsNullOrEmpty(sValue.Trim) Then
                                                    ' Values containing "(" are never applied; the same
                                                    ' rule guards the name, rename and new-counter
                                                    ' inputs.
                                                    If Not sValue.Contains("(") Then
                                                        ' Val reads the leading number and returns 0 when
                                                        ' there is none. For example, "12.5x" gives 12.5 and
                                                        ' "abc" gives 0, and either result marks the value
                                                        ' as set.
                                                        Try
                                                            'Need this in case we get a random string
                                                            Me.Value_Trigger = [Val](sValue.Trim)
                                                            mvarValueTriggerSet = True
                                                        Catch ex As Exception
                                                            mvarValueTriggerSet = False
                                                        End Try
                                                    End If
                                                End If
                                            Case "CounterNameSelect", "CounterNameSelectTOO"
                                                If Not StringIsNullOrEmpty(sValue.Trim) Then
                                                    If Not sValue.Contains("(") Then
                                                        ' Once a new counter has been created earlier in
                                                        ' this post, select values read after it are skipped
                                                        ' so they cannot replace it.
                                                        If SenderTextChanged Then Continue For
                                                        Dim dev As clsCOUNTER = Nothing
                                                        Try
                                                            ' Only names that resolve to an existing counter are
                                                            ' recorded, in that counter's own spelling.
                                                            dev = EventManager.CounterGet(sValue.Trim)
                                                        Catch ex As Exception
                                                            dev = Nothing
                                                        End Try
                                                        If dev IsNot Nothing Then
                                                            If ctrlInfo.Name_or_ID = "CounterNameSelect" Then
                                                                CounterNameSelect = dev.CounterName
                                                            Else
                                                                CounterSelectTOO = dev.CounterName
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Case "CounterRename"
                                                If Not StringIsNullOrEmpty(sValue.Trim) Then
                                                    If Not sValue.Contains("(") Then SenderCounterRename = sValue
                                                End If
                                            Case "NewCounter" 'New counter name
                                                ' Any NewCounter key, even with an empty value,
                                                ' suppresses the rename step after the loop.
                                                boolUpdateCounterName = False 'Override
                                                If Not StringIsNullOrEmpty(sValue.Trim) Then
                                                    If Not sValue.Contains("(") Then

                                                        Try
                                                            ' An existing name is refused with a message and no
                                                            ' counter is added.
                                                            If EventManager.CounterExists(sValue.Trim) Then
                                                                stb.Append("The new counter name provided (" & System.Web.HttpUtility.HtmlEncode(sValue.Trim) & ") already exists as a counter.  Please choose another.")
                                                            Else
                                                                Dim counter As New clsCOUNTER(sValue.Trim)
                                                                If EventManager.AddCounter(counter) Then

                                                                    Me.mvarCounterName = counter.CounterName
                                                                    SenderTextChanged = True 'So the counter selects don't override the new counter

                                                                Else
                                                                    stb.Append("Failed to add the new counter to the system.  Please try again.")
                                                                End If


                                                            End If
                                                        Catch ex As Exception
                                                            ' This Counter name is new, it shouldn't exist yet
                                                        End Try
                                                    End If
                                                End If
                                        End Select
                                    End If
                                End If

                            End If
                        End If
                    Next
                    'Since we can have several counterNameSelects (until we save first) we need to ensure we've makde the correct choice
                    If SaveDeviceClicked And Not String.IsNullOrEmpty(CounterSelectTOO) Then
                        ' The second select wins only when SaveCounters was also posted; otherwise
                        ' the first select decides. Each name is looked up again, so only an
                        ' existing counter's name is stored.
                        Dim counter As clsCOUNTER = Nothing
                        Try
                            counter = EventManager.CounterGet(CounterSelectTOO.Trim)
                        Catch ex As Exception
                            counter = Nothing
                        End Try
                        If counter IsNot Nothing Then mvarCounterName = counter.CounterName
                    ElseIf Not String.IsNullOrEmpty(CounterNameSelect) Then
                        Dim counter As clsCOUNTER = Nothing
                        Try
                            counter = EventManager.CounterGet(CounterNameSelect.Trim)
                        Catch ex As Exception
                            counter = Nothing
                        End Try
                        If counter IsNot Nothing Then mvarCounterName = counter.CounterName
                    End If
                    'Handle rename request now
                    If boolUpdateCounterName AndAlso Not StringIsNullOrEmpty(SenderCounterRename) Then
                        ' The rename runs after the selection above, so it renames whichever
                        ' counter mvarCounterName now names. It runs only when no NewCounter key
                        ' was posted and the new name is not already taken.
                        Try
                            If EventManager.CounterExists(SenderCounterRename.Trim) Then
                                stb.Append("The counter name " & System.Web.HttpUtility.HtmlEncode(SenderCounterRename.Trim) & " already exists.  Please choose another.")
                            Else
                                Dim counterBefore As String = ""
                                If Me.mvarCounter IsNot Nothing Then
                                    counterBefore = Me.mvarCounter.CounterName
                                    If Not StringIsNullOrEmpty(counterBefore) Then
                                        ' After renaming, the counter is looked up under its new
                                        ' name and that name is stored, so the trigger keeps
                                        ' pointing at the same counter.
                                        EventManager.CounterRename(counterBefore.Trim, SenderCounterRename.Trim)
                                        Dim counter As clsCOUNTER = Nothing
                                        Try
                                            counter = EventManager.CounterGet(SenderCounterRename.Trim)
                                        Catch ex As Exception
                                            counter = Nothing
                                        End Try
                                        If counter IsNot Nothing Then mvarCounterName = counter.CounterName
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

        End Try
        ' Messages are returned for display, and an empty string means nothing was reported.
        ' Exceptions outside the inner handlers are swallowed, and the text built so far is
        ' returned.
        Return stb.ToString
    End Function


#End Region

    Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
        Dim sb As New Text.StringBuilder
        Try
            If mvarCounter Is Nothing Then
                Return "(Please configure this trigger)"
            ElseIf StringIsNullOrEmpty(Me.mvarCounter.CounterName) Then
                Return "(The configured counter is invalid - please choose another.)"
            Else

                ' The counter name is HTML-encoded. The trigger value uses the general "g" format,
                ' so 2.50 shows as 2.5.
                sb.Append(HTML_Font("", "", "event_Txt_Option") & "Counter " & System.Web.HttpUtility.HtmlEncode(Me.mvarCounter.CounterName) & "</font> ")
                Select Case mvarTriggerSubType
                    Case 1
                        sb.Append("value becomes this: " & mvarValueTrigger.ToString("g"))
                    Case 2
                        sb.Append("value has become this or a multiple of this: " & mvarValueTrigger.ToString("g"))
                    Case 3
                        sb.Append("value has exceeded this: " & mvarValueTrigger.ToString("g"))
                    Case 4
                        sb.Append("value has exceeded this or a multiple of this: " & mvarValueTrigger.ToString("g"))
                    Case 5
                        sb.Append("value has become this absolute value: " & mvarValueTrigger.ToString("g"))
                    Case 6
                        sb.Append("value has become this or a multiple of this absolute value: " & mvarValueTrigger.ToString("g"))
                    Case 7
                        sb.Append("value has exceeded this absolute value: " & mvarValueTrigger.ToString("g"))
                    Case 8
                        sb.Append("value has exceeded this or a multiple of this absolute value: " & mvarValueTrigger.ToString("g"))
                    Case Else
                        Return ""
                End Select
            End If
        Catch ex As Exception

        End Try

        Return sb.ToString
    End Function

    <System.ComponentModel.DefaultValue(False), Newtonsoft.Json.JsonProperty(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Condition() As Boolean Implements EvTrig_BASE.Condition
        Get
            Return mvarCondition
        End Get
        Set(ByVal Value As Boolean)
            mvarCondition = Value
        End Set
    End Property


    Private ReadOnly Property mvarCounter() As clsCOUNTER
        Get
            ' Only the name is held. The counter is looked up again on every access, and a missing
            ' EventManager, a blank name or a failed lookup all return Nothing rather than
            ' throwing.
            If EventManager Is Nothing Then
                Return Nothing
            ElseIf mvarCounterName Is Nothing Then
                Return Nothing
            ElseIf String.IsNullOrEmpty(mvarCounterName.Trim) Then
                Return Nothing
            Else
                Dim counter As clsCOUNTER = Nothing
                Try
                    counter = EventManager.CounterGet(mvarCounterName)
                Catch ex As Exception
                    counter = Nothing
                End Try
                Return counter
            End If
        End Get
    End Property

    Public mvarCounterName As String = ""
    Private mvarNameSet As Boolean = False

    ''' <summary>
    ''' Provides a way to access the name of the counter this Counter Trigger watches
    ''' the value property
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CounterName() As String
        Get
            If mvarCounterName Is Nothing Then Return ""
            Return mvarCounterName
        End Get
    End Property

    ''' <summary>
    ''' Holds the value for this Trigger (used by all the subtrigger types.
    ''' </summary>
    ''' <value>a Double</value>
    ''' <returns>a Double</returns>
    ''' <remarks></remarks>
    Private mvarValueTrigger As Double
    Private mvarValueTriggerSet As Boolean = False
    Public Property Value_Trigger() As Double
        Get
            Return mvarValueTrigger
        End Get
        Set(ByVal Value As Double)
            mvarValueTrigger = Value
            ' Any assignment, including 0, marks the value as set.
            mvarValueTriggerSet = True
        End Set
    End Property

    ''' <summary>
    ''' Tells if the current trigger value is set or not
    ''' </summary>
    ''' <value></value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Value_Trigger_Set() As Boolean
        Get
            Return mvarValueTriggerSet
        End Get
    End Property


    Public Inc_Dec_Value As Double = 1

    Public Trigger_Pos_and_Neg As Boolean = False
    Public Trigger_Every_Value As Boolean = False
    ''' <summary>
    ''' Trigger_Exceed starts True, so the exceed test applies until a subtype from 1 to 8 is
    ''' assigned. Setting TriggerSubType overwrites all three of these fields.
    ''' </summary>
    Public Trigger_Exceed As Boolean = True

    Private Function CheckTrigger() As Boolean
        Dim boolTrigger As Boolean = False

        Dim Val As Integer

        Dim dev As EventClass = Nothing
        Try
            ' evRef ties this trigger to its event; if no such event exists the trigger never
            ' fires.
            dev = EventManager.GetEvent(Me.evRef)
        Catch ex As Exception
            dev = Nothing
        End Try
        If dev Is Nothing Then
            Return False
        Else
            'Event found, see if we are supposed to check this trigger now as per Missed Event settings
            If gCatchingUp Then
                ' While catching up, an event without INCLUDE_PF never fires from this trigger.
                If Not dev.MiscCheck(evMISC.INCLUDE_PF) Then
                    'Counters are not part of a "normal" Heal in HomeSeer (no delay for them no matter what
                    'So, we are catching up, and this event is not included for re-checking.
                    'Therefore we should not be firing it.  If it has a TIMER set, however, then This
                    'trigger will fire at some point - just not now.
                    Return False
                End If
            End If
            ' The counter is resolved by name on each access, so a counter removed or renamed
            ' elsewhere keeps this trigger silent.
            If Me.mvarCounter Is Nothing Then Return False

            If Me.Condition Then
                ' When used as a condition the counter's current Value is tested; as a trigger its
                ' pending New_Value is tested. Either way the conversion to Integer rounds any
                ' fractional part to the nearest whole number, with ties going to even (2.5
                ' becomes 2, 3.5 becomes 4), before every comparison below.
                Val = CType(Me.mvarCounter.Value, Integer)
            Else
                Val = CType(Me.mvarCounter.New_Value, Integer)
            End If
            'Before going on, both the old and new values should be good
            'NOT SURE WE NEED THIS CHECK ANY MORE
            If Not Me.Condition AndAlso Not Me.mvarCounter.New_Value_Set Then Return False

            ' The first matching branch wins. With no trigger value set nothing fires. Exact
            ' equality is tested only when Trigger_Exceed is False (subtypes 1, 2, 5, 6). The
            ' multiples test also requires New_Value to have the same sign as the trigger value.
            ' With trigger 5, a value of 15 fires but -15 does not; -15 can only match in the
            ' absolute-value block. A trigger value of 0 makes Mod return NaN, so for 0 only the
            ' equality and exceed tests can match.
            If Not mvarValueTriggerSet Then
                boolTrigger = False
            ElseIf Not Trigger_Exceed AndAlso Val = mvarValueTrigger Then
                ' Not exceed and counter value is equal to the value set - this is the same as Trigger "Is this" which will 
                ' be covered by a Stringcompare triggerType
                '
                ' This should trigger every time the counter value becomes equal to the value specified assuming we have just made
                ' a change (not a manual update - this is handles 
                boolTrigger = True
            ElseIf Trigger_Every_Value _
                        AndAlso (Val Mod mvarValueTrigger = 0 _
                            AndAlso (Math.Sign(mvarCounter.New_Value) = Math.Sign(mvarValueTrigger))) Then
                ' Is a multiple of the counter value
                '
                ' OK so this should trigger when a counter's value becomes a multiple of the value set
                boolTrigger = True
            Else
                ' the positive trigger
                If Trigger_Exceed Then
                    ' Subtypes 3, 4, 7 and 8 fire on any rounded value above the trigger value.
                    ' For example, trigger 10 fires at 11 but not at 10. A match returns at once,
                    ' so the absolute-value tests below are skipped.
                    If Val > mvarValueTrigger Then
                        boolTrigger = True
                        Return boolTrigger
                    ElseIf Trigger_Every_Value _
                        AndAlso Val > mvarCounter.Value + Math.Abs(mvarValueTrigger) Then
                        'NOT sure if the = situation is covered to make an initial check of True at construction
                        boolTrigger = True
                        Return boolTrigger
                    End If
                End If
                ' the negative trigger
                ' First exact value
                If Trigger_Pos_and_Neg Then
                    ' Reached only for subtypes 5 to 8 that did not fire above, and this block
                    ' always returns. Signs are ignored here. With trigger 5, a value of -5 fires,
                    ' and for subtype 6 a value of -15 fires because 15 Mod 5 = 0.
                    If Math.Abs(Val) = Math.Abs(mvarValueTrigger) Then
                        boolTrigger = True
                        Return boolTrigger
                    ElseIf Trigger_Every_Value AndAlso (Math.Abs(Val) Mod Math.Abs(mvarValueTrigger) = 0) Then
                        boolTrigger = True
                        Return boolTrigger
                    ElseIf Trigger_Exceed _
                        AndAlso Math.Abs(Val) > Math.Abs(mvarValueTrigger) Then
                        boolTrigger = True
                        Return boolTrigger
                    ElseIf Trigger_Exceed AndAlso Trigger_Every_Value _
                        AndAlso Math.Abs(Val) > mvarCounter.Value - Math.Abs(mvarValueTrigger) Then
                        boolTrigger = True
                        Return boolTrigger
                    Else
                        'All other possibilities are a No trigger
                        boolTrigger = False
                        Return boolTrigger
                    End If
                End If
                'All other possibilities are a No trigger
                boolTrigger = False
                Return boolTrigger
            End If
            Return boolTrigger
        End If

    End Function
    Public Function TriggerTrue() As Boolean
        Return CheckTrigger()
    End Function

End Class

'''
''' This class will be used to track time in the trigger for events
'''
'''
<Serializable()>
Public Class clsTIMER
    'adds a timer to the system for keeping track of the passing of time.
    Public mvarName As String = "" ' holds the name of this timer for reference and display
    Private mvarNameSet As Boolean = False  ' tells if we have properly set the name property
    Public mvarStart As DateTime
    Public mvarStop As DateTime
    Public mvarRunning As Boolean
    Public mvarTS As TimeSpan


    ''' <summary>
    ''' Provides version information for this class
    ''' </summary>
    ''' <value>Double</value>
    ''' <returns>Double</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Version() As Double
        Get
            Return 1.0
        End Get
    End Property

    ''' <summary>
    ''' Tells if this timer is currently running
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Running() As Boolean
        Get
            Return mvarRunning
        End Get
    End Property

    Public Sub New(TName As String)

        Dim bUnNamed As Boolean = False
        ' Throws when EventManager is missing, when the name is blank, or when the name is already
        ' used by a timer. The name "unnamed", in any case, gets the current TimerCount appended,
        ' so "unnamed" becomes "unnamed 3", and that suffixed name is what the uniqueness check
        ' compares.
        If EventManager Is Nothing Then
            Throw New Exception("A new TIMER trigger cannot be created until the Event Manager is initialized.")
        ElseIf TName IsNot Nothing Then
            If String.IsNullOrEmpty(TName.Trim) Then
                Throw New Exception("A new TIMER trigger requires a name to be provided to the initializer.")
            Else
                ' Triple underscores are collapsed before the uniqueness check, so the name
                ' checked is the name stored.
                If TName.Contains("___") Then TName = Replace(TName, "___", "_")
                If TName.Trim.ToLower = "unnamed" Then
                    bUnNamed = True
                    TName = TName.Trim & " " & EventManager.TimerCount.ToString
                End If
                If EventManager.TimerExists(TName) Then
                    Throw New Exception("A new TIMER trigger requires a unique name to be provided to the initializer - this timer name already exists.")
                Else
                    If bUnNamed Then
                        ' The generated name is stored directly, leaving mvarNameSet False, the
                        ' same as the setter does for blank names.
                        mvarName = TName.Trim
                    Else
                        Me.TimerName = TName.Trim
                    End If

                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Gets/sets the name of the Timer object inside the defining EventClass
    ''' </summary>
    ''' <value>a String</value>
    ''' <returns>a String</returns>
    ''' <remarks></remarks>
    Public Property TimerName() As String
        Get
            Return mvarName
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                mvarNameSet = False
                ' A blank name becomes "Unnamed " plus TimerCount, or "Unnamed 999" when
                ' EventManager is Nothing; mvarNameSet records that no real name was given.
                mvarName = "Unnamed " & If(EventManager IsNot Nothing, EventManager.TimerCount.ToString, "999")
            ElseIf String.IsNullOrEmpty(Value.Trim) Then
                mvarNameSet = False
                mvarName = "Unnamed " & If(EventManager IsNot Nothing, EventManager.TimerCount.ToString, "999")
            Else
                If Value.Contains("___") Then Value = Replace(Value, "___", "_")
                mvarName = Value
                mvarNameSet = True
            End If
        End Set
    End Property

    Private mvarRef As Integer
    Public Property DeviceRef() As Integer
        Get
            Return mvarRef
        End Get
        Set(ByVal Value As Integer)
            mvarRef = Value
        End Set
    End Property


    ''' <summary>
    ''' Resets this timer to the time provided.  Does not turn timer back on.
    ''' </summary>
    ''' <param name="NewTime">Timespan value for the new time</param>
    ''' <param name="TimeVal">Current Date/Time</param>
    ''' <remarks></remarks>
    Public Sub T_ResetTo(ByVal NewTime As TimeSpan, ByVal TimeVal As DateTime)
        ' Sets the elapsed time to NewTime exactly. Because mvarStop equals mvarStart, a stopped
        ' timer reports NewTime, while a running timer reports NewTime plus the time since
        ' TimeVal. The running state is unchanged.
        mvarTS = NewTime
        mvarStart = TimeVal
        mvarStop = mvarStart
    End Sub

    ''' <summary>
    ''' Starts a timer at the specified time (not in one of the Start or Stop Actions)
    ''' </summary>
    ''' <param name="TimeVal">the specified time</param>
    ''' <remarks></remarks>
    Public Sub T_Start_Restart(ByVal TimeVal As DateTime)
        mvarStart = TimeVal
        mvarTS = New TimeSpan 'clear out the saved timespan so we restart at 0 (as the Start Action intends)
        ' mvarStop is left alone here; T_Stop rewrites it before a stopped reading can use it.
        mvarRunning = True
    End Sub

    ''' <summary>
    ''' returns the elapsed time on this timer
    ''' </summary>
    ''' <param name="TimeVal">current Date/Time</param>
    ''' <value></value>
    ''' <returns>Timespan variable</returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property T_Elapsed(ByVal TimeVal As DateTime) As TimeSpan
        Get
            ' mvarTS holds time from earlier runs. Example: a timer started at minute 0 and
            ' stopped at minute 5 reports 5 minutes. If it is resumed at minute 20, it reports 15
            ' minutes at minute 30.
            If Not mvarRunning Then
                Return mvarTS.Add(mvarStop.Subtract(mvarStart))
            Else
                'return the current run time PLUS the previously stored timespan
                Return mvarTS.Add(TimeVal.Subtract(mvarStart))
            End If
        End Get
    End Property

    ''' <summary>
    ''' Stops a running timer at the specified time, which should be now
    ''' </summary>
    ''' <param name="TimeVal">DateTime value t stop the timer</param>
    ''' <remarks></remarks>
    Public Sub T_Stop(ByVal TimeVal As DateTime)
        ' Stopping a timer that is already stopped keeps the first stop time.
        If mvarRunning Then
            mvarStop = TimeVal
            mvarRunning = False
        End If
    End Sub

    ''' <summary>
    ''' RESumes a stopped timer at the specified time.
    ''' </summary>
    ''' <param name="TimeVal">time to start the timer again</param>
    ''' <remarks></remarks>
    Public Sub T_Resume(ByVal TimeVal As DateTime)
        If Not mvarRunning Then
            ' Adds the finished run into mvarTS before moving mvarStart, so no time is lost;
            ' resuming a running timer changes nothing but the flag.
            mvarTS = mvarTS.Add(mvarStop.Subtract(mvarStart))
            mvarStart = TimeVal
        End If
        mvarRunning = True
    End Sub

    Public Sub TriggerReset(ByVal TimeVal As DateTime)
        ' A stopped timer is left unchanged; only a running one is zeroed and restarted at
        ' TimeVal.
        If mvarRunning Then T_Start_Restart(TimeVal)  'this will reset the TIMER's elapsed time value by restarting the running timer
    End Sub

End Class
End Namespace
