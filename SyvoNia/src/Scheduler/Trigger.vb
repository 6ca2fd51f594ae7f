Imports System.IO
Imports System.Threading
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports SyvoNia

Namespace Scheduler
''' <summary>
''' The running event engine: the scheduler thread checks the time triggers each second, the
''' event threads evaluate the queued trigger signals (device, counter, timer, plug-in, e-mail,
''' voice, notification, manual), and a fired event runs its action groups through Exec.
''' Scripts run through clsRunVBNetScript (.vb), clsRunScriptCSharp (.cs and "&amp;" statements)
''' and clsRunScript (other script files).
''' </summary>
Public Module Trigger

    Public SchedulerThread As Thread
    Private EventEvalThread As Thread
    Private AREV_EVAL As New AutoResetEvent(False)
    Private TickLock As New Object
    ' Last result of each level trigger on the clock, so it fires when it becomes true (a time of day also on the first tick that sees it).
    Private LastTickState As New Dictionary(Of EvTrig_BASE, Boolean)

#Region "Start and stop"

    Public Sub InitScripting()
        SyncLock SyvoNia.Global_Vars2.gScriptNetEnginesLock
            SyvoNia.Global_Vars2.gScriptNetEngines = New SyvoNia.Global_Vars2.ScriptNetItems() {}
        End SyncLock
        SyncLock SyvoNia.Global_Vars2.gScrActiveLock
            For i As Integer = 0 To SyvoNia.Global_Vars2.gScrActive.Length - 1
                SyvoNia.Global_Vars2.gScrActive(i) = ""
            Next
        End SyncLock
        WriteMon("Startup", "Scripting initialized")
    End Sub

    Public Sub ShutdownScripting()
        Dim items() As SyvoNia.Global_Vars2.ScriptNetItems
        SyncLock SyvoNia.Global_Vars2.gScriptNetEnginesLock
            items = SyvoNia.Global_Vars2.gScriptNetEngines
            SyvoNia.Global_Vars2.gScriptNetEngines = New SyvoNia.Global_Vars2.ScriptNetItems() {}
        End SyncLock
        If items Is Nothing Then Return
        For Each it In items
            If it Is Nothing Then Continue For
            Try
                If it.se IsNot Nothing Then it.se.abort_now = True : it.se.MREV_Run.Set()
                If it.sec IsNot Nothing Then it.sec.abort_now = True : it.sec.MREV_Run.Set()
                If it.th IsNot Nothing AndAlso it.th.IsAlive AndAlso Not it.th.Join(2000) Then it.th.Abort()
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>Starts the thread that evaluates the queued trigger signals.</summary>
    Public Sub StartEventThreads()
        If EventEvalThread IsNot Nothing AndAlso EventEvalThread.IsAlive Then Return
        EventEvalThread = New Thread(AddressOf EventEvalLoop)
        EventEvalThread.Name = "(System)_" & ThreadDate() & "_Event Trigger Evaluation"
        EventEvalThread.IsBackground = True
        EventEvalThread.Start()
    End Sub

    ''' <summary>Starts the scheduler thread that checks the time triggers every second.</summary>
    Public Sub InitScheduler()
        If SchedulerThread IsNot Nothing AndAlso SchedulerThread.IsAlive Then Return
        SchedulerThread = New Thread(AddressOf SchedulerLoop)
        SchedulerThread.Name = "(System)_" & ThreadDate() & "_Event Scheduler"
        SchedulerThread.IsBackground = True
        SchedulerThread.Start()
    End Sub

    Private Sub SchedulerLoop()
        Dim last As Date = SecondOf(Now)
        Dim nextPrune As Date = last.AddSeconds(30)
        Do While Not SyvoNia.Global_Vars2.gInShutDown
            Try
                Dim cur As Date = SecondOf(Now)
                If cur > last Then
                    ' Each second is checked once; after a clock jump of more than a minute only
                    ' the current second is checked.
                    Dim t As Date = last.AddSeconds(1)
                    If cur.Subtract(last).TotalSeconds > 60 Then t = cur
                    Do While t <= cur
                        TimeTick(t)
                        t = t.AddSeconds(1)
                    Loop
                    If cur.Minute <> last.Minute Then
                        SaveSettingWithFile("HomeSeer", "Settings", "last_event_time", DateToStringHSFormat(cur), "powerfail.ini")
                        SyvoNia.BackupManager.CheckTimeToBackup(cur)
                    End If
                    If cur >= nextPrune Then
                        nextPrune = cur.AddMinutes(10)
                        ThreadPool.QueueUserWorkItem(AddressOf PruneDatabases)
                    End If
                End If
                last = cur
            Catch ex As ThreadAbortException
                Exit Do
            Catch ex As Exception
                WriteMon("Error", "Exception in the event scheduler: " & ex.Message)
            End Try
            Thread.Sleep(Math.Max(10, 1005 - Now.Millisecond))
        Loop
    End Sub

    ''' <summary>
    ''' Database upkeep, on a worker 30 seconds after the scheduler starts and then every 10 minutes:
    ''' the log by days and size (none with a size of 0), the history when it needs it, the energy
    ''' database by size.
    ''' </summary>
    Private Sub PruneDatabases(ByVal o As Object)
        Try
            If SyvoNia.Global_Vars.gLogSizeMB > 0 Then PruneHSLog()
            If DBHistoryNeedsPrune() Then PruneHistoryDatabase()
            PruneEnergyDatabase()
        Catch ex As Exception
            WriteMon("Error", "Exception in the database upkeep: " & ex.Message)
        End Try
    End Sub

    Private Function SecondOf(ByVal d As Date) As Date
        Return New Date(d.Year, d.Month, d.Day, d.Hour, d.Minute, d.Second)
    End Function

    ''' <summary>Replays the time triggers of every second from LastDate to now (power-fail recovery).</summary>
    Public Sub CatchUp(ByVal LastDate As Date)
        Dim t As Date = SecondOf(LastDate).AddSeconds(1)
        If SyvoNia.Global_Vars.PowerfailHours > 0 AndAlso Now.Subtract(t).TotalHours > SyvoNia.Global_Vars.PowerfailHours Then
            t = SecondOf(Now.AddHours(-SyvoNia.Global_Vars.PowerfailHours))
        End If
        WriteMon("Startup", "Catching up events missed since " & t.ToString)
        gCatchingUp = True
        Try
            Dim cur As Date = SecondOf(Now)
            Do While t <= cur
                TimeTick(t)
                t = t.AddSeconds(1)
                If t > cur Then cur = SecondOf(Now)
            Loop
        Finally
            gCatchingUp = False
            ' Signals held back while catching up are evaluated now.
            Dim e As clsEventTriggerEval_BASE = Nothing
            Do While SyvoNia.Global_Vars2.gEventTriggerEvalCatchingUpQueue.TryDequeue(e)
                SyvoNia.Global_Vars2.gEventTriggerEvalQueue.Enqueue(e)
            Loop
            AREV_EVAL.Set()
        End Try
        WriteMon("Startup", "Event catch-up complete")
    End Sub

