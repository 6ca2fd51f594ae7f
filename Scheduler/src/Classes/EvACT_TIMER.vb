' Controls a named scheduler timer as an event action: start or restart it, stop it, resume it, or
' set it to a stored TimeSpan. BuildUI renders the HTML editor: a timer-name dropdown, then an
' action dropdown, then a time span picker that appears only for ResetTo. Each control ID is the
' control's name plus sUnique. ProcessPostUI reads the posted form back into TimerName,
' TimerAction and TimerActionResetTo, and can create or rename timers through
' Global_Vars2.EventManager. ActionConfigured and FormatUI then read that same state to judge
' completeness and to produce a one-line description.
Option Strict Off
Option Explicit On

Imports System.Text

Namespace Classes
'
' Timer events
'
<Serializable()>
Public Class EvACT_TIMER

    Implements Scheduler.Classes.EvAct_BASE

    Dim mvarevref As Integer

    Dim mvaraction_order As Integer

    Dim mvarTriggerGroupID As Short
    Dim mvarMessage As String = ""

    ''' <summary>
    ''' Bit set of evActMISC flags, read and written through MiscCheck, Misc_Set, Misc_Clear and the
    ''' Misc property.
    ''' </summary>
    Dim mvar_aMisc As UInt32

    Dim mvarActionAdvanced As Boolean


    ''' <summary>
    ''' Public, so it can be assigned directly, skipping the Nothing-to-empty normalisation that the
    ''' TimerName setter applies; the TimerName getter still never returns Nothing.
    ''' </summary>
    Public mvarTName As String = "" ' timer name field
    ''' <summary>
    ''' Starts as 0, which is not a member of TIMER_ACTION_TYPE (members are 1 to 4), so a new
    ''' action has no chosen operation until one is posted or assigned.
    ''' </summary>
    Dim mvarTA As TIMER_ACTION_TYPE
    ''' <summary>
    ''' True only after a defined TIMER_ACTION_TYPE has been stored, either by ProcessPostUI or by
    ''' the TimerAction setter; ActionConfigured requires it.
    ''' </summary>
    Dim mvarTASet As Boolean = False
    ''' <summary>
    ''' Records whether the last posted TimerValue parsed as a TimeSpan.
    ''' </summary>
    Dim mvarTimeSpanSet As Boolean = False

    'Timer time span 
    Public TimerActionResetTo As TimeSpan

    ''' <summary>
    ''' The UI message returned from VB6 as a string
    ''' </summary>
    ''' <returns>A string</returns>
    ''' <remarks></remarks>
    <Newtonsoft.Json.JsonIgnore()>
    Public Property UIMessage As String Implements EvAct_BASE.UIMessage
        Get
            ' Repairs a Nothing field on read, so callers always get a string.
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

    ''' <summary>
    ''' Retrieves the unique action name of this action.
    ''' </summary>
    ''' <value>[String] containing the name</value>
    ''' <remarks></remarks>
    Public ReadOnly Property ActionName As String Implements EvAct_BASE.ActionName
        Get
            Return "Control a Timer"
        End Get
    End Property

    Public Function MiscCheck(ByVal CheckMisc As evActMISC) As Boolean Implements EvAct_BASE.MiscCheck
        ' True when any bit of the mask overlaps the stored flags; for example, stored flags 0110
        ' checked with mask 0010 give True, and with mask 1000 give False.
        If (mvar_aMisc And CheckMisc) Then MiscCheck = True Else MiscCheck = False
    End Function

    Public Sub Misc_Set(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Set
        ' OR adds the bits without disturbing others; setting an already-set bit changes nothing.
        mvar_aMisc = mvar_aMisc Or Misc
    End Sub

    Public Sub Misc_Clear(ByVal Misc As evActMISC) Implements EvAct_BASE.Misc_Clear
        ' AND NOT removes only the bits in the mask.
        mvar_aMisc = mvar_aMisc And (Not Misc)
    End Sub

    Public Property Misc As UInt32 Implements EvAct_BASE.Misc
        Get
            Misc = mvar_aMisc
        End Get
        Set(value As UInt32)
            mvar_aMisc = value
        End Set
    End Property

    Public Property evRef As Integer Implements EvAct_BASE.evRef
        Get
            evRef = mvarevref
        End Get
        Set(value As Integer)
            mvarevref = value
        End Set
    End Property

    ''' <summary>
    ''' The JSON serializer omits Action_Order when it is 0 and fills in 0 when the property is
    ''' missing on read.
    ''' </summary>
    <System.ComponentModel.DefaultValue(0)>
    <Newtonsoft.Json.JsonPropertyAttribute(DefaultValueHandling:=Newtonsoft.Json.DefaultValueHandling.IgnoreAndPopulate)>
    Public Property Action_Order As Integer Implements Scheduler.Classes.EvAct_BASE.Action_Order
        Get
            Action_Order = mvaraction_order
        End Get
        Set(value As Integer)
            mvaraction_order = value
        End Set
    End Property


    ReadOnly Property Action_Type As ACTION_TYPE Implements EvAct_BASE.Action_Type
        Get
            Action_Type = Scheduler.Classes.ACTION_TYPE.ACTION_TIMER
        End Get
    End Property

    Public Property ActionAdvancedMode As Boolean Implements EvAct_BASE.ActionAdvancedMode
        Get
            ' Always reports advanced mode; the setter below discards whatever is assigned.
            Return True
        End Get
        Set(value As Boolean)

        End Set
    End Property

    ReadOnly Property ActionConfigured As Boolean Implements EvAct_BASE.ActionConfigured
        Get

            ' Starts as configured and each failed check turns it off, so all checks run and every
            ' failure is cumulative.
            Dim bResult As Boolean = True

            'Check to see if we have valid properties set
            If String.IsNullOrEmpty(Me.TimerName.Trim) Then
                ' TimerName never returns Nothing, so Trim is safe here; a name of only spaces,
                ' such as "   ", trims to empty and fails.
                bResult = False
            End If

            'Timer action
            If Not mvarTASet Then
                bResult = False
            End If

            ' Only for a ResetTo action is the outcome also copied into the ACTION_CONFIGURED bit
            ' of Misc.
            If mvarTASet = True And Me.mvarTA = TIMER_ACTION_TYPE.ResetTo Then

                Dim objTemp As New TimeSpan
                If Not TimeSpan.TryParse(TimerActionResetTo.ToString, objTemp) Then
                    bResult = False
                End If

                If bResult = True Then
                    Misc_Set(Classes.evActMISC.ACTION_CONFIGURED)
                Else
                    Misc_Clear(Classes.evActMISC.ACTION_CONFIGURED)
                End If

            End If


            Return bResult

        End Get
    End Property

    ''' <summary>
    ''' Builds and returns a string that is html for UI for the event actions.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function BuildUI(sUnique As String) As String Implements EvAct_BASE.BuildUI
        ' Errors are logged to the monitor and appended to the returned HTML instead of being
        ' thrown, so the page still renders.
        Dim stb As New StringBuilder
        Const sFunc As String = "Build UI"

        Try

            'timer name
            stb.Append(BuildTimerNameSelect(sUnique) & vbCrLf)


            ' The action dropdown and value picker are emitted only when at least one timer
            ' exists; otherwise only the name section is returned.
            Dim tNames() As Classes.clsTIMER = Global_Vars2.EventManager.GetTimers()
            If tNames IsNot Nothing AndAlso tNames.Count > 0 Then

                'timer action
                stb.Append(BuildTimerActionSelect(sUnique) & vbCrLf)

                'Render the timer value, depends on the Timer operation
                If mvarTA = TIMER_ACTION_TYPE.ResetTo Then

                    'put out the value
                    stb.Append("Time value: ")

                    ' The "TimerValue" prefix is the same name ProcessPostUI matches when reading
                    ' the posted span back.
                    Dim valuePicker As clsJQuery.jqTimeSpanPicker = New clsJQuery.jqTimeSpanPicker("TimerValue" & sUnique, "", "Events", False)
                    ' Pre-fills the picker with the stored span so re-rendering after a post keeps
                    ' the user's value.
                    valuePicker.defaultTimeSpan = TimerActionResetTo
                    valuePicker.showDays = True
                    valuePicker.showSeconds = True
                    valuePicker.submitForm = True

                    stb.Append(valuePicker.Build & vbCrLf)


                End If

            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in (Timer Action)/" & sFunc & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in (Timer Action)/Build UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function

    'build the UI for the timer action
    Friend Function BuildTimerActionSelect(sUnique As String) As String

        ' The "TimerActionSelect" prefix is matched in ProcessPostUI, which turns the posted
        ' option value back into the enum.
        Dim dl As New clsJQuery.jqDropList("TimerActionSelect" & sUnique, "Events", True)

        ' With mvarTA still 0, a placeholder with value "0" is added and pre-selected; if "0" is
        ' posted back it fails IsDefined, so the action stays unset.
        If Not [Enum].IsDefined(GetType(TIMER_ACTION_TYPE), mvarTA) Then
            dl.AddItem("(Select Action)", "0", True)
        End If
        ' GetValues returns members in ascending value order, so the list reads Set, Restart,
        ' Stop, Resume. Each option's value is the member number, for example "3" for Stop.
        For Each ts As TIMER_ACTION_TYPE In [Enum].GetValues(GetType(TIMER_ACTION_TYPE)) ' timer action type
            Dim bSelect As Boolean = False
            If mvarTA = ts Then
                bSelect = True
            End If
            Select Case ts

                Case TIMER_ACTION_TYPE.ResetTo
                    dl.AddItem("Set Timer", Convert.ToInt32(ts).ToString, bSelect)
                Case TIMER_ACTION_TYPE.StartOrRestart
                    dl.AddItem("Restart Timer", Convert.ToInt32(ts).ToString, bSelect)
                Case TIMER_ACTION_TYPE.rResume
                    dl.AddItem("Resume Timer", Convert.ToInt32(ts).ToString, bSelect)
                Case TIMER_ACTION_TYPE.sStop
                    dl.AddItem("Stop Timer", Convert.ToInt32(ts).ToString, bSelect)
            End Select
        Next
        Return dl.Build
    End Function

    'build the UI for the list of timer names
    Friend Function BuildTimerNameSelect(sUnique As String) As String
        Dim t() As Classes.clsTIMER
        ' A SortedList keyed on the trimmed name yields alphabetical order. A second timer with
        ' the same trimmed name makes Add throw, which the empty Catch swallows, so each name is
        ' listed once.
        Dim Timers As New SortedList
        Dim bIsSel As Boolean = False
        Dim stb As New StringBuilder

        ' Normalises the stored name before the comparisons below call Trim on it.
        If TimerName Is Nothing Then TimerName = ""

        Try

            t = Global_Vars2.EventManager.GetTimers()
            If t IsNot Nothing AndAlso t.Count > 0 Then

                'build the list of timers for the timer name list otherwise we may get a blank entry
                'get only timers with names
                For Each timer As Classes.clsTIMER In t ' the list of device names
                    If timer Is Nothing = False Then
                        Try

                            Timers.Add(timer.TimerName.Trim, timer.TimerName.Trim)

                            ' Marks that the stored name matches a listed timer exactly after
                            ' trimming, which decides whether the placeholder entry is needed.
                            If mvarTName IsNot Nothing AndAlso timer.TimerName.Trim = TimerName.Trim Then
                                bIsSel = True
                            End If
                        Catch
                        End Try
                    End If
                Next

            End If

            ' The overlay is appended whether or not any timers exist.
            stb.Append(Web_UI_Util.TimerOverlay(sUnique, TimerName, "events", False))

            If Timers.Count > 0 Then

                'timer name select dropdown
                stb.Append("Timer:")
                Dim dl As New clsJQuery.jqDropList("TimerNameSelect" & sUnique, "Events", True)

                ' The placeholder's value is empty; ProcessPostUI ignores empty names, so posting
                ' it leaves the stored timer unchanged.
                If Not bIsSel Then
                    dl.AddItem("(Select A Timer)", "", True)
                End If
                Dim cTName As String = ""
                For x = 0 To Timers.Count - 1
                    'build the name list from the device names array
                    cTName = CType(Timers.GetByIndex(x), String)

                    If StringIsNullOrEmpty(cTName) = False Then
                        ' The pre-selected entry is found by a case-insensitive comparison of
                        ' trimmed names.
                        If bIsSel And cTName.Trim.ToLower = TimerName.Trim.ToLower Then
                            dl.AddItem(cTName, cTName, True)
                        Else
                            dl.AddItem(cTName, cTName, False)
                        End If
                    End If
                Next

                stb.Append(dl.Build)

            End If
        Catch ex As Exception
            stb.Append("Error building Timer UI: " & ex.Message)
        End Try
        Return stb.ToString
    End Function


#Region "Post back Processing - Fill in this trigger class object based on the string passed by the browser page"

    ''' <summary>
    ''' Processes the post form data which is passed in as a name value list which is a serialized array
    ''' </summary>
    ''' <param name="Data">The form data as: n=v&n=v&n=v</param>
    ''' <param name="ActionID">The ID of the action that the HTML was built for.</param>
    ''' <returns>String - html to be displayed after processing is complete.  If "" is returned then
    '''          no messages will be displayed to the user.  If html is returned then it is reloaded in the INFO UI.</returns>
    ''' <remarks></remarks>
    Friend Function ProcessPostUI(Data As String, ActionID As Integer) As String Implements EvAct_BASE.ProcessPostUI


        ' An empty post produces no message, which the caller takes as nothing to display.
        If StringIsNullOrEmpty(Data) Then Return ""

        Dim parts As Specialized.NameValueCollection
        Dim sb As New StringBuilder
        Dim sName As String
        Dim sTemp As String
        Dim eWebCtlInfo As eventsPageBuilder.EventWebControlInfo
        Dim newtimername As Boolean = True
        Dim NameForNewTimer As String = ""
        Dim TimerNameUsed As Boolean = False
        Dim timerselect As String = ""
        Dim newtimertimer As String = ""
        Dim SaveTimer As Boolean = False

        Try

            ' ParseQueryString URL-decodes the pairs; a key posted more than once comes back as
            ' one comma-joined value.
            parts = System.Web.HttpUtility.ParseQueryString(Data)

            If parts IsNot Nothing AndAlso parts.Count > 0 Then

                For idx = 0 To parts.Count - 1

                    sName = parts.GetKey(idx)
                    sTemp = parts(sName).Trim
                    'handle null
                    If sTemp Is Nothing Then sTemp = ""

                    If StringIsNullOrEmpty(sName) = False Then
                        'Ignore the ID of the event
                        If sName.Trim <> "id" Then


                            ' Decodes the control name into its base name and owning action ID, so
                            ' that controls belonging to other actions on the same page are
                            ' skipped.
                            eWebCtlInfo = eventsPageBuilder.Util_Get_Control_Info(sName.Trim)

                            If eWebCtlInfo.Decoded = True Then

                                'Check if the action ID matches for this group of stuff
                                If eWebCtlInfo.TriggerORActionID = ActionID Then

                                    Select Case eWebCtlInfo.Name_or_ID

                                        Case "SaveTimers"

                                            SaveTimer = True

                                        Case "TimerActionSelect"

                                            If Not StringIsNullOrEmpty(sTemp) Then

                                                ' The flag is cleared before validating. A value
                                                ' that is not numeric or out of range, such as "7",
                                                ' keeps the old mvarTA but leaves the action
                                                ' unconfigured. A value such as "3" is stored as
                                                ' sStop.
                                                mvarTASet = False

                                                If IsNumeric(sTemp.Trim) Then
                                                    Dim iTemp As Integer
                                                    Try
                                                        iTemp = CType(Val(sTemp.Trim), Integer)
                                                    Catch ex As Exception
                                                        iTemp = -1
                                                    End Try
                                                    If [Enum].IsDefined(GetType(TIMER_ACTION_TYPE), iTemp) Then
                                                        ' Option Strict Off lets the Integer convert
                                                        ' implicitly to the enum; IsDefined above has
                                                        ' already limited it to 1 to 4.
                                                        Me.mvarTA = iTemp
                                                        mvarTASet = True
                                                    End If
                                                End If

                                            End If

                                        Case "TimerValue"

                                            If Not StringIsNullOrEmpty(sTemp.Trim) Then

                                                ' TryParse writes into a local first, so an
                                                ' unreadable value keeps the stored span. A value
                                                ' such as "1.02:03:04" reads as 1 day, 2 hours, 3
                                                ' minutes and 4 seconds.
                                                Dim tsValue As TimeSpan
                                                If TimeSpan.TryParse(sTemp.Trim, tsValue) = True Then

                                                    TimerActionResetTo = tsValue
                                                    mvarTimeSpanSet = True

                                                Else

                                                    mvarTimeSpanSet = False
                                                    ' The raw value is HTML-encoded because the message
                                                    ' is returned as HTML.
                                                    sb.Append("The timer timespan value " & System.Web.HttpUtility.HtmlEncode(sTemp) & " was not understood.")

                                                End If

                                            End If


                                        ' Two dropdowns share this handling but fill different
                                        ' locals: TimerNameSelect fills timerselect and
                                        ' TimerNameSelectTOO fills newtimertimer. Which one wins
                                        ' is decided after the loop.
                                        Case "TimerNameSelect", "TimerNameSelectTOO" 'timer name

                                            ' Values containing "(" are rejected. TimerNameUsed
                                            ' blocks selection only for keys that come after a
                                            ' successful NewTimer in the posted order.
                                            If Not StringIsNullOrEmpty(sTemp.Trim) AndAlso Not sTemp.Contains("(") AndAlso Not TimerNameUsed Then

                                                Dim t As clsTIMER = Nothing
                                                Try
                                                    ' A failing lookup is treated the same as an unknown
                                                    ' name, and the name is taken from the timer object
                                                    ' rather than from the posted text.
                                                    t = Global_Vars2.EventManager.TimerGet(sTemp.Trim)
                                                Catch ex As Exception
                                                    t = Nothing
                                                End Try

                                                If t IsNot Nothing Then
                                                    'Assign this timername to my local var
                                                    If eWebCtlInfo.Name_or_ID = "TimerNameSelect" Then
                                                        timerselect = t.TimerName
                                                    Else
                                                        newtimertimer = t.TimerName
                                                    End If

                                                End If

                                            End If

                                        Case "TimerRename" 'Rename existing timer

                                            If Not StringIsNullOrEmpty(sTemp.Trim) AndAlso Not sTemp.Contains("(") Then
                                                ' Only recorded here; the rename is applied after
                                                ' the loop, once the target timer has been chosen.
                                                NameForNewTimer = sTemp
                                            End If


                                        Case "NewTimer" 'Create a new timer

                                            If Not StringIsNullOrEmpty(sTemp.Trim) AndAlso Not sTemp.Contains("(") Then

                                                ' Cleared as soon as a name is posted, so a post
                                                ' carrying both NewTimer and TimerRename creates the
                                                ' timer but skips the rename step.
                                                newtimername = False 'flag we are adding a timer so we don't create one not named

                                                Try
                                                    If Global_Vars2.EventManager.TimerExists(sTemp.Trim) = True Then
                                                        ' An existing name leaves TimerName unchanged and
                                                        ' only adds a message.
                                                        sb.Append("The new timer name provided (" & System.Web.HttpUtility.HtmlEncode(sTemp.Trim) & ") already exists as a timer.  Please choose another.")
                                                    Else
                                                        Dim newTimer As New Classes.clsTIMER(sTemp.Trim)
                                                        If Global_Vars2.EventManager.AddTimer(newTimer) = True Then
                                                            ' Binds this action to the new timer immediately,
                                                            ' and TimerNameUsed then stops later dropdown keys
                                                            ' from overriding it.
                                                            Me.TimerName = newTimer.TimerName
                                                            TimerNameUsed = True
                                                        Else
                                                            sb.Append("Failed to add the new timer to the system.  Please try again.")
                                                        End If
                                                    End If
                                                Catch ex As Exception
                                                End Try

                                            End If
                                    End Select

                                End If 'action id = event id

                            End If 'decoded ok

                        End If 'its not id

                    End If 'parts(0) not null

                Next

                'Select the timer to work on name
                'If saving then we default to the timer name selected in the timer name dropdownlist because that is the
                'change that was made and we need to default display to it
                If SaveTimer = True And Not String.IsNullOrEmpty(newtimertimer) Then
                    ' Precedence example: if SaveTimers is posted with TimerNameSelectTOO "B" and
                    ' TimerNameSelect "A", TimerName becomes "B"; without SaveTimers it becomes
                    ' "A".
                    Me.TimerName = newtimertimer
                ElseIf Not String.IsNullOrEmpty(timerselect) Then
                    Me.TimerName = timerselect
                End If

                'Create new timer
                If newtimername Then
                    ' The rename targets the timer chosen just above. When no timer is bound
                    ' (TimerName is empty), nothing happens and no message is given.
                    If Not StringIsNullOrEmpty(NameForNewTimer) Then
                        Try


                            If Global_Vars2.EventManager.TimerExists(NameForNewTimer.Trim) = True Then
                                sb.Append("The timer name " & System.Web.HttpUtility.HtmlEncode(NameForNewTimer.Trim) & " already exists.  Please choose another.")
                            Else
                                Dim oldname As String = ""

                                If mvarTName IsNot Nothing Then
                                    oldname = Me.TimerName
                                    If Not StringIsNullOrEmpty(oldname) Then
                                        ' After renaming, the action is re-bound by looking up the
                                        ' new name, so TimerName follows the timer; if the lookup
                                        ' finds nothing, TimerName keeps the old name.
                                        Global_Vars2.EventManager.TimerRename(oldname.Trim, NameForNewTimer.Trim)
                                        'Reassign this trigger to the new name
                                        Dim t As Classes.clsTIMER = Nothing
                                        Try
                                            t = Global_Vars2.EventManager.TimerGet(NameForNewTimer.Trim)
                                        Catch ex As Exception
                                            t = Nothing
                                        End Try

                                        If t IsNot Nothing Then
                                            Me.TimerName = t.TimerName.Trim
                                        End If
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            sb.Append("Exception processing timer rename: " & ex.Message)
                        End Try

                    End If
                End If

            End If

        Catch ex As Exception
            sb.Append("Error processing timer action UI post: " & ex.Message)
        End Try
        ' Accumulated messages from every step are returned together.
        Return sb.ToString

    End Function

#End Region

    Public Function FormatUIBS() As String Implements EvAct_BASE.FormatUIBS
        ' Both interface members produce the same description.
        Return FormatUI()
    End Function

    Friend Function FormatUI() As String Implements EvAct_BASE.FormatUI
        Dim stb As New StringBuilder

        Const sFunc As String = "Format UI"

        Try

            ' An unset action (0) matches no Case, so the description is an empty string.
            Select Case Me.TimerAction

                Case TIMER_ACTION_TYPE.StartOrRestart
                    stb.Append("Start Timer " & TimerName)

                Case TIMER_ACTION_TYPE.sStop
                    stb.Append("Stop Timer " & TimerName)

                Case TIMER_ACTION_TYPE.rResume
                    stb.Append("Resume Timer " & TimerName)

                Case TIMER_ACTION_TYPE.ResetTo
                    ' Only ResetTo includes the time value, formatted by the shared utility.
                    stb.Append("Set Timer " & TimerName & " to time " & Global_Utils.FormatTimeSpan(TimerActionResetTo, True, True, True))

            End Select

        Catch ex As Exception
            WriteMon("Error", "Exception in (Timer Action)/" & sFunc & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
            stb.Append("Exception in (Timer Action)/Format UI: " & ex.Message)
        End Try

        Return stb.ToString

    End Function


    Public Property TimerName As String
        Get
            ' Reads normalise Nothing or empty to "" so callers can Trim and compare without
            ' checks.
            If StringIsNullOrEmpty(mvarTName) Then Return "" Else Return mvarTName
        End Get
        Set(value As String)
            If StringIsNullOrEmpty(value) Then value = ""
            mvarTName = value
        End Set
    End Property

    ''' <summary>
    ''' Get/Set the action type - ACTION_TIMER
    ''' </summary>
    ''' <value>TIMER_ACTION_TYPE</value>
    Public Property TimerAction As TIMER_ACTION_TYPE

        Get
            TimerAction = mvarTA
        End Get

        Set(value As TIMER_ACTION_TYPE)
            ' Any value is stored, but only a defined member marks the action as set; an undefined
            ' value does not itself set the flag.
            If [Enum].IsDefined(GetType(TIMER_ACTION_TYPE), value) Then mvarTASet = True
            mvarTA = value
        End Set

    End Property

    ''' <summary>
    ''' The numbers are posted as the dropdown's option values and held in the stored action, with 0
    ''' left free as the unset default, so renumbering would change how existing actions read back.
    ''' </summary>
    <Serializable()>
    Public Enum TIMER_ACTION_TYPE
        ResetTo = 1
        StartOrRestart = 2
        sStop = 3
        rResume = 4
    End Enum

End Class
End Namespace
