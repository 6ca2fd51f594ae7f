' Implements three event trigger kinds behind the EvTrig_BASE interface: a recurring timer, a
' manual trigger and a trigger driven by group conditions. Each class keeps its own group ID,
' event reference, subtype and misc bit flags, and reading TriggerConfigured recomputes the
' TRIGGER_CONFIGURED bit each time. For the recurring trigger, BuildUI emits a time-span picker,
' ProcessPostUI decodes the posted picker key to set RecurringInterval, FormatUI describes the
' setting, and TriggerTrue compares the given time against Recurring_Last under a lock and records
' each firing. The manual trigger's TriggerTrue returns False, and the group-conditions trigger
' passes its event to CheckGlobalConditions.
Imports System.Text
Imports Scheduler.clsJQuery
Imports Newtonsoft.Json
Imports System.Web

Namespace Classes


#Region "Specific Trigger Types"


    ''' <summary>
    ''' Timer-based trigger: the subtype chooses plain interval mode, top-of-hour aligned mode, or
    ''' aligned once-per-hour mode, and TriggerTrue decides firing from RecurringInterval,
    ''' Recurring_Last and the two alignment flags.
    ''' </summary>
    <Serializable>
    Public Class EvTrig_RECURRING
        Implements EvTrig_BASE

        ''' <summary>
        ''' Null is stored and returned as an empty string, so callers never receive Nothing from
        ''' this property.
        ''' </summary>
        <JsonIgnore>
        Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
            Get
                If (mvarMessage Is Nothing) Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(value As String)
                If (value Is Nothing) Then
                    mvarMessage = ""
                Else
                    mvarMessage = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns False for any trigger number.
        ''' </summary>
        Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Return True
            End Get
        End Property

        Public Property TriggerSubType As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTriggerSubType
            End Get
            Set(value As Integer)

                mvarTriggerSubType = value
                ' Subtype 1 clears both flags, 2 aligns to the top of the hour, and 3 also limits
                ' firing to once per hour; any other value is stored but leaves Reference_Hour and
                ' Once_Per_Hour unchanged, so TriggerTrue keeps the previous alignment behaviour.
                Select Case value
                    Case 1
                        Reference_Hour = False
                        Once_Per_Hour = False
                    Case 2
                        Reference_Hour = True
                        Once_Per_Hour = False
                    Case 3
                        Reference_Hour = True
                        Once_Per_Hour = True
                    Case Else
                End Select
            End Set
        End Property
        ''' <summary>
        ''' Matches the three subtype cases handled by the TriggerSubType setter and by
        ''' SubTriggerName.
        ''' </summary>
        Public ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                Return 3
            End Get
        End Property

        Public ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
            Get
                ' Passing -1 makes the indexed overload describe the currently selected subtype.
                Return SubTriggerName(-1)
            End Get
        End Property
        Public ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                Dim Answer As String = ""
                ' When mvarCondition is True no subtype name is given.
                If mvarCondition = True Then
                    Return ""
                Else
                    Dim sTemp As Integer
                    ' A negative index means the current subtype; any other value names that
                    ' subtype, and unknown values fall to the empty string.
                    If iSubTrig < 0 Then
                        sTemp = mvarTriggerSubType
                    Else
                        sTemp = iSubTrig
                    End If
                    Select Case sTemp
                        Case Enums.RecurringTriggerTypes.tstRecurring : Return "The Event Will Automatically Trigger Every..."
                        Case Enums.RecurringTriggerTypes.EveryHourRefTop : Return "The Event Will Automatically Trigger from the Top of the Hour Every..."
                        Case Enums.RecurringTriggerTypes.OncePerHourStartingAt : Return "The Event Will Automatically Trigger Once per Hour from the Top of the Hour at..."
                        Case Else : Return ""
                    End Select
                End If
                Return Answer
            End Get

        End Property

        ''' <summary>
        ''' Tells if the trigger is ready to trigger.  Trigger must be configured 
        ''' in order for the event to work.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                Dim Answer As Boolean = False
                ' Starts from whether an interval has been assigned through RecurringInterval and
                ' not since cleared by a failed parse in ProcessPostUI.
                Answer = RecurrIntervalSet
                ' Only subtype 1 rejects a zero interval; subtypes 2 and 3 accept 0:00:00, which
                ' TriggerTrue then treats as firing at minute 0, second 0 of each hour.
                If Answer = True Then
                    'Also check the value
                    If mvarTriggerSubType = 1 Then
                        'Make sure it is okay
                        If RecurringInterval.TotalSeconds = 0 Then Answer = False
                    End If
                End If
                ' A negative subtype makes the trigger unconfigured even when a valid interval is
                ' set.
                If mvarTriggerSubType < 0 Then Answer = False

                'Update our trigger misc status
                If Answer = True Then
                    ' Reading this property has a side effect: it keeps the TRIGGER_CONFIGURED bit
                    ' in iTrigMisc in step with the answer, so the bit reflects the most recent
                    ' read.
                    Me.Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Me.Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If

                Return Answer
            End Get
        End Property

        ''' <summary>
        ''' Returns the name of the trigger
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
            Get
                Return "A Recurring Trigger Happens"
            End Get
        End Property

        ''' <summary>
        ''' With DefaultValue 0 and IgnoreAndPopulate, Json.NET omits a group ID of 0 when writing
        ''' and fills in 0 when the property is missing on reading.
        ''' </summary>
        <ComponentModel.DefaultValue(0)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property TriggerGroupID() As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(value As Short)
                mvarTriggerGroupID = value
            End Set
        End Property
        Public Property evRef As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarRef
            End Get
            Set(value As Integer)
                mvarRef = value
            End Set
        End Property

        Public ReadOnly Property TriggerType() As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_RECURRING
            End Get
        End Property

        ''' <summary>
        ''' Special Variables for holding information about the trigger.
        ''' </summary>
        ''' <remarks></remarks>
        <JsonIgnore>
        Public Property iTrigMisc As UInteger Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(value As UInteger)
                mvarTrigMISC = value
            End Set
        End Property

        ''' <summary>
        ''' True when any bit of CheckMisc is set in the stored flags; with a multi-bit mask a
        ''' single overlapping bit is enough.
        ''' </summary>
        Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            If mvarTrigMISC And (CheckMisc) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Bitwise Or turns on the given bits and leaves all others; setting an already set bit
        ''' changes nothing.
        ''' </summary>
        Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = (mvarTrigMISC Or Misc)
        End Sub
        ''' <summary>
        ''' And Not clears only the given bits.
        ''' </summary>
        Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            mvarTrigMISC = (mvarTrigMISC And (Not Misc))
        End Sub

        Private mvarMessage As String = "" 'local copy
        Private mvarRef As Integer 'local copy
        Private mvarCondition As Boolean 'local copy
        ''' <summary>
        ''' Meaningful values are 1 to 3; a negative value marks the trigger unconfigured.
        ''' </summary>
        Private mvarTriggerSubType As Integer
        Private mvarTrigMISC As UInteger 'persistent variables to help with something?
        Private mvarTriggerGroupID As Short  'Holds the group ID for the trigger
        Public mvarRI As TimeSpan
        ''' <summary>
        ''' Whole seconds whenever written through the RecurringInterval setter, which rounds away
        ''' milliseconds.
        ''' </summary>
        Private mvarRecurringInterval As TimeSpan
        ''' <summary>
        ''' Set True by the RecurringInterval setter and False after a badly formatted posted value;
        ''' TriggerConfigured and TriggerTrue both require it.
        ''' </summary>
        Private RecurrIntervalSet As Boolean = False
        ''' <summary>
        ''' Time of the last firing; Date.MinValue means no firing yet, which TriggerTrue replaces
        ''' with a time far in the past.
        ''' </summary>
        Public Recurring_Last As DateTime = Date.MinValue
        Private mvarPaused As Boolean = False
        ''' <summary>
        ''' Derived from the subtype by the TriggerSubType setter; True makes TriggerTrue match the
        ''' clock's minute and second rather than only elapsed time.
        ''' </summary>
        Public Reference_Hour As Boolean = False
        ''' <summary>
        ''' Derived from the subtype; True requires at least 3600 seconds since the last firing and
        ''' a single matching minute and second per hour.
        ''' </summary>
        Public Once_Per_Hour As Boolean = False

        ''' <summary>
        ''' Builds the user interface section for configuring the trigger
        ''' </summary>
        ''' <param name="sUnique">A unique ID for the control (generated by the calling function) to help with processing the post-back of the item.</param>
        ''' <returns>Returns a HTML string containing the text of the text box for the user interface.</returns>
        ''' <remarks></remarks>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Dim sb As New StringBuilder
            ' The picker's name is "RecurringInterval" followed by sUnique, and ProcessPostUI
            ' accepts only keys that decode to that name, so both must change together; the picker
            ' shows the current interval as its default.
            Try
                'Do the Timespan picker
                Dim RecurringPicker As New clsJQuery.jqTimeSpanPicker("RecurringInterval" & sUnique, "", "Events", False)
                RecurringPicker.showSeconds = True
                RecurringPicker.showDays = False
                RecurringPicker.defaultTimeSpan = RecurringInterval
                RecurringPicker.width = 3
                RecurringPicker.submitForm = True
                sb.Append(RecurringPicker.Build)

            Catch ex As Exception
                ' Errors are returned inside the HTML text instead of being thrown to the page
                ' builder.
                sb.Append("Exception building UI for recurring trigger: " & ex.Message)
            End Try
            Return sb.ToString

        End Function
        Friend Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
            ' Nothing posted means nothing to report.
            If StringIsNullOrEmpty(Data) Then Return ""

            Dim sReturn As New StringBuilder
            Try
                'Parses the collection of the POST data.
                Dim collection As Specialized.NameValueCollection
                ' The posted body is parsed as URL-encoded name/value pairs.
                collection = HttpUtility.ParseQueryString(Data)
                If Not collection Is Nothing Then
                    If collection.Count > 0 Then
                        Dim sKey, sVal As String
                        Dim ctrlData As eventsPageBuilder.EventWebControlInfo
                        For x = 0 To collection.Count - 1
                            sKey = collection.GetKey(x)
                            sVal = collection.Item(sKey).Trim
                            ' The "id" key and keys without a name carry no trigger setting and
                            ' are skipped.
                            If StringIsNullOrEmpty(sKey) OrElse sKey.Trim = "id" Then
                                'do nothing for this one
                            Else
                                ' The control key is decoded back into group ID, trigger or action
                                ' ID and control name.
                                ctrlData = eventsPageBuilder.Util_Get_Control_Info(sKey.Trim)
                                ' A value is applied only when the key decodes and belongs to this
                                ' trigger group, to this TriggerID and to the interval picker, so
                                ' posts for other triggers on the same page are ignored.
                                If ctrlData.Decoded = True AndAlso _
                                        (ctrlData.EventTriggerGroupID = mvarTriggerGroupID And _
                                        ctrlData.TriggerORActionID = TriggerID) AndAlso _
                                        ctrlData.Name_or_ID = "RecurringInterval" Then
                                    'Process this data
                                    If StringIsNullOrEmpty(sVal) = False Then
                                        ' An empty value is never parsed, so the previous interval
                                        ' and its set flag stay as they were.
                                        Try
                                            ' VB passes the property ByRef by copying the result
                                            ' back through the setter after TryParse returns, so
                                            ' even a failed parse stores TimeSpan.Zero and sets
                                            ' RecurrIntervalSet True; the branch below must
                                            ' therefore clear the flag afterwards.
                                            If Not TimeSpan.TryParse(sVal.Trim, RecurringInterval) Then
                                                'doesn't parse correctly
                                                Me.RecurrIntervalSet = False
                                                sReturn.Append("Timespan value of " & sVal & " is not formatted properly.")
                                                ' Clearing the last firing time makes TriggerTrue
                                                ' seed it again once a valid interval is entered.
                                                Me.Recurring_Last = Date.MinValue
                                            End If
                                        Catch ex As Exception
                                            ' Parse errors are collected in the returned text so
                                            ' the caller can show them.
                                            sReturn.Append("Exception parsing the value entered (" & sVal & "): " & ex.Message)
                                        End Try
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Catch
            End Try
            ' An empty result means every matching value was accepted; any exception from the
            ' outer block is discarded and whatever messages were collected are returned.
            Return sReturn.ToString

        End Function

        ''' <summary>
        ''' Formats the configured trigger data for display.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
            ' Builds a sentence describing the interval according to the subtype; subtypes outside
            ' 1 to 3 produce an empty string.
            Dim sRtn As New System.Text.StringBuilder

            Try
                ' Days are not shown, matching the picker, which also hides days.
                Dim sRecurringInt As String = FormatTimeSpan(RecurringInterval, True, True, False)
                Select Case mvarTriggerSubType
                    Case 1
                        sRtn.Append("The event will automatically trigger every " & sRecurringInt)

                    Case 2
                        ' A zero interval in subtype 2 is described as once per hour, which is how
                        ' TriggerTrue treats it.
                        If RecurringInterval.TotalSeconds = 0 Then
                            'Warning conditino.
                            sRtn.Append("The event will automatically trigger from the top of the hour every hour.")
                        ElseIf RecurringInterval.Hours = 0 Then
                            'this sets it to trigger every xx minutes starting at the top of the hour
                            sRtn.Append("The event will automatically trigger from the top of the hour every " & sRecurringInt)
                        Else
                            'this sets it to trigger every xx hours and minutes, or y:yy after the top of the hour
                            Dim iHours As Integer = RecurringInterval.Hours
                            ' Keeps only the minutes and seconds past the whole hours, dropping
                            ' hours and days.
                            Dim TSAfterTop As New TimeSpan(0, RecurringInterval.Minutes, RecurringInterval.Seconds)
                            sRtn.Append("The event will automatically trigger every ")
                            ' Leftover minutes or seconds round the hour count up: 2:15:00 gives
                            ' Hours 2 plus 1, so the text reads every 3 hours at 15 minutes after
                            ' the hour, while 1:00:00 stays at 1 and reads every hour at zero
                            ' after the hour.
                            If TSAfterTop.TotalSeconds > 0 Then iHours += 1
                            ' One hour reads "hour" and two hours read "other hour"; larger counts
                            ' are written as a number.
                            If iHours = 1 Then
                                sRtn.Append("hour at ")
                            ElseIf iHours = 2 Then
                                sRtn.Append("other hour at ")
                            Else
                                sRtn.Append(iHours.ToString & " hours at ")
                            End If
                            sRtn.Append(FormatTimeSpan(TSAfterTop, True, True, False))
                            sRtn.Append(" after the hour.")
                        End If

                    Case 3
                        ' Without an hours part, the minutes and seconds are the fixed point after
                        ' each hour at which TriggerTrue fires in subtype 3.
                        If RecurringInterval.Hours = 0 Then
                            'this sets it to trigger every xx minutes after the hour
                            sRtn.Append("The event will automatically trigger once every " & sRecurringInt & " after the hour.")
                        Else
                            'this sets it to trigger every xx hours and minutes, or y:yy after the top of the hour
                            Dim iHours As Integer = RecurringInterval.Hours
                            Dim TSAfterTop As New TimeSpan(0, RecurringInterval.Minutes, RecurringInterval.Seconds)
                            sRtn.Append("The event will automatically trigger once every ")
                            ' Same rounding as subtype 2: 1:05:00 gives 2 and reads every other
                            ' hour at 5 minutes after the hour.
                            If TSAfterTop.TotalSeconds > 0 Then iHours += 1
                            If iHours = 1 Then
                                sRtn.Append("hour at ")
                            ElseIf iHours = 2 Then
                                sRtn.Append("other hour at ")
                            Else
                                sRtn.Append(iHours.ToString & " hours at ")
                            End If
                            sRtn.Append(FormatTimeSpan(TSAfterTop, True, True, False))
                            sRtn.Append(" after the hour.")
                        End If

                End Select

            Catch ex As Exception
                ' Formatting errors appear in the returned description rather than being thrown.
                sRtn.Append("Exception formatting display of recurring trigger: " & ex.Message)
            End Try
            Return sRtn.ToString

        End Function

        ''' <summary>
        ''' The getter returns False and the setter discards its value, so deserialized or assigned
        ''' values never change the result.
        ''' </summary>
        <ComponentModel.DefaultValue(False)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Condition As Boolean Implements EvTrig_BASE.Condition
            Get
                Return False
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property

        ''' <summary>
        ''' Formats the stored interval in the same style as FormatUI, without days.
        ''' </summary>
        Public Function RecurringimeSpanFormatted() As String
            Try
                Return FormatTimeSpan(mvarRecurringInterval, True, True, False)
            Catch ex As Exception

            End Try
        End Function
        ''' <summary>
        ''' Returns the same value as the RecurringInterval getter.
        ''' </summary>
        Public Function GetRecurringInterval() As TimeSpan
            Return mvarRecurringInterval
        End Function
        Public Property RecurringInterval() As TimeSpan
            Get
                Return mvarRecurringInterval
            End Get
            Set(ByVal value As TimeSpan)
                ' Any fractional second is rounded with CInt to whole seconds: 90.6 seconds
                ' becomes 0:01:31, so stored intervals compare cleanly against whole-second clock
                ' values.
                If value.Milliseconds > 0 Then
                    value = New TimeSpan(0, 0, CInt(value.TotalSeconds))
                End If
                mvarRecurringInterval = value
                ' Any assignment through this setter, including TimeSpan.Zero, marks the interval
                ' as set.
                RecurrIntervalSet = True
            End Set
        End Property
        ''' <summary>
        ''' Returns True when TimeVal is a firing moment for this trigger, and in that case records
        ''' TimeVal as the new last firing time.
        ''' </summary>
        Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean
            'checks if trigger is true

            If TriggerTrueRecurringLock Is Nothing Then TriggerTrueRecurringLock = New Object
            ' The lock makes the elapsed-time check and the update of Recurring_Last one step per
            ' trigger instance, so concurrent callers cannot both fire for the same interval.
            SyncLock TriggerTrueRecurringLock
                ' TriggerConfigured also refreshes the TRIGGER_CONFIGURED bit here.
                If Not TriggerConfigured Then Return False

                Dim e As EventClass   'THIS IS POSSIBLY NOTHING 
                'Need to safeload it for triggers, conditions, and actions
                Try
                    ' Any exception from the lookup is treated as no event.
                    e = EventManager.GetEvent(evRef) 'This object should not be messed with.
                Catch ex As Exception
                    e = Nothing  'bounds error.
                End Try

                ' While gCatchingUp is set, only events with the INCLUDE_PF flag may fire; others
                ' return False.
                If gCatchingUp Then
                    If e Is Nothing Then
                        Return False
                    Else
                        If Not e.MiscCheck(evMISC.INCLUDE_PF) Then Return False
                    End If
                End If

                If e Is Nothing Then Return False

                If RecurrIntervalSet = False Then Return False


                Dim tsElapsed As TimeSpan
                ' On the first run the last firing time is seeded at now minus the interval in
                ' days plus 365.25 days, so the first elapsed time is well above the interval; a
                ' one-hour interval seeds about 365.29 days back.
                Try
                    'Default the last triger value to the date that's perhaps a year older than the interval.
                    'so it doesn't cause issues with the first time an event is triggered and executed.
                    If Recurring_Last = Date.MinValue Then Recurring_Last = Now.AddDays((RecurringInterval.TotalDays + 365.25) * -1)
                    ' Elapsed time is rounded to whole seconds; a span beyond the Integer range of
                    ' seconds, about 68 years, throws and is handled below.
                    tsElapsed = New TimeSpan(0, 0, CInt(TimeVal.Subtract(Recurring_Last).TotalSeconds))
                Catch ex As Exception
                    ' The failure is logged and the trigger does not fire.
                    WriteMon("Error", "Exception calculating the last time the event was triggered for the recurring trigger: Event " & EventName(e) & ", Ex=" & ex.Message, "", 0, "HomeSeer", 0, True)
                    Return False
                End Try

                ' Fewer seconds than the interval since the last firing means not yet; for example
                ' with 900 seconds, 899 seconds elapsed returns False.
                If tsElapsed.TotalSeconds < RecurringInterval.TotalSeconds Then
                    Return False
                Else

                    'Don't alllow the trigger elapsed more than once per hour if desired
                    If Once_Per_Hour Then
                        ' In once-per-hour mode a full hour must also have passed, even when the
                        ' interval is shorter.
                        If tsElapsed.TotalSeconds < 3600 Then
                            Return False
                        End If
                    End If

                    If Reference_Hour Then
                        ' Subtype 3 fires only when the clock's minute and second equal the
                        ' interval's minutes and seconds, ignoring its hours: an interval of
                        ' 0:20:30 fires at xx:20:30.
                        If Once_Per_Hour Then
                            'This affirms that the event will trigger once per hour,
                            'and it must be at xx:yy:zz past the hour.
                            If TimeVal.Minute <> RecurringInterval.Minutes Then
                                Return False
                            Else
                                If TimeVal.Second = RecurringInterval.Seconds Then
                                    'all is well in the world.
                                Else
                                    'Second is not correct, can't be right.
                                    Return False
                                End If
                            End If
                        Else
                            ' Subtype 2 counts how many whole intervals fit in one hour to list
                            ' the aligned firing points.
                            Dim iNumTriggers As Integer
                            Try
                                If RecurringInterval.TotalSeconds = 0 Then
                                    iNumTriggers = 0
                                Else
                                    ' 3600 divided by the interval in seconds, truncated: 900
                                    ' seconds gives 4, while 5400 seconds gives 0.
                                    iNumTriggers = CInt(Fix(3600 / CInt(RecurringInterval.TotalSeconds)))
                                End If
                            Catch ex As Exception
                                iNumTriggers = 0
                            End Try
                            ' Zero fits (zero or longer-than-an-hour intervals) fall back to
                            ' matching the interval's minute and second past the hour, as in
                            ' subtype 3.
                            If iNumTriggers < 1 Then
                                'Default in case variables don't work out.
                                If TimeVal.Minute <> RecurringInterval.Minutes Then
                                    'correct hour/minute isn't right, so not triggered
                                    Return False
                                Else
                                    If TimeVal.Second = RecurringInterval.Seconds Then
                                        'all is well in the world.
                                    Else
                                        'Second is not correct, can't be right.
                                        Return False
                                    End If
                                End If
                            Else
                                Dim iMin As Integer
                                Dim iSec As Integer
                                Dim tsSection As TimeSpan
                                Dim bRes As Boolean = False
                                ' Each multiple of the interval within the hour is a firing point;
                                ' TimeSpan normalizes overflow, so 0:07:30 times 2 gives minutes
                                ' 14 and seconds 60, which becomes 15:00, and 15 minutes times 4
                                ' gives 60 minutes, whose Minutes part is 0, matching the top of
                                ' the hour.
                                For ii = 1 To iNumTriggers
                                    iMin = RecurringInterval.Minutes * ii
                                    iSec = RecurringInterval.Seconds * ii
                                    tsSection = New TimeSpan(0, iMin, iSec)
                                    If TimeVal.Minute = tsSection.Minutes AndAlso TimeVal.Second = tsSection.Seconds Then
                                        bRes = True
                                        Exit For
                                    End If
                                Next
                                ' The clock matched none of the aligned points.
                                If bRes = False Then Return False
                            End If
                        End If
                    End If
                    'must be good to go!
                End If

                ' Recording the firing time means the next firing needs another full interval from
                ' TimeVal.
                Recurring_Last = TimeVal
                Return True
            End SyncLock
        End Function
        ''' <summary>
        ''' Instance field, so each trigger locks independently of the others.
        ''' </summary>
        Private TriggerTrueRecurringLock As New Object
        ''' <summary>
        ''' Lets a caller restart the interval from a chosen time without firing; passing
        ''' Date.MinValue makes TriggerTrue seed the time again.
        ''' </summary>
        Public Sub TriggerReset(TimeVal As Date)
            'Changes the last-triggered time to the given time.
            'This resets the trigger for the next round.
            Recurring_Last = TimeVal
        End Sub
    End Class

    ''' <summary>
    ''' Trigger type with no time or configuration; it reports itself configured and its TriggerTrue
    ''' returns False.
    ''' </summary>
    <Serializable>
    Public Class EvTrig_MANUAL
        Implements EvTrig_BASE

        <JsonIgnore>
        Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
            Get
                If (mvarMessage Is Nothing) Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(value As String)
                If (value Is Nothing) Then
                    mvarMessage = ""
                Else
                    mvarMessage = value
                End If
            End Set
        End Property

        Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Return True
            End Get
        End Property

        Public Property TriggerSubType As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTriggerSubType
            End Get
            Set(value As Integer)

                mvarTriggerSubType = value

            End Set
        End Property

        Public ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                ' No subtypes; SubTriggerName returns an empty string for any index.
                Return 0
            End Get
        End Property
        Public ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return SubTriggerName(-1)
            End Get
        End Property
        Public ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                ' Always configured, so reading this keeps the TRIGGER_CONFIGURED bit set.
                Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Return True
            End Get
        End Property

        Public ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
            Get
                Return "This Event Is Manually Triggered"
            End Get
        End Property

        <ComponentModel.DefaultValue(0)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property TriggerGroupID As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(value As Short)
                mvarTriggerGroupID = value
            End Set
        End Property
        Public Property evRef As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarRef
            End Get
            Set(value As Integer)
                mvarRef = value
            End Set
        End Property

        Public ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_MANUAL
            End Get
        End Property

        ''' <summary>
        ''' Special Variables for holding information about the trigger.
        ''' </summary>
        ''' <remarks></remarks>
        <JsonIgnore>
        Public Property iTrigMisc As UInteger Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(value As UInteger)
                mvarTrigMISC = value
            End Set
        End Property

        Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            If mvarTrigMISC And (CheckMisc) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = (mvarTrigMISC Or Misc)
        End Sub
        Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            mvarTrigMISC = (mvarTrigMISC And (Not Misc))
        End Sub

        Private mvarMessage As String = "" 'local copy
        Private mvarRef As Integer 'local copy
        Private mvarCondition As Boolean 'local copy
        Private mvarTrigMISC As UInteger 'persistent variables to help with something?
        Private mvarTriggerGroupID As Short  'Holds the group ID for the trigger
        Private mvarTriggerSubType As Integer

        ''' <summary>
        ''' Builds the user interface section for configuring the trigger
        ''' </summary>
        ''' <param name="sUnique">A unique ID for the control (generated by the calling function) to help with processing the post-back of the item.</param>
        ''' <returns>Returns a HTML string containing the text of the text box for the user interface.</returns>
        ''' <remarks></remarks>
        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Return ""

        End Function
        Friend Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
            Return ""
        End Function

        ''' <summary>
        ''' Formats the configured trigger data for display.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
            ' The description is fixed because there is nothing to configure.
            Return "This event is MANUALLY triggered"
        End Function

        <ComponentModel.DefaultValue(False)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Condition As Boolean Implements EvTrig_BASE.Condition
            Get
                Return mvarCondition
            End Get
            Set(ByVal value As Boolean)
                mvarCondition = value
            End Set
        End Property

        ''' <summary>
        ''' Returns False for any time value.
        ''' </summary>
        Public Function TriggerTrue(ByVal TimeVal As Date) As Boolean
            'checks if trigger is true

            'NEVER TRIGGERS!

            Return False

        End Function
    End Class
    ''' <summary>
    ''' Trigger whose result is the event's group conditions, either all true or all false depending
    ''' on the subtype.
    ''' </summary>
    <Serializable>
    Public Class EvTrig_GLOBAL_CONDITIONS
        Implements EvTrig_BASE
        <JsonIgnore>
        Public Property UIMessage As String Implements EvTrig_BASE.UIMessage
            Get
                If (mvarMessage Is Nothing) Then mvarMessage = ""
                Return mvarMessage
            End Get
            Set(value As String)
                If (value Is Nothing) Then
                    mvarMessage = ""
                Else
                    mvarMessage = value
                End If
            End Set
        End Property
        Public ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean Implements EvTrig_BASE.HasConditions
            Get
                ' Reports conditions for any trigger number but no triggers, the reverse of the
                ' other two classes.
                Return True
            End Get
        End Property
        Public ReadOnly Property HasTriggers As Boolean Implements EvTrig_BASE.HasTriggers
            Get
                Return False
            End Get
        End Property
        Public Property TriggerSubType As Integer Implements EvTrig_BASE.TriggerSubType
            Get
                Return mvarTriggerSubType
            End Get
            Set(value As Integer)

                mvarTriggerSubType = value

            End Set
        End Property
        Public ReadOnly Property SubTriggerCount As Integer Implements EvTrig_BASE.SubTriggerCount
            Get
                ' Two subtypes: 1 for all conditions true and 2 for all false.
                Return 2
            End Get
        End Property

        Public ReadOnly Property SubTriggerName As String Implements EvTrig_BASE.SubTriggerName
            Get
                Return SubTriggerName(-1)
            End Get
        End Property
        Public ReadOnly Property SubTriggerName(ByVal iSubTrig As Integer) As String Implements EvTrig_BASE.SubTriggerName
            Get
                Dim sTemp As Integer
                If iSubTrig < 0 Then
                    sTemp = mvarTriggerSubType
                Else
                    sTemp = iSubTrig
                End If
                Select Case sTemp
                    Case 1 : Return "The Group Conditions are All True"
                    Case 2 : Return "The Group Conditions are All False"
                    Case Else : Return ""
                End Select
            End Get
        End Property
        Public ReadOnly Property TriggerConfigured As Boolean Implements EvTrig_BASE.TriggerConfigured
            Get
                Dim Answer As Boolean = False
                ' Only subtypes 1 and 2 count as configured, and the TRIGGER_CONFIGURED bit
                ' follows the answer.
                Select Case mvarTriggerSubType
                    Case 1, 2 : Answer = True
                    Case Else : Answer = False
                End Select
                If Answer = True Then
                    Me.Misc_Set(evTrigMISC.TRIGGER_CONFIGURED)
                Else
                    Me.Misc_Clear(evTrigMISC.TRIGGER_CONFIGURED)
                End If
                Return Answer
            End Get
        End Property
        Public ReadOnly Property TriggerName As String Implements EvTrig_BASE.TriggerName
            Get
                Return "The Group Conditions Are..."
            End Get
        End Property
        <ComponentModel.DefaultValue(0)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property TriggerGroupID() As Short Implements EvTrig_BASE.TriggerGroupID
            Get
                Return mvarTriggerGroupID
            End Get
            Set(value As Short)
                mvarTriggerGroupID = value
            End Set
        End Property
        Public Property evRef As Integer Implements EvTrig_BASE.evRef
            Get
                Return mvarRef
            End Get
            Set(value As Integer)
                mvarRef = value
            End Set
        End Property
        Public ReadOnly Property TriggerType As TRIGGER_TYPE Implements EvTrig_BASE.TriggerType
            Get
                Return TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS
            End Get
        End Property
        <JsonIgnore>
        Public Property iTrigMisc As UInteger Implements EvTrig_BASE.iTrigMisc
            Get
                Return mvarTrigMISC
            End Get
            Set(value As UInteger)
                mvarTrigMISC = value
            End Set
        End Property

        Public Function Misc(ByVal CheckMisc As evTrigMISC) As Boolean Implements EvTrig_BASE.Misc
            If mvarTrigMISC And (CheckMisc) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Sub Misc_Set(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Set
            mvarTrigMISC = (mvarTrigMISC Or Misc)
        End Sub
        Public Sub Misc_Clear(ByVal Misc As evTrigMISC) Implements EvTrig_BASE.Misc_Clear
            mvarTrigMISC = (mvarTrigMISC And (Not Misc))
        End Sub

        Private mvarMessage As String = ""
        Private mvarTriggerGroupID As Short
        Private mvarTrigMISC As UInteger
        Private mvarCondition As Boolean
        Private mvarRef As Integer
        Private mvarTriggerSubType As Integer

        Friend Function BuildUI(ByVal sUnique As String) As String Implements EvTrig_BASE.BuildUI
            Return ""

        End Function
        Friend Function ProcessPostUI(ByVal Data As String, ByVal TriggerID As Integer) As String Implements EvTrig_BASE.ProcessPostUI
            Return ""
        End Function
        Friend Function FormatUI() As String Implements EvTrig_BASE.FormatUI
            Select Case mvarTriggerSubType
                Case 1 : Return "The Group Conditions are all TRUE"
                Case 2 : Return "The Group Conditions are all FALSE"
                ' Any other subtype is reported as unconfigured, matching TriggerConfigured.
                Case Else : Return "This condition is not configured properly."
            End Select
        End Function

        <ComponentModel.DefaultValue(False)>
        <JsonProperty(DefaultValueHandling:=DefaultValueHandling.IgnoreAndPopulate)>
        Public Property Condition As Boolean Implements EvTrig_BASE.Condition
            Get
                Return mvarCondition
            End Get
            Set(ByVal value As Boolean)
                mvarCondition = value
            End Set
        End Property

        Public Function TriggerTrue(TimeVal As Date) As Boolean
            ' The event is looked up by evRef without a Try block, so an exception from the lookup
            ' reaches the caller.
            Dim e As EventClass = EventManager.GetEvent(evRef)

            ' Subtype 1 returns the CheckGlobalConditions result, subtype 2 its negation, and any
            ' other subtype returns False.
            If mvarTriggerSubType = 1 Then
                'all true
                Return CheckGlobalConditions(e, TimeVal)
            ElseIf mvarTriggerSubType = 2 Then
                'all false
                Return Not CheckGlobalConditions(e, TimeVal)
            End If
            Return False
        End Function
    End Class

#End Region
End Namespace