#End Region

#Region "Time triggers"

    Private Function AllEvents() As List(Of EventClass)
        Dim lst As New List(Of EventClass)
        If EventManager Is Nothing OrElse EventManager.colEventsRaw Is Nothing Then Return lst
        SyncLock EventManager.colEventsRaw.SyncRoot
            For i As Integer = 0 To EventManager.colEventsRaw.Count - 1
                Dim ev As EventClass = TryCast(EventManager.colEventsRaw.GetByIndex(i), EventClass)
                If ev IsNot Nothing Then lst.Add(ev)
            Next
        End SyncLock
        Return lst
    End Function

    Private Sub TimeTick(ByVal t As Date)
        If Not SyvoNia.Global_Vars.gEnableEventProcessing Then Return
        SyncLock TickLock
            For Each ev As EventClass In AllEvents()
                If ev.MiscCheck(evMISC.DISABLED) Then Continue For
                Dim trigs() As EvTrig_BASE = ev.Triggers.GetAllMains()
                If trigs Is Nothing Then Continue For
                For Each trig As EvTrig_BASE In trigs
                    If trig Is Nothing OrElse trig.Misc(evTrigMISC.DISABLED) Then Continue For
                    Dim res As Boolean
                    Try
                        Select Case trig.TriggerType
                            Case TRIGGER_TYPE.TYPE_TIME
                                res = CType(trig, EvTrig_TIME).TriggerTrue(t)
                            Case TRIGGER_TYPE.TYPE_DATE_DAY
                                res = CType(trig, EvTrig_DATE_DAY).TriggerTrue(t)
                            Case TRIGGER_TYPE.TYPE_RECURRING
                                ' Recurring triggers restart their own interval when true.
                                If CType(trig, EvTrig_RECURRING).TriggerTrue(t) AndAlso CheckAndRun(ev, trig, t, "Recurring") Then Exit For
                                Continue For
                            Case TRIGGER_TYPE.TYPE_MOON_PHASE
                                res = CType(trig, EvTrig_MOON_PHASE).TriggerTrue(t)
                            Case TRIGGER_TYPE.TYPE_TIMER
                                res = CType(trig, EvTrig_TIMER).TriggerTrue(t)
                            Case TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS
                                res = CType(trig, EvTrig_GLOBAL_CONDITIONS).TriggerTrue(t)
                            Case TRIGGER_TYPE.TYPE_VALUE_CHANGE
                                ' Only "set for at least / exactly ..." depend on the clock.
                                If trig.TriggerSubType <> 2 AndAlso trig.TriggerSubType <> 3 Then Continue For
                                res = DeviceTriggerNow(CType(trig, EvTrig_DEVICE_VALUE), t)
                            Case Else
                                Continue For
                        End Select
                    Catch ex As Exception
                        res = False
                    End Try
                    Dim was As Boolean
                    Dim seen As Boolean = LastTickState.TryGetValue(trig, was)
                    LastTickState(trig) = res
                    If res AndAlso (seen OrElse trig.TriggerType = TRIGGER_TYPE.TYPE_TIME) AndAlso Not was Then
                        If CheckAndRun(ev, trig, t, trig.TriggerType.ToString) Then Exit For
                    End If
                Next
            Next
        End SyncLock
    End Sub

    Private Function DeviceTriggerNow(ByVal et As EvTrig_DEVICE_VALUE, ByVal t As Date) As Boolean
        If et.AnyDevice Then Return et.TriggerTrue(et.ev_trig_dvRef, 0, 0, False, False, t)
        Dim dv As DeviceClass = TryCast(Global_Lists.DeviceListSL("K" & et.ev_trig_dvRef.ToString), DeviceClass)
        If dv Is Nothing Then Return False
        Return et.TriggerTrue(dv.HSRef, dv.HSdevValue, dv.NewDevValue, dv.InvalidValue, dv.NEW_InvalidValue, t)
    End Function

    ''' <summary>
    ''' A main trigger is true: checks the rest of its trigger group, the group's global conditions
    ''' and the retrigger delay, then queues the event. Returns True when the event was queued.
    ''' </summary>
    Private Function CheckAndRun(ByVal ev As EventClass, ByVal trig As EvTrig_BASE, ByVal t As Date, ByVal reason As String,
                                 Optional ByVal host As String = "", Optional ByVal Phone_Line As Integer = 0, Optional ByVal voice As String = "") As Boolean
        If Not SyvoNia.Global_Vars.gEnableEventProcessing Then Return False
        If Not TriggerEval_REMAINING(t, ev, trig.TriggerGroupID) Then Return False
        If Not CheckGlobalConditions(ev, t) Then Return False
        If Not ev.RetriggerChkOK(t) Then Return False
        EventEnqueue(ev, reason, t, host, Phone_Line, voice, False)
        Return True
    End Function

#End Region

#Region "Conditions"

    ''' <summary>True when every trigger after the main one in the trigger group holds at TimeVal.</summary>
    Public Function TriggerEval_REMAINING(ByVal TimeVal As Date, ByVal ev As EventClass, ByVal TriggerGroupID As Short) As Boolean
        If ev Is Nothing Then Return False
        Dim conds() As EvTrig_BASE = ev.Triggers.GetAllButMain(TriggerGroupID)
        If conds Is Nothing Then Return True
        For Each c As EvTrig_BASE In conds
            If c Is Nothing Then Continue For
            If Not ConditionTrue(c, ev, TimeVal) Then Return False
        Next
        Return True
    End Function

    Private Function ConditionTrue(ByVal trig As EvTrig_BASE, ByVal ev As EventClass, ByVal t As Date) As Boolean
        Try
            If trig.evRef <> ev.evRef Then trig.evRef = ev.evRef
            Select Case trig.TriggerType
                Case TRIGGER_TYPE.TYPE_TIME : Return CType(trig, EvTrig_TIME).TriggerTrue(t)
                Case TRIGGER_TYPE.TYPE_DATE_DAY : Return CType(trig, EvTrig_DATE_DAY).TriggerTrue(t)
                Case TRIGGER_TYPE.TYPE_MOON_PHASE : Return CType(trig, EvTrig_MOON_PHASE).TriggerTrue(t)
                Case TRIGGER_TYPE.TYPE_TIMER : Return CType(trig, EvTrig_TIMER).TriggerTrue(t)
                Case TRIGGER_TYPE.TYPE_COUNTER : Return CType(trig, EvTrig_COUNTER).TriggerTrue()
                Case TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS : Return CType(trig, EvTrig_GLOBAL_CONDITIONS).TriggerTrue(t)
                Case TRIGGER_TYPE.TYPE_VALUE_CHANGE : Return DeviceTriggerNow(CType(trig, EvTrig_DEVICE_VALUE), t)
                Case TRIGGER_TYPE.TYPE_PLUGIN
                    Dim et As EvTrig_PLUGIN = CType(trig, EvTrig_PLUGIN)
                    Return et.TriggerTrue(et.mvarTI)
                Case Else
                    Return True
            End Select
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Trigger signals"

    ''' <summary>
    ''' Queues a trigger signal for the event threads. RunNow evaluates it on the caller's thread
    ''' instead.
    ''' </summary>
    Public Sub TriggerEvalEnqueue(ByVal e As clsEventTriggerEval_BASE, Optional ByVal RunNow As Boolean = False)
        If e Is Nothing Then Return
        If RunNow Then
            EvaluateSignal(e)
            CommitCounters(e)
        ElseIf gCatchingUp Then
            SyvoNia.Global_Vars2.gEventTriggerEvalCatchingUpQueue.Enqueue(e)
        Else
            SyvoNia.Global_Vars2.gEventTriggerEvalQueue.Enqueue(e)
            AREV_EVAL.Set()
        End If
    End Sub

    Private Sub EventEvalLoop()
        Dim e As clsEventTriggerEval_BASE = Nothing
        Do While Not SyvoNia.Global_Vars2.gInShutDown
            Try
                AREV_EVAL.WaitOne(500)
                Do While SyvoNia.Global_Vars2.gEventTriggerEvalQueue.TryDequeue(e)
                    EvaluateSignal(e)
                    CommitCounters(e)
                Loop
            Catch ex As ThreadAbortException
                Exit Do
            Catch ex As Exception
                WriteMon("Error", "Exception evaluating event triggers: " & ex.Message)
            End Try
        Loop
    End Sub

    ''' <summary>After a counter's signal is evaluated, its pending New_Value becomes its Value (clsCOUNTER.Clear_New_Value_Set).</summary>
    Private Sub CommitCounters(ByVal e As clsEventTriggerEval_BASE)
        If TypeOf e IsNot clsEventTriggerEval_COUNTER OrElse EventManager.GetCounters() Is Nothing Then Return
        For Each c As clsCOUNTER In EventManager.GetCounters()
            c.Clear_New_Value_Set()
        Next
    End Sub

    Private Sub EvaluateSignal(ByVal e As clsEventTriggerEval_BASE)
        If e Is Nothing Then Return
        Dim t As Date = e.TimeVal
        If t = Date.MinValue Then t = Now
        Select Case e.EventTriggerEvalType
            Case TRIGGER_TYPE.TYPE_MANUAL
                Dim ev As EventClass = EventManager.GetEvent(CType(e, clsEventTriggerEval_MANUAL).evRef)
                If ev IsNot Nothing Then EventEnqueue(ev, "Manual", t, e.Host, e.Phone_Line, e.Voice_CMD, True)
                Return
            Case TRIGGER_TYPE.TYPE_TIME, TRIGGER_TYPE.TYPE_DATE_DAY, TRIGGER_TYPE.TYPE_MOON_PHASE
                TimeTick(SecondOf(t))
                Return
        End Select
        If Not SyvoNia.Global_Vars.gEnableEventProcessing Then Return

        Dim evs As List(Of EventClass)
        Select Case e.EventTriggerEvalType
            Case TRIGGER_TYPE.TYPE_VALUE_CHANGE : evs = EventManager.GetEventsWithDeviceTrigger(CType(e, clsEventTriggerEval_DEVICE).dvRef)
            Case TRIGGER_TYPE.TYPE_COUNTER : evs = EventManager.GetEventsWithCounterTrigger(CType(e, clsEventTriggerEval_COUNTER).CounterName)
            Case TRIGGER_TYPE.TYPE_TIMER : evs = EventManager.GetEventsWithTimerTrigger(CType(e, clsEventTriggerEval_TIMER).TimerName)
            Case Else : evs = EventManager.GetEventsWithTrigger(e.EventTriggerEvalType)
        End Select
        If evs Is Nothing Then Return

        For Each ev As EventClass In evs
            If ev Is Nothing OrElse ev.MiscCheck(evMISC.DISABLED) Then Continue For
            For Each trig As EvTrig_BASE In ev.Triggers.GetAllMains()
                If trig Is Nothing OrElse trig.Misc(evTrigMISC.DISABLED) Then Continue For
                If trig.TriggerType <> e.EventTriggerEvalType Then Continue For
                If SignalTrue(trig, e, t) AndAlso CheckAndRun(ev, trig, t, trig.TriggerType.ToString, e.Host, e.Phone_Line, e.Voice_CMD) Then Exit For
            Next
        Next
    End Sub

    Private Function SignalTrue(ByVal trig As EvTrig_BASE, ByVal e As clsEventTriggerEval_BASE, ByVal t As Date) As Boolean
        Try
            Select Case e.EventTriggerEvalType
                Case TRIGGER_TYPE.TYPE_VALUE_CHANGE
                    If trig.TriggerSubType = 2 OrElse trig.TriggerSubType = 3 Then Return False
                    Dim d As clsEventTriggerEval_DEVICE = CType(e, clsEventTriggerEval_DEVICE)
                    Return CType(trig, EvTrig_DEVICE_VALUE).TriggerTrue(d.dvRef, d.Old_Value, d.New_Value, d.Old_InvalidValue, d.New_InvalidValue, t)
                Case TRIGGER_TYPE.TYPE_COUNTER
                    Dim et As EvTrig_COUNTER = CType(trig, EvTrig_COUNTER)
                    Return et.CounterName.Trim.ToLower = CType(e, clsEventTriggerEval_COUNTER).CounterName.Trim.ToLower AndAlso et.TriggerTrue()
                Case TRIGGER_TYPE.TYPE_TIMER
                    Dim et As EvTrig_TIMER = CType(trig, EvTrig_TIMER)
                    Return et.TimerName.Trim.ToLower = CType(e, clsEventTriggerEval_TIMER).TimerName.Trim.ToLower AndAlso et.TriggerTrue(t)
                Case TRIGGER_TYPE.TYPE_POP_MAIL
                    Return CType(trig, EvTrig_EMAIL).TriggerTrue(CType(e, clsEventTriggerEval_EMAIL).mEntry, t)
                Case TRIGGER_TYPE.TYPE_VOICE_REC
                    Dim v As clsEventTriggerEval_VOICEREC = CType(e, clsEventTriggerEval_VOICEREC)
                    Return CType(trig, EvTrig_VOICE_REC).TriggerTrue(v.Phrase, v.Voice_CMD, v.RecID, v.Host, v.VRFrom, v.Phone_Line)
                Case TRIGGER_TYPE.TYPE_NOTIFICATION
                    Return CType(trig, EvTrig_NOTIFICATION).TriggerTrue(CType(e, clsEventTriggerEval_NOTIFICATION).NotificationType)
                Case TRIGGER_TYPE.TYPE_PLUGIN
                    ' The plug-in has fired this trigger: it matches the plug-in, and the trigger
                    ' reference or the event it names.
                    Dim p As clsEventTriggerEval_PLUGIN = CType(e, clsEventTriggerEval_PLUGIN)
                    Dim et As EvTrig_PLUGIN = CType(trig, EvTrig_PLUGIN)
                    If et.pi_Name.Trim.ToLower <> p.PlugName.Trim.ToLower Then Return False
                    If p.PlugTrigger.UID > 0 Then Return et.mvarTI.UID = p.PlugTrigger.UID
                    If p.PlugTrigger.evRef > 0 AndAlso p.PlugTrigger.evRef <> et.evRef Then Return False
                    Return et.PlugTriggerType = p.PlugTrigger.TANumber AndAlso (p.PlugTrigger.SubTANumber <= 0 OrElse et.TriggerSubType = p.PlugTrigger.SubTANumber)
            End Select
        Catch ex As Exception
            WriteMon("Warning", "Exception evaluating a " & trig.TriggerType.ToString & " trigger in event " & EventName(trig.evRef) & ": " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>A new e-mail from the POP/IMAP reader: evaluated against the e-mail triggers.</summary>
    Public Sub HandlePOP(ByVal eMail As eMailEntry)
        If eMail Is Nothing Then Return
        TriggerEvalEnqueue(New clsEventTriggerEval_EMAIL With {.mEntry = eMail, .TimeVal = Now}, False)
    End Sub

#End Region

#Region "Running events"

    ''' <summary>Runs an event now (Wait) or on a worker thread; False when the event does not exist.</summary>
    Public Function TriggerEvent_local(ByVal evRef As Integer, ByVal CalledFrom As String, ByVal Phone_Line As Integer, ByVal voice_command As String, ByVal Wait As Boolean) As Boolean
        Dim ev As EventClass = EventManager.GetEvent(evRef)
        If ev Is Nothing Then Return False
        Dim ei As New EventItem(ev.evRef, Now, "", voice_command, Phone_Line)
        ei.msg = CalledFrom
        ei.event_name = EventName(ev)
        ei.force_retrigger = True
        If Wait Then
            ProcessEventItem(ei, False)
        Else
            ThreadPool.QueueUserWorkItem(Sub(o) ProcessEventItem(o, True), ei)
        End If
        Return True
    End Function

    ''' <summary>Runs the event evRef after secs seconds.</summary>
    Public Sub DelayTriggerLocal(ByVal secs As Integer, ByVal evRef As Integer)
        Dim th As New Thread(Sub()
                                 Thread.Sleep(Math.Max(0, secs) * 1000)
                                 TriggerEvent_local(evRef, "Delayed trigger", 0, "", False)
                             End Sub)
        th.Name = "Delayed_" & ThreadDate() & "_" & EventName(evRef)
        th.IsBackground = True
        th.Start()
    End Sub

    Public Sub EventEnqueue(ByVal ev As EventClass, ByVal reason As String, ByVal TimeVal As Date, ByVal host As String,
                            ByVal voice_command As String, ByVal FromVoice As Boolean, ByVal force As Boolean)
        EventEnqueue(ev, reason, TimeVal, host, 0, voice_command, force)
    End Sub

    ''' <summary>Queues the event's actions on a worker thread.</summary>
    Public Sub EventEnqueue(ByVal ev As EventClass, ByVal reason As String, ByVal TimeVal As Date, ByVal host As String,
                            ByVal Phone_Line As Integer, ByVal voice_command As String, ByVal force As Boolean)
        If ev Is Nothing Then Return
        Dim ei As New EventItem(ev.evRef, TimeVal, host, voice_command, Phone_Line)
        ei.msg = reason
        ei.event_name = EventName(ev)
        ei.force_retrigger = force
        If gCatchingUp Then
            ProcessEventItem(ei, False)
        Else
            ThreadPool.QueueUserWorkItem(Sub(o) ProcessEventItem(o, True), ei)
        End If
    End Sub

    ''' <summary>
    ''' Runs an event item. OwnThread: the caller does not wait for it, so an event holding long
    ''' waits moves to a named thread of its own, where "cancel event" can find it.
    ''' </summary>
    Public Sub ProcessEventItem(ByVal oItem As Object, ByVal OwnThread As Boolean)
        Dim ei As EventItem = TryCast(oItem, EventItem)
        If ei Is Nothing Then Return
        If OwnThread AndAlso EventContainsWaitAction(ei) Then
            Dim th As New Thread(AddressOf RunEventThread)
            th.Name = If(ei.msg, "Event").Replace("_", " ") & "_" & ThreadDate() & "_" & ei.event_name
            th.IsBackground = True
            th.Start(ei)
            Return
        End If
        RunEventItem(ei)
    End Sub

    Private Sub RunEventThread(ByVal o As Object)
        Dim id As Integer = Thread.CurrentThread.ManagedThreadId
        SyncLock SyvoNia.Global_Vars2.gEventThreadsLock
            ' ended threads left behind by a cancel are dropped here
            For i As Integer = SyvoNia.Global_Vars2.gEventThreads.Count - 1 To 0 Step -1
                If Not CType(SyvoNia.Global_Vars2.gEventThreads.GetByIndex(i), Thread).IsAlive Then SyvoNia.Global_Vars2.gEventThreads.RemoveAt(i)
            Next
            SyvoNia.Global_Vars2.gEventThreads("K" & id.ToString) = Thread.CurrentThread
        End SyncLock
        Try
            RunEventItem(CType(o, EventItem))
        Catch ex As ThreadAbortException
            Thread.ResetAbort()
        Finally
            ' A cancel holds the lock while it waits for this thread to end, so it is not waited for.
            If Monitor.TryEnter(SyvoNia.Global_Vars2.gEventThreadsLock) Then
                Try
                    SyvoNia.Global_Vars2.gEventThreads.Remove("K" & id.ToString)
                Finally
                    Monitor.Exit(SyvoNia.Global_Vars2.gEventThreadsLock)
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Action groups run in order: a group runs when it is enabled and all its conditions hold;
    ''' an "End This Event" action stops the event.
    ''' </summary>
    Private Sub RunEventItem(ByVal ei As EventItem)
        Dim ev As EventClass = EventManager.GetEvent(ei.evref)
        If ev Is Nothing Then
            WriteMon("Warning", "Cannot run event " & ei.event_name & ", it was deleted")
            Return
        End If
        Dim rt As Date = ei.t_time
        If rt = Date.MinValue Then rt = Now
        ev.Last_Trigger_Time = Now
        ev.Triggered = True
        SyvoNia.Global_Vars2.gPRELastEventTriggered = SyvoNia.Global_Vars2.gLastEventTriggered
        SyvoNia.Global_Vars2.gPRELastEventTriggeredTime = SyvoNia.Global_Vars2.gLastEventTriggeredTime
        SyvoNia.Global_Vars2.gLastEventTriggered = EventName(ev)
        SyvoNia.Global_Vars2.gLastEventTriggeredFull = EventName(ev) & If(String.IsNullOrEmpty(ei.msg), "", " (" & ei.msg & ")")
        SyvoNia.Global_Vars2.gLastEventTriggeredTime = Now
        If EvLog(ev) Then WriteMon("Event", "Event Trigger """ & EventName(ev) & """" & If(String.IsNullOrEmpty(ei.msg), "", " (" & ei.msg & ")"))

        Dim CalledFrom As String = ei.msg
        Dim UName As String = ""
        Try
            For Each grp As clsActionsInEvent In ev.ConditionalActions.ToArray()
                If grp Is Nothing OrElse grp.Disabled Then Continue For
                Dim conds As List(Of EvTrig_BASE) = grp.GetAllConditions()
                Dim ok As Boolean = True
                If conds IsNot Nothing Then
                    For Each c As EvTrig_BASE In conds.ToArray()
                        If c IsNot Nothing AndAlso Not ConditionTrue(c, ev, Now) Then ok = False : Exit For
                    Next
                End If
                If Not ok Then Continue For
                Dim endEvent As Boolean = False
                For Each act As EvAct_BASE In grp.GetAll()
                    If act Is Nothing Then Continue For
                    If act.Action_Type = ACTION_TYPE.ACTION_END_EVENT Then endEvent = True : Exit For
                    EventActionExec(ev, act, ei.host, rt, ei.voice_command, CalledFrom, UName, ei.Phone_Line, -1, False)
                Next
                If endEvent Then Exit For
            Next
        Finally
            ev.Triggered = False
        End Try
        If ev.MiscCheck(evMISC.DEL_AFTER_TRIG) Then EventManager.RemoveEvent(ev.evRef)
    End Sub

#End Region

#Region "Scripts"

    ''' <summary>
    ''' Runs a script file (name or name("func","parm")) or an "&amp;" statement. With Wait the
    ''' script's result is returned, otherwise "".
    ''' </summary>
    Public Function TriggerRunScript(ByVal Script As String, ByVal SingleInstance As Boolean, ByVal Phone_Line As Integer, ByVal host As String,
                                     ByVal Wait As Boolean, ByVal CalledFrom As String, ByVal UName As String, ByVal URights As Integer,
                                     Optional ByVal Proc As String = "", Optional ByVal Params As Object = Nothing,
                                     Optional ByVal evRef As Integer = 0, Optional ByVal LogErrors As Boolean = True) As Object
        If String.IsNullOrEmpty(Script) OrElse Script.Trim = "" Then Return ""
        Script = Script.Trim
        If Proc Is Nothing Then Proc = ""
        If host Is Nothing Then host = ""
        If gCatchingUp AndAlso SyvoNia.Global_Vars.PowerfailNoScripts Then
            WriteMon("Event", "Script " & Script & " not run during power failure recovery")
            Return ""
        End If
        Try
            If Script.StartsWith("&") Then
                Dim sc As New clsRunScriptCSharp With {._name = "& " & Script.Substring(1), ._host = host, ._evref = evRef}
                If Wait Then Return sc.RunHSScript()
                ThreadPool.QueueUserWorkItem(Sub(o) sc.RunHSScript())
                Return ""
            End If

            Dim fname As String = Script
            Dim sfunc As String = Proc
            Dim sparm As Object = If(Params, "")
            SplitScriptCall(fname, sfunc, sparm)
            Dim ext As String = Path.GetExtension(fname).ToLower

            If ext = ".vb" OrElse ext = ".cs" Then
                Dim it As SyvoNia.Global_Vars2.ScriptNetItems = GetScriptHost(fname, ext, SingleInstance)
                If it Is Nothing Then Return ""
                If ext = ".vb" Then
                    Dim se = it.se
                    se._name = fname : se._func = sfunc : se._parm1 = sparm : se._host = host : se._evref = evRef : se._phone_line = CShort(Phone_Line)
                    StartOrSignal(it, AddressOf se.ExecuteScript, se.MREV_Run)
                    If Not Wait Then Return ""
                    se.MREV_Done.WaitOne()
                    Return se._result
                Else
                    Dim sec = it.sec
                    sec._name = fname : sec._func = sfunc : sec._parm1 = sparm : sec._host = host : sec._evref = evRef : sec._phone_line = CShort(Phone_Line)
                    StartOrSignal(it, AddressOf sec.ExecuteScript, sec.MREV_Run)
                    If Not Wait Then Return ""
                    sec.MREV_Done.WaitOne()
                    Return sec._result
                End If
            End If

            Dim rs As New clsRunScript With {._name = fname, ._func = sfunc, ._parm1 = sparm, ._host = host, ._evref = evRef, ._phone_line = CShort(Phone_Line)}
            If Wait Then
                rs.RunHSScript()
                Return rs._result
            End If
            ThreadPool.QueueUserWorkItem(AddressOf rs.RunScriptProc)
            Return ""
        Catch ex As Exception
            If LogErrors Then WriteMon("Error", "Running script " & Script & ": " & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>Splits name("func","parm") into its parts; a plain name is left as it is.</summary>
    Private Sub SplitScriptCall(ByRef fname As String, ByRef sfunc As String, ByRef sparm As Object)
        Dim slash As Integer = Math.Max(fname.LastIndexOf("\"), fname.LastIndexOf("/"))
        Dim i As Integer = fname.IndexOf("(", Math.Max(slash, 0))
        If i < 0 Then Return
        Dim args As String = fname.Substring(i + 1).TrimEnd(")"c, " "c)
        fname = fname.Substring(0, i).Trim
        Dim q() As String = args.Split(""""c)
        If q.Length >= 2 Then sfunc = q(1)
        If q.Length >= 4 Then sparm = q(3)
    End Sub

    ''' <summary>
    ''' Finds an idle compiled host for the script, or compiles a new one. A changed file is
    ''' compiled again. SingleInstance waits for the one host of the script to be free.
    ''' </summary>
    Private Function GetScriptHost(ByVal fname As String, ByVal ext As String, ByVal SingleInstance As Boolean) As SyvoNia.Global_Vars2.ScriptNetItems
        Dim full As String = fname
        If Not File.Exists(FixPath(full)) Then full = gExePath & "\scripts\" & fname
        Dim fdate As Date = Date.MinValue
        Try : fdate = File.GetLastWriteTime(FixPath(full)) : Catch : End Try
        Dim key As String = fname.ToLower
        Do
            Dim busy As SyvoNia.Global_Vars2.ScriptNetItems = Nothing
            SyncLock SyvoNia.Global_Vars2.gScriptNetEnginesLock
                Dim lst As New List(Of SyvoNia.Global_Vars2.ScriptNetItems)
                If SyvoNia.Global_Vars2.gScriptNetEngines IsNot Nothing Then lst.AddRange(SyvoNia.Global_Vars2.gScriptNetEngines)
                For Each it In lst.ToArray()
                    If it Is Nothing OrElse it.sc_name <> key Then Continue For
                    ' MREV_Done is clear from the moment a host is taken until its run ends.
                    Dim done As ManualResetEvent = If(it.se IsNot Nothing, it.se.MREV_Done, it.sec.MREV_Done)
                    Dim free As Boolean = done.WaitOne(0)
                    Dim fd As Date = If(it.se IsNot Nothing, it.se.file_date, it.sec.file_date)
                    If fd <> fdate AndAlso free Then
                        ' changed on disk: drop the old host
                        If it.se IsNot Nothing Then it.se.abort_now = True : it.se.MREV_Run.Set()
                        If it.sec IsNot Nothing Then it.sec.abort_now = True : it.sec.MREV_Run.Set()
                        lst.Remove(it)
                        Continue For
                    End If
                    If free Then
                        done.Reset()
                        SyvoNia.Global_Vars2.gScriptNetEngines = lst.ToArray()
                        Return it
                    End If
                    busy = it
                Next
                If busy Is Nothing OrElse Not SingleInstance Then
                    Dim nit As New SyvoNia.Global_Vars2.ScriptNetItems With {.sc_name = key, .valid = True}
                    If ext = ".vb" Then
                        nit.se = New clsRunVBNetScript With {._name = fname}
                        nit.se.Init()
                        If Not nit.se.compiled Then Return Nothing
                    Else
                        nit.sec = New clsRunScriptCSharp With {._name = fname}
                        nit.sec.Init()
                        If Not nit.sec.compiled Then Return Nothing
                    End If
                    lst.Add(nit)
                    SyvoNia.Global_Vars2.gScriptNetEngines = lst.ToArray()
                    Return nit
                End If
                SyvoNia.Global_Vars2.gScriptNetEngines = lst.ToArray()
            End SyncLock
            Thread.Sleep(50)
        Loop
    End Function

    Private Sub StartOrSignal(ByVal it As SyvoNia.Global_Vars2.ScriptNetItems, ByVal proc As ThreadStart, ByVal run As ManualResetEvent)
        If it.th Is Nothing OrElse Not it.th.IsAlive Then
            it.th = New Thread(proc)
            it.th.Name = "Script_" & ThreadDate() & "_" & it.sc_name
            it.th.IsBackground = True
            run.Set()
            it.th.Start()
        Else
            run.Set()
        End If
    End Sub

#End Region

End Module
End Namespace
