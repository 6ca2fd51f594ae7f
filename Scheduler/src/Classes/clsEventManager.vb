' Keeps the in-memory catalogue of scheduler events, event groups, named timers and counters, plus
' lookup tables of plug-in triggers and actions, and answers the queries the rest of the scheduler
' makes against them. Events are keyed two ways: by "K" plus their reference number in colEvents,
' and by trimmed lowercased name in colEVE_Sorted. Groups are likewise keyed by trimmed lowercased
' name and by "K" plus group reference, and the add, rename and remove methods must keep each pair
' of maps in step. Adding or removing an event also registers or unregisters its plug-in triggers
' and actions, and removing the last event of a group drops that group. Changes are persisted and
' announced through SyvoNiaEvents.DoDBConfigItem and SetConfigChangeEvent, while the DBSet methods
' rebuild collections from stored arrays at load time. Most collections are Synchronized
' SortedList wrappers, and whole-list scans lock the SyncRoot of the raw event list.
Imports System.Runtime.Serialization
Imports Scheduler.Classes
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Systems

Namespace Classes
''' <summary>
''' Marked Serializable, so every field, wrappers and lock objects included, belongs to the
''' serialized form. Only colEventsRaw carries OptionalField, so data saved without it still
''' deserializes and leaves that field Nothing.
''' </summary>
<Serializable()> Public Class clsEventManager

    ''' <summary>
    ''' Serializes whole calls of GetEvents(String, String), so that two callers never run its
    ''' filter passes at the same moment. It is a separate lock from the SyncRoot of colEventsRaw,
    ''' which that method also takes around each scan of the event list.
    ''' </summary>
    Private GetEventsLock As New Object

    'Dynamic list of events kept in this collection
    Private colEvents As System.Collections.SortedList
    ''' <summary>
    ''' Event groups keyed by their trimmed lowercased name. AddGroup stores a blank name under a
    ''' single space, and GetEvGroup(String) maps a blank lookup to that same key.
    ''' </summary>
    Private colEventGroups As System.Collections.SortedList
    ''' <summary>
    ''' The same group objects as colEventGroups, keyed "K" plus the group's Ref. Both maps point at
    ''' one object per group, so a change to its Ref or Group through either map is seen by the
    ''' other, but the keys themselves must be moved by hand.
    ''' </summary>
    Private colEventGroupsRef As System.Collections.SortedList
    ''' <summary>
    ''' Events keyed by trimmed lowercased name. MakeNameUnique checks it to refuse duplicate names,
    ''' and RenameName and RemoveEvent must re-key or remove entries here when an event's name
    ''' changes or the event goes away.
    ''' </summary>
    Private colEVE_Sorted As System.Collections.SortedList
    ''' <summary>
    ''' The unwrapped lists behind the Synchronized wrappers built in New. Apart from the null check
    ''' and re-creation in MakeNameUnique, the methods work through the wrappers rather than these
    ''' fields.
    ''' </summary>
    Private colEVG As System.Collections.SortedList
    Private colEVGRef As System.Collections.SortedList
    Private colEVE_S As System.Collections.SortedList
    ''' <summary>
    ''' Counter objects keyed by trimmed lowercased CounterName. AddCounter, CounterRename,
    ''' CounterRemove and CleanTimersCounters add and remove entries.
    ''' </summary>
    Private colCounters As System.Collections.SortedList
    ''' <summary>
    ''' Timer objects keyed by trimmed lowercased TimerName, maintained the same way as colCounters.
    ''' </summary>
    Private colTimers As System.Collections.SortedList
    Private col_Count As System.Collections.SortedList
    Private col_Time As System.Collections.SortedList
    ''' <summary>
    ''' Backing lists for the plug-in trigger and action lookup wrappers colTrigRefs and colActRefs.
    ''' </summary>
    Private colTrigRefs_Sync As System.Collections.SortedList
    Private colActRefs_Sync As System.Collections.SortedList
    ''' <summary>
    ''' Plug-in triggers keyed "K" plus the UID held in the trigger's mvarTI. GenTrigRef draws new
    ''' UIDs so that they do not collide with any key already present here.
    ''' </summary>
    Private colTrigRefs As System.Collections.SortedList
    ''' <summary>
    ''' Plug-in actions keyed "K" plus the UID held in the action's mvarAI, with new UIDs drawn by
    ''' GenActRef against the keys already present.
    ''' </summary>
    Private colActRefs As System.Collections.SortedList

    ''' <summary>
    ''' The raw event list behind colEvents. Methods that scan every event lock its SyncRoot and
    ''' read it by index. SortedList.Synchronized wrappers lock the SyncRoot of the list they wrap,
    ''' so a scan holding that lock also holds off writes made through colEvents.
    ''' </summary>
    <OptionalField(VersionAdded:=2)>
    Public colEventsRaw As SortedList
    ''' <summary>
    ''' Builds every backing list and wraps it in a synchronized SortedList. Code elsewhere writes
    ''' through the wrappers, so each wrapper must be paired with its own backing list here.
    ''' </summary>
    Public Sub New()
        colEventsRaw = New SortedList

        colEVG = New System.Collections.SortedList
        colEVGRef = New System.Collections.SortedList
        colEVE_S = New System.Collections.SortedList
        col_Count = New System.Collections.SortedList
        col_Time = New System.Collections.SortedList
        colTrigRefs_Sync = New System.Collections.SortedList
        colActRefs_Sync = New System.Collections.SortedList

        ' colEvents and colEventsRaw refer to the same data. An event added through colEvents
        ' therefore shows up in the raw-list scans used by GetEvents and the other search methods.
        colEvents = Collections.SortedList.Synchronized(colEventsRaw)
        colEventGroups = Collections.SortedList.Synchronized(colEVG)
        colEventGroupsRef = Collections.SortedList.Synchronized(colEVGRef)
        colEVE_Sorted = Collections.SortedList.Synchronized(colEVE_S)
        colCounters = Collections.SortedList.Synchronized(col_Count)
        colTimers = Collections.SortedList.Synchronized(col_Time)
        colTrigRefs = Collections.SortedList.Synchronized(colTrigRefs_Sync)
        colActRefs = Collections.SortedList.Synchronized(colActRefs_Sync)

    End Sub


#Region "EventsTimersAndCounters"
    ''' <summary>
    ''' Factory mapping a trigger type to a new trigger object of the matching class.
    ''' </summary>
    Public Function CreateTrigger(TT As TRIGGER_TYPE) As EvTrig_BASE

        Select Case TT
            Case TRIGGER_TYPE.TYPE_DATE_DAY
                Return New EvTrig_DATE_DAY
            Case TRIGGER_TYPE.TYPE_MOON_PHASE
                Return New EvTrig_MOON_PHASE
            Case TRIGGER_TYPE.TYPE_COUNTER
                Return New EvTrig_COUNTER
            Case TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS
                Return New EvTrig_GLOBAL_CONDITIONS
            Case TRIGGER_TYPE.TYPE_MANUAL
                Return New EvTrig_MANUAL
            Case TRIGGER_TYPE.TYPE_PLUGIN
                Return New EvTrig_PLUGIN
            Case TRIGGER_TYPE.TYPE_POP_MAIL
                Return New EvTrig_EMAIL
            Case TRIGGER_TYPE.TYPE_RECURRING
                Return New EvTrig_RECURRING
            Case TRIGGER_TYPE.TYPE_TIME
                Return New EvTrig_TIME
            Case TRIGGER_TYPE.TYPE_TIMER
                Return New EvTrig_TIMER
            Case TRIGGER_TYPE.TYPE_VALUE_CHANGE
                Return New EvTrig_DEVICE_VALUE
            Case TRIGGER_TYPE.TYPE_VOICE_REC
                Return New EvTrig_VOICE_REC
            Case TRIGGER_TYPE.TYPE_NOTIFICATION
                Return New EvTrig_NOTIFICATION

            ' Any trigger type not listed above gives Nothing, so callers must check the result
            ' before using it.
            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Factory mapping an action type to a new action object of the matching class.
    ''' </summary>
    Public Function CreateAction(AT As ACTION_TYPE) As EvAct_BASE

        Select Case AT
            Case ACTION_TYPE.ACTION_CANCEL_EVENT
                Return New EvACT_CANCEL_EVENT
            Case ACTION_TYPE.ACTION_COUNTER
                Return New EvACT_COUNTER
            Case ACTION_TYPE.ACTION_DEVICE
                Return New EvACT_DEVICE
            Case ACTION_TYPE.ACTION_EMAIL_COMMAND
                Return New EvACT_eMail_COMMAND
            Case ACTION_TYPE.ACTION_LAUNCH_APP
                Return New EvACT_LAUNCH
            Case ACTION_TYPE.ACTION_CHANGE_AUDIO
                Return New EvACT_CHANGE_AUDIO
            Case ACTION_TYPE.ACTION_REMOVE_DELAYED_DV
                Return New EvACT_REM_DEL_DEVICE
            Case ACTION_TYPE.ACTION_REMOVE_DELAYED_EV
                Return New EvACT_REM_DEL_EVENT
            Case ACTION_TYPE.ACTION_RUN_EVENT
                Return New EvACT_RUN_EVENT
            Case ACTION_TYPE.ACTION_GLOBAL_ACTIONS
                Return New EvACT_GLOBAL_ACTIONS
            Case ACTION_TYPE.ACTION_SCRIPT
                Return New EvACT_SCRIPT
            Case ACTION_TYPE.ACTION_SEND_EMAIL
                Return New EvACT_SEND_EMAIL
            Case ACTION_TYPE.ACTION_SPEAK
                Return New EvACT_SPEAK
            Case ACTION_TYPE.ACTION_TIMER
                Return New EvACT_TIMER
            Case ACTION_TYPE.ACTION_WAIT
                Return New EvACT_WAIT
            Case ACTION_TYPE.ACTION_WAVE_FILE
                Return New EvACT_PLAYAUDIOFILE
            Case ACTION_TYPE.ACTION_PLUGIN
                Return New EvACT_PLUGIN
            Case ACTION_TYPE.ACTION_RECORD_VIDEO
                Return New EvACT_RECORD_VIDEO
            Case ACTION_TYPE.ACTION_END_EVENT
                Return New EvACT_END_EVENT
            Case ACTION_TYPE.ACTION_NOTIFICATION
                Return New EvACT_NOTIFICATION
            ' Any action type not listed above gives Nothing, which callers must handle.
            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Returns the stored group objects in the order of their lowercased-name keys, skipping null
    ''' entries. The result is Nothing only when the collection itself is missing; with no groups it
    ''' is an empty array.
    ''' </summary>
    Public Function DBGetGroups() As EventGroup()
        Dim groupList As New List(Of EventGroup)

        If colEventGroups Is Nothing Then
            Return Nothing
        Else
            Dim g As EventGroup = Nothing

            ' Reads by index through the wrapper. A group added or removed by another thread
            ' during the loop can shift the indexes.
            For gr As Integer = 0 To colEventGroups.Count - 1
                g = CType(colEventGroups.GetByIndex(gr), EventGroup)
                If g IsNot Nothing Then
                    groupList.Add(g)
                End If
            Next
            Return groupList.ToArray
        End If

    End Function

    ''' <summary>
    ''' Snapshot of the timers in name-key order. The array is new, but it holds the same clsTIMER
    ''' objects, so changing an element changes the stored timer.
    ''' </summary>
    Public Function GetTimers() As clsTIMER()
        Dim counterList As New List(Of clsTIMER)

        If colTimers Is Nothing Then
            Return Nothing
        Else
            Dim t As clsTIMER = Nothing

            For tmr As Integer = 0 To colTimers.Count - 1
                t = CType(colTimers.GetByIndex(tmr), clsTIMER)
                If t IsNot Nothing Then
                    counterList.Add(t)
                End If
            Next
            Return counterList.ToArray
        End If

    End Function

    ''' <summary>
    ''' Snapshot of the counters in name-key order. The elements are the stored clsCOUNTER objects,
    ''' not copies.
    ''' </summary>
    Public Function GetCounters() As clsCOUNTER()

        Dim counterList As New List(Of clsCOUNTER)

        If colCounters Is Nothing Then
            Return Nothing
        Else

            Dim t As clsCOUNTER = Nothing

            For counterIndex As Integer = 0 To colCounters.Count - 1
                t = CType(colCounters.GetByIndex(counterIndex), clsCOUNTER)
                If t IsNot Nothing Then
                    counterList.Add(t)
                End If
            Next
            Return counterList.ToArray

        End If

    End Function

    ''' <summary>
    ''' Draws random group references until one is found that no group in colEventGroupsRef already
    ''' uses as its Ref. The check compares each group object's Ref property, not the "K" keys.
    ''' </summary>
    Public Function GetUniqueEvGroupID() As Integer

        Dim newGroupID As Integer
        Dim evID As Integer
        ' Seeded from the millisecond part of the clock, which is a value from 0 to 999.
        Dim r As New Random(Now.Millisecond)

        newGroupID = r.Next
        evID = newGroupID
        Dim g As EventGroup = Nothing

        ' With no groups registered, any drawn value is unique and is returned straight away.
        If colEventGroupsRef.Count < 1 Then
            Return evID
        End If

' After a collision a new value is drawn and the scan restarts from the first group, because the
' new value must also be checked against the groups already passed.
TryAgain:
        For r2 As Integer = 0 To colEventGroupsRef.Count - 1
            g = CType(colEventGroupsRef.GetByIndex(r2), EventGroup)
            If Not g Is Nothing Then
                If g.Ref = evID Then
                    evID = r.Next
                    GoTo TryAgain
                End If
            End If
        Next

        Return evID

    End Function

    ''' <summary>
    ''' Restores groups from stored data at load time. Null or empty input counts as success. Each
    ''' group is added under its name key and then under its ref key. A group whose name key already
    ''' exists is skipped entirely. A failed Add clears ReturnOK but processing continues. An
    ''' exception outside the inner handlers logs the problem and returns False, leaving the groups
    ''' added so far in place.
    ''' </summary>
    Public Function DBSetGroups(Groups As EventGroup()) As Boolean

        If Groups Is Nothing Then
            Return True
        Else
            If Groups.Count < 1 Then
                Return True
            Else
                Dim ReturnOK As Boolean = True
                Dim sKey As String = ""

                Try
                    For Each g As EventGroup In Groups

                        If Not g Is Nothing Then

                            ' A group whose Group is Nothing throws here. The outer handler
                            ' catches it, so the remaining groups are not restored.
                            sKey = g.Group.Trim.ToLower

                            ' Only a new name adds the group. A later group with the same name, in
                            ' any letter case, leaves both maps unchanged.
                            If Not colEventGroups.ContainsKey(sKey) Then

                                Try
                                    SyncLock colEventGroups.SyncRoot
                                        colEventGroups.Add(sKey, g)
                                    End SyncLock
                                Catch ex As Exception
                                    ReturnOK = False
                                End Try

                                ' An unset Ref is filled before the ref map entry is made. The
                                ' group is already in the name map, but GetUniqueEvGroupID only
                                ' checks colEventGroupsRef, which does not hold it yet.
                                If g.Ref < 1 Then
                                    g.Ref = GetUniqueEvGroupID()
                                End If

                                ' If another group already holds this Ref, the group stays in the
                                ' name map only, and GetEvGroup(Integer) keeps returning the
                                ' earlier group for that reference.
                                If Not colEventGroupsRef.ContainsKey("K" & g.Ref.ToString) Then
                                    Try
                                        SyncLock colEventGroupsRef.SyncRoot
                                            colEventGroupsRef.Add("K" & g.Ref.ToString, g)
                                        End SyncLock
                                    Catch ex As Exception
                                        ReturnOK = False
                                    End Try
                                End If

                            End If

                        End If
                    Next
                Catch ex As Exception
                    ' Failures are logged and reported as False. Groups already added are not
                    ' rolled back.
                    Global_Utils.fDEBUG_DATABASE("Exception restoring event groups from the database: " & ex.Message)
                    Return False
                End Try

                Return ReturnOK

            End If
        End If

    End Function

    ''' <summary>
    ''' Restores timers at load time through AddTimer. AddTimer rejects duplicate names and runs
    ''' CreateTimerDevices after each successful add. A rejected timer makes the result False, but
    ''' the remaining timers are still processed.
    ''' </summary>
    Public Function DBSetTimers(Timers As clsTIMER()) As Boolean

        If Timers Is Nothing Then
            Return True
        Else
            If Timers.Count < 1 Then
                Return True
            Else
                Dim ReturnOK As Boolean = True

                Try
                    For Each t As clsTIMER In Timers
                        If t IsNot Nothing Then
                            ' Every successful add triggers a full device check in
                            ' CreateTimerDevices, so one call here can walk the device list once
                            ' for each restored timer.
                            If Not AddTimer(t) Then
                                ReturnOK = False
                            End If

                        End If
                    Next
                Catch ex As Exception
                    Global_Utils.fDEBUG_DATABASE("Exception restoring Timer triggers from the database: " & ex.Message)
                    Return False
                End Try

                Return ReturnOK

            End If
        End If

    End Function

    ''' <summary>
    ''' Restores counters at load time through AddCounter, with the same rules as DBSetTimers:
    ''' duplicates are rejected and reported as False, the rest continue, and each successful add
    ''' runs CreateCounterDevices.
    ''' </summary>
    Public Function DBSetCounters(Counters As clsCOUNTER()) As Boolean

        If Counters Is Nothing Then
            Return True
        Else
            If Counters.Count < 1 Then
                Return True
            Else
                Dim ReturnOK As Boolean = True

                Try
                    For Each t As clsCOUNTER In Counters
                        If t IsNot Nothing Then
                            If Not AddCounter(t) Then
                                ReturnOK = False
                            End If

                        End If
                    Next
                Catch ex As Exception
                    Global_Utils.fDEBUG_DATABASE("Exception restoring Counter triggers from the database: " & ex.Message)
                    Return False
                End Try

                Return ReturnOK

            End If
        End If

    End Function

    ''' <summary>
    ''' When the global option is on, makes sure each counter has a virtual device, so that device
    ''' feedback can show the counter value. For each counter it scans the full device list for a
    ''' "Counter" device whose extra data names it. If none matches, it builds one, sets its status
    ''' and graphic ranges, saves it, and records the new reference on the counter.
    ''' </summary>
    Public Sub CreateCounterDevices()

        'Do we want to create devices for the timers and counters
        'They  are only missing if they are in use
        'But they have to exist for feedback to work

        Dim devicelist As clsDeviceEnumeration = Nothing

        If Global_Vars2.gCreateVirtDevicesForCountersTimers = True Then
            ' The enumerator is fetched once and then rewound for each counter, instead of a fresh
            ' device list being requested every time.
            devicelist = Global_Utils.DV_Request(DeviceList_Request.Get_Enumerator, "")

            If devicelist IsNot Nothing Then
                Dim d As DeviceClass
                Dim found As Boolean

                ' Counters are read through the global EventManager instance rather than through
                ' Me.
                Dim counters As clsCOUNTER() = Global_Vars2.EventManager.GetCounters

                If counters IsNot Nothing Then
                    For Each cnt As clsCOUNTER In counters
                        If cnt IsNot Nothing Then
                            found = False
                            ' The previous counter's search used up the enumerator, so it must be
                            ' rewound before the next scan.
                            devicelist.Restart()
                            Do Until devicelist.Finished
                                d = devicelist.GetNext
                                If d IsNot Nothing Then
                                    ' An exception while reading one device's properties is
                                    ' swallowed, so that device just counts as not matching and
                                    ' the search goes on.
                                    Try
                                        If d.HSDevice_Type_String = "Counter" Then
                                            If d.HSPlugExtraData IsNot Nothing Then
                                                If d.HSPlugExtraData.GetNamed("countername") = cnt.CounterName Then
                                                    'found is true
                                                    found = True
                                                    Exit Do
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If
                            Loop

                            ' A device is only created when no matching one exists. Repeated calls
                            ' therefore do not produce duplicates, as long as the "countername"
                            ' extra data is in place.
                            If found = False Then
                                'need to create the device
                                'lets see if can create the device in a new way
                                Dim nDv As New DeviceClass

                                nDv = New DeviceClass

                                nDv.HSName = cnt.CounterName
                                nDv.HSLocation = "Counters"
                                nDv.HSLocation2 = "Counters-Timers"
                                nDv.HSDevice_Type_String = "Counter"
                                ' The device reference comes from GenDevRef. The initial value and
                                ' the pending value both mirror the counter's current value, so
                                ' the new device starts in step with the counter.
                                nDv.HSRef = Global_Utils.GenDevRef
                                nDv.HSdevValue = cnt.Value
                                nDv.NewDevValue = cnt.Value

                                ' The "countername" named entry is what the scan above matches on,
                                ' so it ties this device back to its counter on later passes.
                                Dim pd As New HomeSeerAPI.PlugExtraData.clsPlugExtraData

                                pd.AddNamed("countername", cnt.CounterName)

                                nDv.HSPlugExtraData = pd
                                ' The device is added first, and its status and graphic pairs are
                                ' attached afterwards to the same object. The save below then
                                ' persists the finished device.
                                Global_Utils.DV_Request(DeviceList_Request.Add_Device, nDv)

                                'Set triggering on the device
                                Dim vsp As HomeSeerAPI.VSVGPairs.VSPair = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                                ' A single range pair covering the whole Int32 range with 0
                                ' decimals means every counter value is shown as a plain
                                ' whole-number status. For example, 42 displays as 42.
                                vsp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
                                vsp.RangeStart = Int32.MinValue
                                vsp.RangeEnd = Int32.MaxValue
                                vsp.IncludeValues = True
                                vsp.ValueOffset = 0
                                vsp.RangeStatusDecimals = 0
                                vsp.HasScale = False
                                nDv.VSPairs.SetValue(vsp)


                                ' A graphic pair over the same full range, so the counter image is
                                ' shown whatever the value.
                                Dim vgp As HomeSeerAPI.VSVGPairs.VGPair = New HomeSeerAPI.VSVGPairs.VGPair()
                                vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
                                vgp.RangeStart = Int32.MinValue
                                vgp.RangeEnd = Int32.MaxValue

                                vgp.Graphic = "/images/HomeSeer/status/counters.png"
                                nDv.VGPairs.SetValue(vgp)


                                ' Persists the device with its pairs. The counter then keeps the
                                ' reference, which CounterRemove uses to delete the device.
                                SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveDevice, nDv, 0)
                                ' Links the counter to the device just created. Counters that
                                ' already had a device keep whatever DeviceRef they held.
                                cnt.DeviceRef = nDv.HSRef
                            End If
                        End If
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Timer counterpart of CreateCounterDevices. It matches on type "Timer" and the "timername"
    ''' extra data, and it sets no initial value because UpdateTimerDevices fills the value in
    ''' later.
    ''' </summary>
    Public Sub CreateTimerDevices()

        'Do we want to create devices for the timers and counters
        'They  are only missing if they are in use
        'But they have to exist for feedback to work

        Dim devicelist As clsDeviceEnumeration = Nothing

        If Global_Vars2.gCreateVirtDevicesForCountersTimers = True Then
            devicelist = Global_Utils.DV_Request(DeviceList_Request.Get_Enumerator, "")

            If devicelist IsNot Nothing Then
                Dim d As DeviceClass
                Dim found As Boolean

                Dim Timers As clsTIMER() = Global_Vars2.EventManager.GetTimers

                If Timers IsNot Nothing Then
                    For Each t As clsTIMER In Timers
                        If t IsNot Nothing Then
                            found = False
                            ' Rewinds the shared enumerator so that each timer is checked against
                            ' every device.
                            devicelist.Restart()
                            Do Until devicelist.Finished
                                d = devicelist.GetNext
                                If d IsNot Nothing Then
                                    Try
                                        If d.HSDevice_Type_String = "Timer" Then
                                            If d.HSPlugExtraData IsNot Nothing Then
                                                If d.HSPlugExtraData.GetNamed("timername") = t.TimerName Then
                                                    'found is true
                                                    found = True
                                                    Exit Do
                                                End If
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If
                            Loop

                            If found = False Then
                                'need to create the device
                                'lets see if can create the device in a new way
                                Dim nDv As New DeviceClass

                                nDv = New DeviceClass

                                nDv.HSName = t.TimerName
                                nDv.HSLocation = "Timers"
                                nDv.HSLocation2 = "Counters-Timers"
                                nDv.HSDevice_Type_String = "Timer"
                                nDv.HSRef = Global_Utils.GenDevRef

                                Dim pd As New HomeSeerAPI.PlugExtraData.clsPlugExtraData

                                ' The "timername" entry is the key the scan above uses to
                                ' recognise this device on later calls.
                                pd.AddNamed("timername", t.TimerName)

                                nDv.HSPlugExtraData = pd
                                Global_Utils.DV_Request(DeviceList_Request.Add_Device, nDv)

                                'Set triggering on the device
                                Dim vsp As HomeSeerAPI.VSVGPairs.VSPair = New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                                vsp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
                                vsp.RangeStart = Int32.MinValue
                                vsp.RangeEnd = Int32.MaxValue
                                vsp.IncludeValues = True
                                vsp.ValueOffset = 0
                                vsp.RangeStatusDecimals = 0
                                vsp.HasScale = False
                                nDv.VSPairs.SetValue(vsp)

                                Dim vgp As HomeSeerAPI.VSVGPairs.VGPair = New HomeSeerAPI.VSVGPairs.VGPair()
                                vgp.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range
                                vgp.RangeStart = Int32.MinValue
                                vgp.RangeEnd = Int32.MaxValue

                                vgp.Graphic = "/images/HomeSeer/status/timers.png"
                                nDv.VGPairs.SetValue(vgp)

                                SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveDevice, nDv, 0)

                                ' UpdateTimerDevices and TimerRemove find the timer's device
                                ' through this reference.
                                t.DeviceRef = nDv.HSRef

                            End If
                        End If
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Pushes each timer's elapsed time to its device: the value as total seconds and the string as
    ''' a clock format. Timers whose DeviceRef resolves to no device are skipped. Both writes happen
    ''' only when the new content differs, which avoids needless device updates on every tick.
    ''' </summary>
    Public Sub UpdateTimerDevices()

        Dim Timers As clsTIMER() = Global_Vars2.EventManager.GetTimers

        If Timers IsNot Nothing Then
            Dim d As DeviceClass

            For Each t As clsTIMER In Timers
                If t IsNot Nothing Then

                    ' A timer never given a device, or one whose device was deleted, resolves to
                    ' Nothing here and is skipped.
                    d = Global_Utils.GetDeviceByRef(t.DeviceRef)

                    If d IsNot Nothing Then

                        ' Elapsed time is measured up to the current moment, and the same span
                        ' drives both the numeric value and the text.
                        Dim ts As TimeSpan = t.T_Elapsed(Now)
                        Dim TotalSecs As Double = ts.TotalSeconds

                        ' Compares the stored value with the elapsed seconds and writes only when
                        ' they differ, e.g. a stored 90 against a newly elapsed 91 triggers a
                        ' write.
                        If d.HSdevValue <> TotalSecs Then
                            SyvoNiaEvents.SetDevValue(t.DeviceRef, ts.TotalSeconds, True)
                        End If

                        ' Picks a format by size, with backslashes escaping the colons in the
                        ' custom TimeSpan format. For example, 1 day 2 h 3 m 4 s gives
                        ' "1:02:03:04", 5 h 6 m 7 s gives "05:06:07", and 2 m 3 s gives "02:03".
                        Dim s As String = If(ts.Days > 0, ts.ToString("d\:hh\:mm\:ss"), If(ts.Hours > 0, ts.ToString("hh\:mm\:ss"), ts.ToString("mm\:ss")))

                        ' An existing string equal to the new one means no write. A Nothing string
                        ' falls through to the Else branch and is always set.
                        If d.HSdevString IsNot Nothing AndAlso d.HSdevString = s Then

                        Else

                            Global_Utils.SetDevString(d, s, False)

                        End If
                    End If

                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Builds the group choices for a selection list. The first entry is "All Groups" with value
    ''' "-1", followed by each group in key order, with its display name as the name and its trimmed
    ''' lowercased name (its colEventGroups key) as the value.
    ''' </summary>
    Public Function GroupList() As HomeSeerAPI.Pair()

        Dim myList As New List(Of HomeSeerAPI.Pair)

        'Must be ordered as below with 1st value as value in pair to load the list with correct value
        Dim s As HomeSeerAPI.Pair
        Dim sg As EventGroup

        ' Pair is a structure, so assigning Nothing resets its fields, and each Add stores a copy.
        ' Reusing s for the next entry therefore leaves earlier entries unchanged.
        s = Nothing
        s.Name = "All Groups"
        s.Value = "-1"
        myList.Add(s)

        If colEventGroups.Count > 0 Then

            For gint As Integer = 0 To colEventGroups.Count - 1

                sg = CType(colEventGroups.GetByIndex(gint), EventGroup)

                If sg IsNot Nothing Then
                    s = Nothing
                    s.Name = sg.Group
                    ' The value is the same trimmed lowercased form used as the colEventGroups
                    ' key, so a selected value can be passed straight to GetEvGroup(String).
                    s.Value = sg.Group.Trim.ToLower
                    myList.Add(s)
                End If
            Next

        End If

        Return myList.ToArray

    End Function

    ''' <summary>
    ''' Group names for a selection list, in key order, framed by "All Groups" first and "Not
    ''' Grouped" last. Blank or missing groups still produce those two entries.
    ''' </summary>
    Public Function GroupListString() As String()

        Dim myList As New List(Of String)

        myList.Add("All Groups")

        If colEventGroups.Count > 0 Then

            Dim sg As EventGroup

            For gint As Integer = 0 To colEventGroups.Count - 1

                sg = CType(colEventGroups.GetByIndex(gint), EventGroup)

                If sg IsNot Nothing Then
                    myList.Add(sg.Group)
                End If
            Next

        End If

        ' Always appended, even when some group already has that name.
        myList.Add("Not Grouped")

        Return myList.ToArray

    End Function

    ''' <summary>
    ''' Collects the distinct event types, comparing them case-insensitively, with the first
    ''' spelling seen kept for display. The result is ordered by lowercased type. While scanning,
    ''' any event whose type is literally "All Types" has its type cleared and is re-saved, because
    ''' GetEvents treats that text as meaning no type filter.
    ''' </summary>
    Public Function TypeListString() As String()

        Dim myList As New List(Of String)
        Dim myTList As New SortedList

        Dim ev As EventClass = Nothing

        If colEventsRaw.Count > 0 Then

            SyncLock colEventsRaw.SyncRoot
                For count As Integer = 0 To colEventsRaw.Count - 1
                    ev = CType(colEventsRaw.GetByIndex(count), EventClass)

                    If ev IsNot Nothing Then

                        If Not Global_Utils.StringIsNullOrEmpty(ev.sType) Then
                            ' Both sides are lowercased, so "ALL TYPES" or "all types" are caught
                            ' as well.
                            If ev.sType.Trim.ToLower = "All Types".Trim.ToLower Then
                                'this should not happen but better to test and fix
                                ev.sType = ""
                                ' Writes the corrected event back to storage while the raw-list
                                ' lock is still held.
                                SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef) 'fix the file saved
                            Else
                                If myTList.ContainsKey(ev.sType.Trim.ToLower) = False Then
                                    Try
                                        myTList.Add(ev.sType.Trim.ToLower, ev.sType)
                                    Catch ex As Exception

                                    End Try
                                End If
                            End If
                        End If
                    End If

                Next
            End SyncLock

            ' The sorted list holds one display spelling per lowercased type, so reading it by
            ' index gives the alphabetical order.
            If myTList.Count > 0 Then
                Dim s As String = ""
                For i As Integer = 0 To myTList.Count - 1
                    s = CStr(myTList.GetByIndex(i))
                    If s IsNot Nothing Then
                        ' A type made only of spaces is left out of the result here, although it
                        ' was recorded above.
                        If Not String.IsNullOrEmpty(s.Trim) Then
                            myList.Add(s)
                        End If
                    End If
                Next
            End If
        End If

        Return myList.ToArray

    End Function

    ''' <summary>
    ''' Pair form of the type list: the name is the first spelling seen and the value is the
    ''' lowercased type. Unlike TypeListString, entries follow the order of colEventsRaw, whose "K"
    ''' keys sort as strings, e.g. K10 before K2. Whitespace-only types are not filtered out. It
    ''' also clears and re-saves any event typed "All Types".
    ''' </summary>
    Public Function TypeList() As HomeSeerAPI.Pair()

        Dim myList As New List(Of HomeSeerAPI.Pair)
        Dim myTList As New SortedList

        Dim ev As EventClass = Nothing
        Dim Value As HomeSeerAPI.Pair

        If colEventsRaw.Count > 0 Then

            SyncLock colEventsRaw.SyncRoot
                For count As Integer = 0 To colEventsRaw.Count - 1
                    ev = CType(colEventsRaw.GetByIndex(count), EventClass)

                    If ev IsNot Nothing Then
                        If Not Global_Utils.StringIsNullOrEmpty(ev.sType) Then
                            If ev.sType.Trim.ToLower = "All Types".Trim.ToLower Then
                                'this should not happen but better to test and fix
                                ev.sType = ""
                                SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef) 'fix the file saved
                            Else
                                ' The sorted list serves only to skip repeats. The Pair itself
                                ' goes straight into myList in scan order.
                                If myTList.ContainsKey(ev.sType.Trim.ToLower) = False Then
                                    Value = Nothing
                                    Value.Name = ev.sType
                                    Value.Value = ev.sType.Trim.ToLower
                                    Try
                                        myTList.Add(ev.sType.Trim.ToLower, ev.sType)
                                    Catch ex As Exception

                                    End Try
                                    ' Added even if the Add above threw, but the ContainsKey check
                                    ' just before keeps duplicates out in the normal case.
                                    myList.Add(Value)
                                End If
                            End If
                        End If
                    End If
                Next
            End SyncLock

        End If

        Return myList.ToArray

    End Function

    ''' <summary>
    ''' Lists events as name and reference pairs. When groups exist, it walks them in key order and
    ''' takes each group's events from GetEvents, which keeps colEventsRaw key order. Events with no
    ''' group or a group not in the map are then left out. When no group is registered at all, every
    ''' event is listed instead.
    ''' </summary>
    Public Function EventListbyGroup() As HomeSeerAPI.Pair()

        Dim myList As New List(Of HomeSeerAPI.Pair)
        Dim Value As HomeSeerAPI.Pair

        If colEventGroups.Count > 0 Then

            Dim sg As EventGroup


            For gint As Integer = 0 To colEventGroups.Count - 1
                sg = CType(colEventGroups.GetByIndex(gint), EventGroup)
                If sg IsNot Nothing Then
                    If Not Global_Utils.StringIsNullOrEmpty(sg.Group) Then
                        ' Groups whose name StringIsNullOrEmpty rejects are skipped, so their
                        ' events do not appear here.
                        For Each ev As EventClass In GetEvents(sg.Group, "All Types")
                            If ev IsNot Nothing Then
                                Value = Nothing
                                Value.Name = Global_Utils.EventName(ev.Name)
                                Value.Value = ev.evRef.ToString
                                myList.Add(Value)
                            End If
                        Next
                    End If
                End If
            Next

        Else
            'Orphans
            Dim ev As EventClass = Nothing
            ' Fallback used only when the group map is empty: every event in the raw list is
            ' listed.
            If colEventsRaw.Count > 0 Then
                SyncLock colEventsRaw.SyncRoot
                    For count As Integer = 0 To colEventsRaw.Count - 1
                        ev = CType(colEventsRaw.GetByIndex(count), EventClass)

                        If ev IsNot Nothing Then
                            Value = Nothing
                            Value.Name = Global_Utils.EventName(ev.Name)
                            Value.Value = ev.evRef.ToString
                            myList.Add(Value)
                        End If
                    Next
                End SyncLock
            End If
        End If


        Return myList.ToArray

    End Function

    ''' <summary>
    ''' Returns one list of events per group, for display. A first pass repairs group membership:
    ''' events with no group, or with a group whose Ref is below 1, are attached to a known group or
    ''' to an "Orphans" group, and then saved. A second pass fills one name-sorted list per group,
    ''' optionally filtered by the user's selectors. Groups starting with "new group" come first
    ''' when NewGroupFirst is set, then blank-named groups, then other groups ordered by display
    ''' name. Empty lists are dropped from the result.
    ''' </summary>
    Public Function EventsbyGroup(NewGroupFirst As Boolean, Filtered As Boolean, UserName As String) As List(Of List(Of EventClass))

        ' Filtering needs a user name: a missing or blank one returns Nothing rather than an empty
        ' list.
        If Filtered And UserName Is Nothing Then Return Nothing
        If Filtered AndAlso String.IsNullOrEmpty(UserName.Trim) Then Return Nothing

        Dim myList As New List(Of List(Of EventClass))
        Dim sGroups As New SortedList
        Dim ev As EventClass = Nothing
        Dim myNewGroups As New List(Of SortedList)
        Dim myGroups As New List(Of SortedList)
        Dim sGroup As String = ""
        Dim gType As Integer = 0
        Dim gnType As Integer = 0
        Dim g As EventGroup = Nothing

        ' The "Orphans" group is looked up once and then reused for every event that needs it. It
        ' is created below on first need.
        g = Global_Vars2.EventManager.GetEvGroup("Orphans")

        If colEventsRaw.Count > 0 Then
            Dim NeedOrphanGroup As Boolean = False

            SyncLock colEventsRaw.SyncRoot
                For count As Integer = 0 To colEventsRaw.Count - 1
                    ev = CType(colEventsRaw.GetByIndex(count), EventClass)
                    If ev IsNot Nothing Then
                        ' The flag is reset for each event. It only decides whether the Orphans
                        ' group must exist before the repair steps below run.
                        NeedOrphanGroup = False
                        If ev.EvGroup Is Nothing Then
                            NeedOrphanGroup = True
                        ElseIf ev.EvGroup.Ref < 1 Then
                            NeedOrphanGroup = True
                        End If

                        If NeedOrphanGroup = True Then
                            If g Is Nothing Then
                                g = New EventGroup
                                g.Group = "Orphans"
                                g.Ref = Global_Vars2.EventManager.GetUniqueEvGroupID
                                g.GlobalActions = New clsActionsInEvent(g.Ref)
                                g.GlobalConditions = New clsTriggersInEvent(g.Ref)
                                Global_Vars2.EventManager.AddGroup(g)
                            End If

                            'Lets just mark a group for it.
                        End If

                        ' An event with no group object is pointed at the Orphans group by
                        ' reference and saved.
                        If ev.EvGroup Is Nothing Then
                            ev.SetEvGroup = g.Ref
                            SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef) 'fix the file saved

                        End If

                        If ev.EvGroup IsNot Nothing Then
                            If ev.EvGroup.Ref < 1 Then

                                ' A Nothing group name becomes a single space, which GetEvGroup
                                ' maps to the same key AddGroup uses for blank names.
                                If ev.EvGroup.Group Is Nothing Then
                                    ev.EvGroup.Group = " "
                                End If

                                Dim GroupObj As EventGroup = Nothing
                                ' An event whose group object has no reference is matched to a
                                ' registered group by name. Failing that, it goes to Orphans.
                                GroupObj = Global_Vars2.EventManager.GetEvGroup(ev.EvGroup.Group)

                                If GroupObj Is Nothing Then
                                    ev.SetEvGroup = g.Ref
                                    SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef) 'fix the file saved
                                Else
                                    ' A registered group still lacking a reference gets one before
                                    ' the event is pointed at it, so the event never ends up with
                                    ' a reference below 1.
                                    If GroupObj.Ref < 1 Then
                                        GroupObj.Ref = GetUniqueEvGroupID()
                                    End If
                                    ev.SetEvGroup = GroupObj.Ref
                                    SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef) 'fix the file saved
                                End If
                            End If
                        End If
                    End If
                Next
            End SyncLock

        End If

        ' Created before the group loop. The blank-named group fills this first list, while every
        ' named group starts its own new list at the branch below.
        Dim sEvents As New SortedList

        If colEventGroups.Count > 0 Then

            For gint As Integer = 0 To colEventGroups.Count - 1

                g = CType(colEventGroups.GetByIndex(gint), EventGroup)
                If g IsNot Nothing Then
                    If g.Group Is Nothing Then
                        g.Group = ""
                    End If

                    ' A group with a blank name collects every event without a group name,
                    ' scanning the raw list instead of calling GetEvents.
                    If Global_Utils.StringIsNullOrEmpty(g.Group.Trim) Then
                        'This is the ungrouped group
                        'now we need to make sure we have everthing in the non filtered ungrouped.

                        If colEventsRaw.Count > 0 Then

                            SyncLock colEventsRaw.SyncRoot
                                For count As Integer = 0 To colEventsRaw.Count - 1
                                    ev = CType(colEventsRaw.GetByIndex(count), EventClass)

                                    If ev IsNot Nothing Then
                                        If ev.EvGroup Is Nothing OrElse String.IsNullOrEmpty(ev.EvGroup.Group) Then
                                            If Filtered Then
                                                ' With filtering on, only events matching the user's
                                                ' selectors are kept.
                                                If gSelectors.MatchesSelectors(ev, UserName) = True Then
                                                    'add the trigger to the main list
                                                    If sEvents.ContainsKey(ev.Name.Trim.ToLower) Then
                                                        'add a marker see if we have used that
                                                        gType += 1
                                                        Try
                                                            ' Name keys must be unique, so repeats get seven
                                                            ' spaces, an underscore and a running count. For
                                                            ' example, two events named "Lights" are keyed
                                                            ' "lights" and "lights       _1". Both are kept,
                                                            ' with the plain key first.
                                                            sEvents.Add(ev.Name.Trim.ToLower & "       _" & gType.ToString, ev)
                                                        Catch Exception As Exception
                                                        End Try
                                                    Else
                                                        Try
                                                            sEvents.Add(ev.Name.Trim.ToLower, ev)
                                                        Catch Exception As Exception
                                                        End Try
                                                    End If
                                                End If
                                            Else
                                                If sEvents.ContainsKey(ev.Name.Trim.ToLower) Then
                                                    'add a marker see if we have used that
                                                    gType += 1
                                                    Try
                                                        sEvents.Add(ev.Name.Trim.ToLower & "       _" & gType.ToString, ev)
                                                    Catch Exception As Exception
                                                    End Try
                                                Else
                                                    Try
                                                        sEvents.Add(ev.Name.Trim.ToLower, ev)
                                                    Catch Exception As Exception
                                                    End Try
                                                End If

                                            End If

                                        End If
                                    End If
                                Next
                            End SyncLock

                        End If

                        myGroups.Add(sEvents)
                    Else
                        ' The duplicate counter restarts for each named group, so suffixes in one
                        ' group do not depend on earlier groups.
                        gType = 0

                        sEvents = New SortedList
                        gnType = 0

                        For Each ev In GetEvents(g.Group, "All Types")
                            If ev IsNot Nothing Then
                                If Filtered Then
                                    ' With filtering on, events in groups whose name begins with
                                    ' "new group" are shown whether or not they match the
                                    ' selectors.
                                    If gSelectors.MatchesSelectors(ev, UserName) = True Or ev.EvGroup.Group.ToLower.StartsWith("new group") Then
                                        'add the trigger to the main list
                                        If sEvents.ContainsKey(ev.Name.Trim.ToLower) Then
                                            'add a marker see if we have used that
                                            gType += 1
                                            Try
                                                sEvents.Add(ev.Name.Trim.ToLower & "       _" & gType.ToString, ev)
                                            Catch Exception As Exception
                                            End Try
                                        Else
                                            Try
                                                sEvents.Add(ev.Name.Trim.ToLower, ev)
                                            Catch Exception As Exception
                                            End Try
                                        End If
                                    End If
                                Else
                                    If sEvents.ContainsKey(ev.Name.Trim.ToLower) Then
                                        'add a marker see if we have used that
                                        gType += 1
                                        Try
                                            sEvents.Add(ev.Name.Trim.ToLower & "       _" & gType.ToString, ev)
                                        Catch Exception As Exception
                                        End Try
                                    Else
                                        Try
                                            sEvents.Add(ev.Name.Trim.ToLower, ev)
                                        Catch Exception As Exception
                                        End Try
                                    End If
                                End If
                            End If
                        Next
                        ' Requires both conditions. Without NewGroupFirst, such groups are sorted
                        ' among the others by name.
                        If g.Group.Trim.ToLower.StartsWith("new group") And NewGroupFirst = True Then
                            'Lets add this at the top of the list
                            myNewGroups.Add(sEvents)
                        Else
                            ' Key is the display name plus "_" and a counter starting at 0, e.g.
                            ' "Kitchen_0". On a clash the counter climbs until a free key is
                            ' found, e.g. "Kitchen_1", so no group's list is lost.
                            sGroup = g.Group.Trim & "_" & gnType.ToString
                            If sGroups.ContainsKey(sGroup) Then
                                While sGroups.ContainsKey(sGroup)
                                    gnType += 1
                                    sGroup = g.Group.Trim & "_" & gnType.ToString
                                End While
                                Try
                                    sGroups.Add(sGroup, sEvents)
                                Catch Exception As Exception
                                End Try
                            Else
                                Try
                                    sGroups.Add(sGroup, sEvents)
                                Catch Exception As Exception
                                End Try
                            End If

                        End If

                    End If
                End If
            Next

        Else
            ' With no groups registered, every event (filtered if asked) goes into one list, with
            ' duplicate names suffixed as above.
            For Each ev In GetEvents("All Groups", "All Types")
                If ev IsNot Nothing Then
                    If Filtered Then
                        If gSelectors.MatchesSelectors(ev, UserName) = True Then
                            'add the trigger to the main list
                            If sEvents.ContainsKey(ev.Name.Trim.ToLower) Then
                                'add a marker see if we have used that
                                gType += 1
                                Try
                                    sEvents.Add(ev.Name.Trim.ToLower & "       _" & gType.ToString, ev)
                                Catch Exception As Exception
                                End Try
                            Else
                                Try
                                    sEvents.Add(ev.Name.Trim.ToLower, ev)
                                Catch Exception As Exception
                                End Try
                            End If
                        End If
                    Else
                        If sEvents.ContainsKey(ev.Name.Trim.ToLower) Then
                            'add a marker see if we have used that
                            gType += 1
                            Try
                                sEvents.Add(ev.Name.Trim.ToLower & "       _" & gType.ToString, ev)
                            Catch Exception As Exception
                            End Try
                        Else
                            Try
                                sEvents.Add(ev.Name.Trim.ToLower, ev)
                            Catch Exception As Exception
                            End Try
                        End If
                    End If
                End If
            Next
            myGroups.Add(sEvents)
        End If

        ' Assembly order of the result: the "new group" lists first, then myGroups (the blank
        ' group, or the all-events list), then the named groups in sGroups key order. Each list is
        ' converted in its sorted-key order.
        Dim EndList As New List(Of EventClass)

        If myNewGroups.Count > 0 Then
            For Each sl As SortedList In myNewGroups
                If sl IsNot Nothing Then
                    If sl.Count >= 1 Then
                        EndList = New List(Of EventClass)
                        For i As Integer = 0 To sl.Count - 1
                            ev = CType(sl.GetByIndex(i), EventClass)
                            If ev IsNot Nothing Then
                                EndList.Add(ev)
                            End If
                        Next
                        If EndList IsNot Nothing Then
                            If EndList.Count >= 1 Then
                                myList.Add(EndList)
                            End If
                        End If
                    End If
                End If
            Next
        End If

        If myGroups.Count > 0 Then
            For Each sl As SortedList In myGroups
                If sl IsNot Nothing Then
                    If sl.Count >= 1 Then
                        EndList = New List(Of EventClass)
                        For i As Integer = 0 To sl.Count - 1
                            ev = CType(sl.GetByIndex(i), EventClass)
                            If ev IsNot Nothing Then
                                EndList.Add(ev)
                            End If
                        Next
                        If EndList IsNot Nothing Then
                            If EndList.Count >= 1 Then
                                myList.Add(EndList)
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' sGroups is keyed by display name plus counter, so named groups come out alphabetically
        ' by that key.
        If sGroups.Count > 0 Then
            For i As Integer = 0 To sGroups.Count - 1
                Dim sl As SortedList = CType(sGroups.GetByIndex(i), SortedList)
                If sl IsNot Nothing Then
                    If sl.Count >= 1 Then
                        EndList = New List(Of EventClass)
                        For a As Integer = 0 To sl.Count - 1
                            ev = CType(sl.GetByIndex(a), EventClass)
                            If ev IsNot Nothing Then
                                EndList.Add(ev)
                            End If
                        Next
                        If EndList IsNot Nothing Then
                            If EndList.Count >= 1 Then
                                myList.Add(EndList)
                            End If
                        End If
                    End If
                End If
            Next
        End If

        Return myList

    End Function

    ''' <summary>
    ''' Lists events as name and reference pairs, grouped by type. Types are collected
    ''' case-insensitively and taken in alphabetical order, and each type's events come from
    ''' GetEvents across all groups. Events without a type are left out whenever at least one event
    ''' has a type. When no event has a type, all events are listed.
    ''' </summary>
    Public Function EventListbyType() As HomeSeerAPI.Pair()

        Dim myList As New List(Of HomeSeerAPI.Pair)
        Dim sType As String = ""

        Dim evr As EventClass = Nothing
        Dim Value As HomeSeerAPI.Pair
        Dim myTList As New SortedList

        If colEventsRaw.Count > 0 Then

            SyncLock colEventsRaw.SyncRoot
                For count As Integer = 0 To colEventsRaw.Count - 1
                    evr = CType(colEventsRaw.GetByIndex(count), EventClass)

                    If evr IsNot Nothing Then
                        If Not Global_Utils.StringIsNullOrEmpty(evr.sType) Then
                            ' The ContainsKey check keeps Add from throwing on a second event of
                            ' the same type, since this Add has no handler.
                            If myTList.ContainsKey(evr.sType.Trim.ToLower) = False Then
                                myTList.Add(evr.sType.Trim.ToLower, evr.sType)
                            End If
                        End If
                    End If
                Next
            End SyncLock

        End If

        If myTList.Count > 0 Then
            For counter As Integer = 0 To myTList.Count - 1
                sType = CStr(myTList.GetByIndex(counter))

                If sType IsNot Nothing Then
                    ' The type passed is the first spelling seen. GetEvents compares types
                    ' lowercased, so events with other spellings of the same type are included
                    ' too.
                    For Each ev In GetEvents("All Groups", sType)
                        If ev IsNot Nothing Then
                            Value = Nothing
                            Value.Name = Global_Utils.EventName(ev.Name)
                            Value.Value = ev.evRef.ToString
                            myList.Add(Value)
                        End If
                    Next
                End If
            Next
        Else
            ' Reached only when no event has a usable type: every event is listed in raw-list
            ' order.
            For Each ev In GetEvents("All Groups", "All Types")
                If ev IsNot Nothing Then
                    Value = Nothing
                    Value.Name = Global_Utils.EventName(ev.Name)
                    Value.Value = ev.evRef.ToString
                    myList.Add(Value)
                End If
            Next
        End If


        Return myList.ToArray

    End Function

    Public Function Count() As Integer
        ' Returns the total count of events stored in the events collection

        Return Me.colEventsRaw.Count

    End Function

    ''' <summary>
    ''' References below 1 are never used as keys, so they return Nothing at once.
    ''' </summary>
    Public Function GetEvent(evRef As Integer) As EventClass
        ' Returns an event object given its reference ID (the key value in the events collection)

        If evRef < 1 Then Return Nothing

        Dim e As EventClass

        Try
            ' The SortedList indexer returns Nothing for a missing key. The handler covers a
            ' stored value that cannot be cast to EventClass.
            e = CType(Me.colEvents.Item("K" & evRef.ToString), EventClass)
        Catch ex As Exception
            e = Nothing
        End Try

        Return e

    End Function

    ''' <summary>
    ''' Looks the name up first in the name map, which is keyed by trimmed lowercased name. Failing
    ''' that, it scans for an event whose group name and event name, joined by one space, equal the
    ''' given text. For example, "Kitchen Lights On" finds the event "Lights On" in group "Kitchen".
    ''' Events without a non-empty group name are not tried in that scan.
    ''' </summary>
    Public Function GetEvent(evName As String) As EventClass
        ' Returns an event object given its name (uniquiness is assured by the add event method)

        If Global_Utils.StringIsNullOrEmpty(evName) Then Return Nothing

        Dim e As EventClass = Nothing

        '<ImportantNote>
        ' NOTE that functions below (i.e. RenameName, RenameGroup, etc...) must change the key
        ' when the user alters the name of the event/group using the HS Events user inteface.
        ' Otherwise, the key will no longer match on subsequent lookups which will result in
        ' unreferencable event objects !!
        '</ImportantNote>

        Dim sKey As String = evName.Trim.ToLower

        Try
            e = CType(Me.colEVE_Sorted.Item(sKey), EventClass)
        Catch ex As Exception
            e = Nothing
        End Try

        ' A direct hit in the name map skips the scan.
        If e IsNot Nothing Then Return e

        ' If we cant find the group by key then iterate thru the list and find it in case the group was renamed
        ' in such a way that the key was not changed (this should never happen, but just in case)

        Dim uid As String = ""

        If colEventsRaw.Count > 0 Then

            SyncLock colEventsRaw.SyncRoot
                For count As Integer = 0 To colEventsRaw.Count - 1
                    e = CType(colEventsRaw.GetByIndex(count), EventClass)

                    If (e IsNot Nothing) AndAlso (e.EvGroup IsNot Nothing) Then

                        If Not Global_Utils.StringIsNullOrEmpty(e.EvGroup.Group) Then
                            ' Both parts are trimmed before joining, and the comparison below
                            ' lowercases both sides.
                            uid = e.EvGroup.Group.Trim & " " & e.Name.Trim

                            If evName.Trim.ToLower = uid.Trim.ToLower Then
                                Return e
                            End If
                        End If

                    End If
                Next
            End SyncLock

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Finds an event by name within a group, comparing names and groups case-insensitively. A
    ''' blank group falls back to the name-only overload. The scan over all events runs only when
    ''' the name is in the name map but that entry belongs to a different group.
    ''' </summary>
    Public Function GetEvent(evName As String, Group As String) As EventClass
        ' Returns an event object given its name (uniquiness is assured by the add event method)
        ' in the specified group

        If Global_Utils.StringIsNullOrEmpty(evName) Then Return Nothing

        ' A blank group means no group constraint, so the search is handed to the name-only
        ' overload.
        If Global_Utils.StringIsNullOrEmpty(Group) Then Return Me.GetEvent(evName)

        Dim e As EventClass

        '<ImportantNote>
        ' NOTE that functions below (i.e. RenameName, RenameGroup, etc...) must change the key
        ' when the user alters the name of the event/group using the HS Events user inteface.
        ' Otherwise, the key will no longer match on subsequent lookups which will result in
        ' unreferencable event objects !!
        '</ImportantNote>

        Dim sKey As String = evName.Trim.ToLower

        Try
            e = CType(Me.colEVE_Sorted.Item(sKey), EventClass)
        Catch ex As Exception
            e = Nothing
        End Try

        ' A name missing from the name map ends the search here, and the scan below is not tried.
        If e Is Nothing Then Return Nothing

        If e.EvGroup IsNot Nothing Then
            If Not Global_Utils.StringIsNullOrEmpty(e.EvGroup.Group) Then
                If Group.Trim.ToLower = (e.EvGroup.Group.Trim.ToLower) Then
                    ' this is a match
                    Return e
                End If
            End If
        End If

        ' If we cant find the group by key then iterate thru the list and find it in case the group was renamed
        ' in such a way that the key was not changed (this should never happen, but just in case)

        If colEventsRaw.Count > 0 Then

            SyncLock colEventsRaw.SyncRoot
                For count As Integer = 0 To colEventsRaw.Count - 1
                    e = CType(colEventsRaw.GetByIndex(count), EventClass)

                    If (e IsNot Nothing) AndAlso (e.EvGroup IsNot Nothing) Then

                        If Not Global_Utils.StringIsNullOrEmpty(e.EvGroup.Group) Then


                            ' An exception while comparing one event, for example one whose name
                            ' is Nothing, is swallowed, and the scan continues.
                            Try
                                If e.Name.Trim.ToLower = evName.Trim.ToLower Then
                                    If e.EvGroup.Group.Trim.ToLower = Group.Trim.ToLower Then
                                        ' this is a match
                                        Return e
                                    End If
                                End If
                            Catch ex As Exception

                            End Try

                        End If

                    End If
                Next
            End SyncLock

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns events filtered by group reference and type, sorted by name. A reference below 1
    ''' means any group, and a blank type means any type, but both unset gives an empty list. The
    ''' sort keys events by lowercased name. Blank names get zero-padded counters and repeated names
    ''' get a "__" suffix, so no event is dropped.
    ''' </summary>
    Public Function GetEvents(GroupRef As Integer, sType As String) As List(Of EventClass)
        ' Returns the events of the specified group reference and event type, sorted by name

        Dim evList As New List(Of EventClass)

        ' With neither a group reference nor a type there is no filter to apply, so an empty list
        ' is returned rather than all events.
        If GroupRef < 1 AndAlso Global_Utils.StringIsNullOrEmpty(sType) Then Return evList

        If Global_Utils.StringIsNullOrEmpty(sType) Then
            sType = "All Types"
        End If

        Dim ev As EventClass = Nothing

        ' Four cases follow: any group and any type; any group with a given type; a given group
        ' and any type; and both given. Type and group matching lowercase both sides.
        If GroupRef < 1 And sType = "All Types" Then
            If colEventsRaw.Count > 0 Then
                SyncLock colEventsRaw.SyncRoot
                    For count As Integer = 0 To colEventsRaw.Count - 1
                        ev = CType(colEventsRaw.GetByIndex(count), EventClass)
                        If ev IsNot Nothing Then
                            evList.Add(ev)
                        End If
                    Next
                End SyncLock
            End If
        ElseIf GroupRef < 1 Then
            If colEventsRaw.Count > 0 Then
                SyncLock colEventsRaw.SyncRoot
                    For count As Integer = 0 To colEventsRaw.Count - 1
                        ev = CType(colEventsRaw.GetByIndex(count), EventClass)
                        If ev IsNot Nothing Then
                            If Not Global_Utils.StringIsNullOrEmpty(ev.sType) AndAlso sType.Trim.ToLower = ev.sType.Trim.ToLower Then
                                evList.Add(ev)
                            End If
                        End If
                    Next
                End SyncLock
            End If
        ElseIf sType = "All Types" Then
            If colEventsRaw.Count > 0 Then
                SyncLock colEventsRaw.SyncRoot
                    For count As Integer = 0 To colEventsRaw.Count - 1
                        ev = CType(colEventsRaw.GetByIndex(count), EventClass)
                        If ev IsNot Nothing AndAlso ev.EvGroup IsNot Nothing AndAlso ev.EvGroup.Ref = GroupRef Then
                            evList.Add(ev)
                        End If
                    Next
                End SyncLock
            End If
        Else
            If colEventsRaw.Count > 0 Then
                SyncLock colEventsRaw.SyncRoot
                    For count As Integer = 0 To colEventsRaw.Count - 1
                        ev = CType(colEventsRaw.GetByIndex(count), EventClass)
                        If ev IsNot Nothing AndAlso ev.EvGroup IsNot Nothing Then
                            If Not Global_Utils.StringIsNullOrEmpty(ev.sType) AndAlso ev.EvGroup.Ref = GroupRef AndAlso ev.sType.Trim.ToLower = sType.Trim.ToLower Then
                                evList.Add(ev)
                            End If
                        End If
                    Next
                End SyncLock
            End If
        End If

        If evList.Count < 1 Then Return evList

        'sort the events by name
        Dim sortedEvents As New SortedList
        Dim dupCount As Integer = 0

        For Each ev In evList
            If ev IsNot Nothing Then
                ' Has a side effect: an event whose name is Nothing keeps an empty name from here
                ' on.
                If ev.Name Is Nothing Then
                    ev.Name = ""
                End If

                ' Blank names share one counter with the repeats, keyed "0000", "0001" and so on.
                ' For example, two unnamed events become "0000" and "0001". If a repeated name
                ' raised the counter first, the first blank gets "0001".
                If String.IsNullOrEmpty(ev.Name.Trim) Then
                    If sortedEvents.ContainsKey(dupCount.ToString("0000")) Then
                        dupCount += 1
                        Try
                            sortedEvents.Add(dupCount.ToString("0000"), ev)
                        Catch ex As Exception
                        End Try
                    Else
                        Try
                            sortedEvents.Add(dupCount.ToString("0000"), ev)
                        Catch ex As Exception
                        End Try
                    End If
                ElseIf sortedEvents.ContainsKey(ev.Name.Trim.ToLower) Then
                    ' A repeated name gets a counted suffix. For example, events "B", "a", "B" are
                    ' keyed "b", "a" and "b__0001", and come back in the order a, B, B.
                    dupCount += 1
                    Try
                        sortedEvents.Add(ev.Name.Trim.ToLower & "__" & dupCount.ToString("0000"), ev)
                    Catch ex As Exception
                    End Try
                Else
                    Try
                        sortedEvents.Add(ev.Name.Trim.ToLower, ev)
                    Catch ex As Exception
                    End Try
                End If
            End If
        Next

        ' The filtered list is emptied and refilled in the sorted order, so the caller gets the
        ' same list object back.
        evList.Clear()

        If sortedEvents.Count < 1 Then Return evList

        For i As Integer = 0 To sortedEvents.Count - 1
            ev = CType(sortedEvents.GetByIndex(i), EventClass)
            If ev IsNot Nothing Then
                evList.Add(ev)
            End If
        Next

        Return evList

    End Function

    ''' <summary>
    ''' Returns events filtered by group name and type, in colEventsRaw key order. Keys sort as
    ''' strings, so K10 comes before K2; unlike the reference overload, nothing is sorted by name.
    ''' "All Groups" or a blank group means any group, and "All Types" or a blank type means any
    ''' type. Groups and types match case-insensitively. Leaving a SyncLock by Return releases the
    ''' lock, so each early return below is safe to keep.
    ''' </summary>
    Public Function GetEvents(Group As String, sType As String) As List(Of EventClass)
        ' Returns the events of the specified group name and event type

        SyncLock GetEventsLock

            Dim evList As New List(Of EventClass)

            ' Both filters blank gives an empty list, not every event.
            If Global_Utils.StringIsNullOrEmpty(Group) And Global_Utils.StringIsNullOrEmpty(sType) Then
                Return evList
            End If

            If Global_Utils.StringIsNullOrEmpty(Group) Then
                Group = "All Groups"
            End If

            If Global_Utils.StringIsNullOrEmpty(sType) Then
                sType = "All Types"
            End If

            Dim ev As EventClass = Nothing

            ' With no filter at all, every event is returned.
            If Group = "All Groups" And sType = "All Types" Then
                If colEventsRaw.Count > 0 Then
                    SyncLock colEventsRaw.SyncRoot
                        For count As Integer = 0 To colEventsRaw.Count - 1
                            ev = CType(colEventsRaw.GetByIndex(count), EventClass)
                            If ev IsNot Nothing Then
                                evList.Add(ev)
                            End If
                        Next
                    End SyncLock
                End If
                Return evList
            End If

            ' The three filtered cases follow, each ending in a Return: type only, group only, and
            ' group with type.
            If Not Global_Utils.StringIsNullOrEmpty(Group) Then

                If Group = "All Groups" Then
                    If colEventsRaw.Count > 0 Then
                        SyncLock colEventsRaw.SyncRoot
                            For count As Integer = 0 To colEventsRaw.Count - 1
                                ev = CType(colEventsRaw.GetByIndex(count), EventClass)
                                If ev IsNot Nothing Then
                                    If Not Global_Utils.StringIsNullOrEmpty(ev.sType) AndAlso sType.Trim.ToLower = ev.sType.Trim.ToLower Then
                                        evList.Add(ev)
                                    End If
                                End If
                            Next
                        End SyncLock
                    End If
                    Return evList
                End If

                ' Matches on the group name, so events whose group object is missing or unnamed
                ' never appear in a group-filtered result.
                If sType = "All Types" Then
                    If colEventsRaw.Count > 0 Then
                        SyncLock colEventsRaw.SyncRoot
                            For count As Integer = 0 To colEventsRaw.Count - 1
                                ev = CType(colEventsRaw.GetByIndex(count), EventClass)
                                If ev IsNot Nothing AndAlso ev.EvGroup IsNot Nothing Then
                                    If Not Global_Utils.StringIsNullOrEmpty(ev.EvGroup.Group) AndAlso ev.EvGroup.Group.Trim.ToLower = Group.Trim.ToLower Then
                                        evList.Add(ev)
                                    End If
                                End If
                            Next
                        End SyncLock
                    End If
                    Return evList
                End If

                If colEventsRaw.Count > 0 Then
                    SyncLock colEventsRaw.SyncRoot
                        For count As Integer = 0 To colEventsRaw.Count - 1
                            ev = CType(colEventsRaw.GetByIndex(count), EventClass)
                            If ev IsNot Nothing AndAlso ev.EvGroup IsNot Nothing Then
                                If Not Global_Utils.StringIsNullOrEmpty(ev.EvGroup.Group) Then
                                    If Not Global_Utils.StringIsNullOrEmpty(ev.sType) AndAlso ev.EvGroup.Group.Trim.ToLower = Group.Trim.ToLower AndAlso ev.sType.Trim.ToLower = sType.Trim.ToLower Then
                                        evList.Add(ev)
                                    End If
                                End If
                            End If
                        Next
                    End SyncLock
                End If
            End If

            If Not Global_Utils.StringIsNullOrEmpty(sType) Then
                If sType = "All Types" Then
                    If colEventsRaw.Count > 0 Then
                        SyncLock colEventsRaw.SyncRoot
                            For count As Integer = 0 To colEventsRaw.Count - 1
                                ev = CType(colEventsRaw.GetByIndex(count), EventClass)
                                If ev IsNot Nothing AndAlso ev.EvGroup IsNot Nothing Then
                                    If Not Global_Utils.StringIsNullOrEmpty(ev.EvGroup.Group) AndAlso ev.EvGroup.Group.Trim.ToLower = Group.Trim.ToLower Then
                                        evList.Add(ev)
                                    End If
                                End If
                            Next
                        End SyncLock
                    End If
                    Return evList
                End If
            End If

            Return evList

        End SyncLock

    End Function

    ''' <summary>
    ''' Brings the group maps in line after an event's group has changed. If OldGroup is named and
    ''' no event remains in it, that group is removed from both maps and from storage. The event's
    ''' own group is then registered if it is unknown, or the event is pointed at the registered
    ''' group of that name. An event with no group name is attached to "Ungrouped", which is created
    ''' if missing.
    ''' </summary>
    Public Sub EvGroupChangeCheck(ByRef ev As EventClass, OldGroup As String)
        'make sure the event manager collection is upto date with the event group collection
        'Lets remove the old group if no more events in that group
        Dim event1 As EventClass = Nothing
        Dim eventG As EventGroup = Nothing

        ' The old group is checked after the event's change has been made. If the event still
        ' names the old group, the group counts as in use and is kept.
        If Not Global_Utils.StringIsNullOrEmpty(OldGroup) Then
            'check if old group has events and remove it if not
            Dim inList As Boolean = False
            SyncLock colEventsRaw.SyncRoot
                For count As Integer = 0 To colEventsRaw.Count - 1
                    event1 = CType(colEventsRaw.GetByIndex(count), EventClass)
                    If (event1 IsNot Nothing) AndAlso (event1.EvGroup IsNot Nothing) Then
                        If Not Global_Utils.StringIsNullOrEmpty(event1.EvGroup.Group) Then
                            If event1.EvGroup.Group.Trim.ToLower = OldGroup.Trim.ToLower Then
                                inList = True
                                Exit For
                            End If
                        End If
                    End If

                Next
            End SyncLock
            If inList = False Then
                'remove old group if the only event was deleted or is changing its group
                'remove this event first
                Try
                    SyncLock colEventGroups.SyncRoot
                        ' SortedList.Remove does nothing when the key is missing, so an already
                        ' removed group is not an error.
                        colEventGroups.Remove(OldGroup.Trim.ToLower)
                    End SyncLock
                Catch ex As Exception

                End Try
                Dim sRem As String = ""
                'lets find the reference key anyway  
                Try
                    ' The ref map is keyed by reference, not name, so the key is found by
                    ' searching for a group object with the old name. Only the first match is
                    ' removed.
                    For ref As Integer = 0 To colEventGroupsRef.Count - 1
                        eventG = CType(colEventGroupsRef.GetByIndex(ref), EventGroup)
                        If eventG IsNot Nothing Then
                            If Not Global_Utils.StringIsNullOrEmpty(eventG.Group) Then
                                If eventG.Group.Trim.ToLower = OldGroup.Trim.ToLower Then
                                    sRem = colEventGroupsRef.GetKey(ref).ToString
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                    If Not Global_Utils.StringIsNullOrEmpty(sRem) Then
                        SyncLock colEventGroupsRef.SyncRoot
                            colEventGroupsRef.Remove(sRem)
                        End SyncLock
                    End If
                Catch ex As Exception

                End Try

                'note we are not going to get devices corresponding to the growing list of orphan groups,
                'going to leave that as an admin function
                Try
                    ' Removes the group from storage by its trimmed name, with 0 as the reference
                    ' argument.
                    SyvoNiaEvents.DoDBConfigItem(DBDoWhat.DeleteEventGroup, OldGroup.Trim, 0)
                Catch ex As Exception

                End Try

            End If
        End If


        ' Second half: make sure the event's current group is present in both maps.
        If ev IsNot Nothing Then

            If ev.EvGroup IsNot Nothing AndAlso Not Global_Utils.StringIsNullOrEmpty(ev.EvGroup.Group) Then

                'Lets check to see that it needs to be added

                Dim g As EventGroup = Nothing

                g = Nothing

                g = GetEvGroup(ev.EvGroup.Group)

                ' No group is registered under this name, so the event's own group object gets
                ' registered in both maps.
                If g Is Nothing Then
                    'we need to add a group

                    If String.IsNullOrEmpty(ev.EvGroup.Group) Then
                        ev.EvGroup.Group = "Ungrouped"
                    End If

                    If ev.EvGroup.Ref < 1 Then
                        ev.EvGroup.Ref = Global_Vars2.EventManager.GetUniqueEvGroupID
                    End If

                    'Check if group is in group collection
                    If Not colEventGroups.ContainsKey(ev.EvGroup.Group.Trim.ToLower) Then
                        Try
                            SyncLock colEventGroups.SyncRoot
                                colEventGroups.Add(ev.EvGroup.Group.Trim.ToLower, ev.EvGroup)
                            End SyncLock
                        Catch ex As Exception

                        End Try
                    End If

                    ' Draws new references until the "K" key is free, so the Add below cannot
                    ' clash with another group's entry. The name map holds the same object, so it
                    ' picks up the final reference.
                    While colEventGroupsRef.ContainsKey("K" & ev.EvGroup.Ref.ToString)
                        ev.EvGroup.Ref = GetUniqueEvGroupID()
                    End While

                    Try
                        SyncLock colEventGroupsRef.SyncRoot
                            colEventGroupsRef.Add("K" & ev.EvGroup.Ref.ToString, ev.EvGroup)
                        End SyncLock
                    Catch ex As Exception

                    End Try


                Else
                    'event is in group structure
                    ev.SetEvGroup = g.Ref
                    If ev.EvGroup.Ref < 1 Then
                        ev.EvGroup.Ref = GetUniqueEvGroupID()
                    End If
                End If
            Else
                'no group specified
                Dim g As EventGroup = Nothing

                ' No group name on the event: it joins the "Ungrouped" group, which is looked up
                ' by name.
                g = GetEvGroup("Ungrouped")

                If g Is Nothing Then
                    'check evmanager collection

                    g = Nothing
                    Try
                        g = Global_Vars2.EventManager.GetEvGroup("Ungrouped")
                    Catch ex As Exception
                        g = Nothing
                    End Try

                    If g Is Nothing Then
                        'need to add a group
                        g = New EventGroup
                        g.Group = "Ungrouped"
                        Try
                            ' AddGroup assigns a reference and persists the group. If it throws, g
                            ' still exists and the event is pointed at whatever reference g holds.
                            Global_Vars2.EventManager.AddGroup(g)
                        Catch ex As Exception

                        End Try
                    End If

                    If g IsNot Nothing Then
                        ev.SetEvGroup = g.Ref
                    End If
                Else
                    ev.SetEvGroup = g.Ref
                    If ev.EvGroup.Ref < 1 Then
                        ev.EvGroup.Ref = GetUniqueEvGroupID()
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds an event to the collections. A missing reference is generated. A missing group becomes
    ''' "Ungrouped". The name is made unique before the event is stored by reference and by name.
    ''' Its plug-in trigger and action references are then registered. Returns False for Nothing,
    ''' for a failed reference, or when storing by reference throws, e.g. a reference already in
    ''' use. With SaveToFile set, the event is also persisted and announced.
    ''' </summary>
    Public Function AddEvent(ByRef ev As EventClass, Optional SaveToFile As Boolean = True) As Boolean
        ' Adds a new event object to the event collection

        If ev Is Nothing Then
            Return False
        End If

        If Global_Utils.StringIsNullOrEmpty(ev.sType) Then
            ev.sType = ""
        End If

        ' A reference already set by the caller is kept as it is. Whether it is free is only found
        ' out when the Add below runs.
        If ev.evRef < 1 Then
            ev.evRef = Me.GenEvRef
        End If

        ' GenEvRef returns -1 once the event limit is exceeded, so the add is refused here.
        If ev.evRef < 1 Then
            WriteMon("Error", "Failed to generate an event reference ID for the event being added to HomeSeer.", "", 0, "HomeSeer", 0, True)
            Return False
        End If

        ' Add the event to the collection

        Try

            ' The group is settled before the trigger references are registered, because
            ' AddTrigRefsFromEvent and AddActRefsFromEvent also walk the group's global conditions
            ' and actions.
            If ev.EvGroup Is Nothing Then
                Dim g As EventGroup = Nothing
                Try
                    g = Me.GetEvGroup("Ungrouped")
                Catch ex As Exception
                    g = Nothing
                End Try

                If g Is Nothing Then
                    g = New EventGroup
                    g.Group = "Ungrouped"
                End If

                Me.AddGroup(g)

                ev.SetEvGroup = g.Ref

            End If

            ' Must run before the name map Add below. A repeat such as "Lights" becomes "Lights -
            ' 1", so the name key stays unique.
            ev.Name = Me.MakeNameUnique(ev.Name)

            ' Throws if this reference key is already present. The handler then logs the problem
            ' and returns False, and the name map is left unchanged.
            Me.colEvents.Add("K" & ev.evRef.ToString, ev)

            If Global_Utils.StringIsNullOrEmpty(ev.Name) Then
                ev.Name = "UnNamed " & ev.evRef.ToString

            End If

            ' A clash in the name map is ignored, and the event stays reachable by reference only.
            Try
                Me.colEVE_Sorted.Add(ev.Name.Trim.ToLower, ev)
            Catch ex As Exception

            End Try

            If Global_Utils.StringIsNullOrEmpty(ev.sType) Then
                ev.sType = ""
            End If

            ' Failing to register plug-in references is logged but does not fail the add, since
            ' the event is already stored.
            Try
                Me.AddTrigRefsFromEvent(ev)
            Catch ex As Exception
                fDEBUG_EVENTS("Error, exception adding event trigger reference from event " & Global_Utils.EventName(ev.Name) & ": " & ex.Message)
            End Try

            Try
                Me.AddActRefsFromEvent(ev)
            Catch ex As Exception
                fDEBUG_EVENTS("Error, exception adding event action reference from event " & Global_Utils.EventName(ev.Name) & ": " & ex.Message)
            End Try

            ' Callers rebuilding from storage can pass False to skip the save and the change
            ' notice.
            If (SaveToFile = True) Then
                SyvoNiaEvents.SetConfigChangeEvent(EConfigChangeTarget.Event, 0, ev.evRef, EConfigChangeAction.Added, "Event Added")
                SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef)
            End If
            Return True

        Catch ex As Exception
            fDEBUG_EVENTS("Exception adding a new event to the collections, Name=" & ev.Name & ", Ref=" & ev.evRef.ToString & ", Exception=" & ex.Message)
            WriteMon("Error", "Exception adding a new event to the collections, Name=" & ev.Name & ", Ref=" & ev.evRef.ToString & ", Exception=" & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Registers a group under its lowercased name and its "K" reference. A blank name is stored as
    ''' a single space. A name or reference already present returns True without registering this
    ''' object, so callers should read the reference of the group that GetEvGroup returns. If the
    ''' ref-map Add fails, the name entry is removed again, keeping both maps consistent.
    ''' Persistence and notification happen only on a real add.
    ''' </summary>
    Public Function AddGroup(ByRef Group As EventGroup) As Boolean
        ' Adds a new event group object to the event group collections

        If Group Is Nothing Then
            Return False
        End If

        If Group.Group Is Nothing Then
            Return False
        End If

        Dim sGroup As String = ""

        ' The name is rewritten to one space so that it matches the key GetEvGroup uses for blank
        ' names.
        If String.IsNullOrEmpty(Group.Group.Trim) Then
            sGroup = " "
            Group.Group = sGroup
        Else
            sGroup = Group.Group.Trim.ToLower
        End If

        ' An existing group with this name wins, and the passed object is not stored or saved.
        If Me.colEventGroups.ContainsKey(sGroup) Then
            Return True
        End If

        If Group.Ref < 1 Then
            Group.Ref = GetUniqueEvGroupID()
        End If

        ' A reference already held by another group also returns True without adding. The passed
        ' object has had its reference set but is not stored.
        If Me.colEventGroupsRef.ContainsKey("K" & Group.Ref.ToString) Then
            Return True
        End If


        Try
            SyncLock colEventGroups.SyncRoot
                Me.colEventGroups.Add(sGroup, Group)
            End SyncLock
        Catch ex As Exception
            Return False
        End Try

        Try
            SyncLock colEventGroupsRef.SyncRoot
                Me.colEventGroupsRef.Add("K" & Group.Ref.ToString, Group)
            End SyncLock
        Catch ex As Exception
            ' Undoes the name-map entry, so that a group never exists in only one of the two maps.
            Try
                SyncLock colEventGroups.SyncRoot
                    Me.colEventGroups.Remove(sGroup)
                End SyncLock
            Catch Exception As Exception
            End Try
            Return False
        End Try


        ' Saved and announced only after both maps accepted the group.
        SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveEventGroup, Group, Group.Ref)
        SyvoNiaEvents.SetConfigChangeEvent(EConfigChangeTarget.Group, 0, Group.Ref, EConfigChangeAction.Added, "Group Added=" & Group.Group)

        Return True

    End Function

    ''' <summary>
    ''' Returns a name not yet present in the name map, comparing trimmed lowercased text. A free
    ''' name is returned unchanged. Otherwise " - 1", " - 2" and so on are appended until a free one
    ''' turns up; e.g. if "Lights" and "Lights - 1" are taken, the result is "Lights - 2". A blank
    ''' name is treated as "UnNamed Event".
    ''' </summary>
    Public Function MakeNameUnique(Name As String) As String

        Dim sName As String = ""

        ' Rebuilds the name map if it is missing, which can happen after deserialization because
        ' the constructor does not run then.
        If colEVE_S Is Nothing Then
            colEVE_S = New Collections.SortedList
        End If

        If colEVE_Sorted Is Nothing Then
            Me.colEVE_Sorted = Collections.SortedList.Synchronized(colEVE_S)
            Return Name
        End If

        ' Blank names go through the same uniqueness check, under a default name.
        If Global_Utils.StringIsNullOrEmpty(Name) Then
            Return MakeNameUnique("UnNamed Event")
        End If

        If Me.colEVE_Sorted.ContainsKey(Name.Trim.ToLower) = False Then
            Return Name
        End If

        ' The counter starts at 1 and climbs by one on each taken candidate.
        Dim i As Short = 1

        Do
            sName = Name & " - " & i.ToString
            If Me.colEVE_Sorted.ContainsKey(sName.Trim.ToLower) Then
                ' keep trying
            Else
                Return sName
            End If
            i += 1S
        Loop

    End Function

    ''' <summary>
    ''' Draws random trigger references in the range 1 to 9999 until one is not a key in
    ''' colTrigRefs. Randomize reseeds the legacy generator on every pass.
    ''' </summary>
    Public Function GenTrigRef() As Integer
        ' Generates a unique trigger reference ID maintained by the responding trigger class

        Dim iRef As Integer
        Dim trigP As EvTrig_BASE = Nothing
        Dim dGot As Boolean

        Do
            Randomize()
            ' Rnd gives a value in [0, 1), so 9999 * Rnd() + 1 truncated lies between 1 and 9999.
            iRef = System.Convert.ToInt32(Int((9999 * Rnd()) + 1))

            dGot = False
            'this should not throw an exception, since this is a sync collection it cannot lock up

            Try

                ' The SortedList indexer returns Nothing for a missing key, so a free reference
                ' leads to the return below rather than to an exception.
                trigP = CType(Me.colTrigRefs.Item("K" & iRef.ToString), EvTrig_BASE)
                dGot = True

            Catch ex As Exception
                Return iRef
            End Try

            ' A free slot ends the search. A taken one leaves dGot True, so the loop draws again.
            If trigP Is Nothing Then
                Return iRef
            End If
        Loop Until dGot = False

        Return iRef

    End Function

    ''' <summary>
    ''' Action counterpart of GenTrigRef: random references from 1 to 9999, redrawn until no key in
    ''' colActRefs holds the value.
    ''' </summary>
    Public Function GenActRef() As Integer
        ' Generates a unique action reference ID maintained by the responding action class

        Dim iRef As Integer
        Dim actP As EvAct_BASE = Nothing
        Dim dGot As Boolean

        Do
            Randomize()
            iRef = System.Convert.ToInt32(Int((9999 * Rnd()) + 1))

            dGot = False
            'this should not throw an exception, since this is a sync collection it cannot lock up

            Try
                actP = CType(Me.colActRefs.Item("K" & iRef.ToString), EvAct_BASE)
                dGot = True

            Catch ex As Exception
                Return iRef
            End Try

            If actP Is Nothing Then
                Return iRef
            End If
        Loop Until dGot = False

        Return iRef

    End Function

    ''' <summary>
    ''' Registers a plug-in trigger under "K" plus its UID, so that it can be found later by
    ''' reference. Other trigger types return Bad_Object. A missing UID is generated and written
    ''' into the trigger itself. An existing key returns AlreadyExists and keeps the entry already
    ''' stored.
    ''' </summary>
    Public Function AddTrigRef(ByRef Trig As EvTrig_BASE) As eTrigActRefStatus
        'Adds the trigger to the lookup list of plug-in triggers needed to respond to a trigger variant request

        If Trig Is Nothing Then
            Return eTrigActRefStatus.Bad_Object
        End If

        If Trig.TriggerType <> TRIGGER_TYPE.TYPE_PLUGIN Then
            Return eTrigActRefStatus.Bad_Object
        End If

        'Make a copy as a plug-in trigger class 
        Dim trigP As EvTrig_PLUGIN = Nothing

        Try
            trigP = CType(Trig, EvTrig_PLUGIN)
        Catch ex As Exception
            trigP = Nothing
        End Try

        If trigP Is Nothing Then Return eTrigActRefStatus.Error_Unknown

        ' The new UID is stored on the trigger, so it keeps the same reference for later removal
        ' by RemoveTrigRef.
        If trigP.mvarTI.UID < 1 Then
            trigP.mvarTI.UID = Me.GenTrigRef
        End If

        ' An event sharing group global conditions with another event reaches this check. Those
        ' conditions stay registered once.
        If colTrigRefs.ContainsKey("K" & trigP.mvarTI.UID.ToString) Then
            Return eTrigActRefStatus.AlreadyExists
        End If

        Try
            SyncLock colTrigRefs.SyncRoot
                Me.colTrigRefs.Add("K" & trigP.mvarTI.UID.ToString, trigP)
            End SyncLock
        Catch ex As Exception
            Return eTrigActRefStatus.Error_Unknown
        End Try

        Return eTrigActRefStatus.Added

    End Function

    ''' <summary>
    ''' Removes a plug-in trigger entry by reference. It returns NotPresent if there is no such key,
    ''' and Removed on success.
    ''' </summary>
    Public Function RemoveTrigRef(TrigRef As Integer) As eTrigActRefStatus
        'Removes the trigger associated with the reference from the lookup list of plug-in triggers needed to respond to a trigger variant request

        If (Me.colTrigRefs.ContainsKey("K" & TrigRef.ToString) = True) Then
            Try
                SyncLock colTrigRefs.SyncRoot
                    Me.colTrigRefs.Remove("K" & TrigRef.ToString)
                End SyncLock
            Catch ex As Exception
                Return eTrigActRefStatus.Error_Unknown
            End Try
        Else
            Return eTrigActRefStatus.NotPresent
        End If

        Return eTrigActRefStatus.Removed

    End Function

    ''' <summary>
    ''' Removes a plug-in trigger entry using the UID held on the trigger. Non-plug-in triggers
    ''' return Bad_Object.
    ''' </summary>
    Public Function RemoveTrigRef(ByRef Trig As EvTrig_BASE) As eTrigActRefStatus
        'Removes the trigger associated with the reference from the lookup list of plug-in triggers needed to respond to a trigger variant request

        If Trig Is Nothing Then
            Return eTrigActRefStatus.Bad_Object
        End If

        If Trig.TriggerType <> TRIGGER_TYPE.TYPE_PLUGIN Then
            Return eTrigActRefStatus.Bad_Object
        End If

        Dim trigP As EvTrig_PLUGIN = Nothing

        Try
            trigP = CType(Trig, EvTrig_PLUGIN)
        Catch ex As Exception
            trigP = Nothing
        End Try

        If trigP Is Nothing Then Return eTrigActRefStatus.Error_Unknown

        Dim iRef As Integer

        iRef = trigP.mvarTI.UID

        ' A trigger that never received a UID cannot have been registered, so it returns
        ' NotPresent.
        If iRef < 1 Then Return eTrigActRefStatus.NotPresent

        If (Me.colTrigRefs.ContainsKey("K" & iRef.ToString) = True) Then
            Try
                SyncLock colTrigRefs.SyncRoot
                    Me.colTrigRefs.Remove("K" & iRef.ToString)
                End SyncLock
            Catch ex As Exception
                Return eTrigActRefStatus.Error_Unknown
            End Try
        Else
            Return eTrigActRefStatus.NotPresent
        End If

        Return eTrigActRefStatus.Removed

    End Function

    ''' <summary>
    ''' Unregisters every plug-in trigger reachable from the event: its triggers, the conditions
    ''' attached to its actions, and its group's global conditions. The same three sources are
    ''' walked by AddTrigRefsFromEvent, so the two must be kept in step.
    ''' </summary>
    Public Sub RemoveTrigRefsFromEvent(ByRef ev As EventClass)
        ' Removes all trigger references associated with specified event

        If ev Is Nothing Then Exit Sub

        If ev.Triggers IsNot Nothing Then
            If ev.Triggers.Count > 0 Then
                For Each tk As EvTrig_BASE In ev.Triggers.GetAll
                    If tk IsNot Nothing Then
                        If tk.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                            RemoveTrigRef(tk)
                        End If
                    End If
                Next
            End If
        End If

        Dim tX As EvTrig_BASE()

        ' Action conditions are a separate source from the main trigger list.
        tX = ev.GetAllActionConditions()

        If tX IsNot Nothing Then
            For Each tj As EvTrig_BASE In tX
                If tj.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                    RemoveTrigRef(tj)
                End If
            Next
        End If

        ' Global conditions belong to the group object, so they are removed together with the
        ' event's own triggers.
        If ev.EvGroup IsNot Nothing Then
            If ev.EvGroup.GlobalConditions IsNot Nothing Then
                If ev.EvGroup.GlobalConditions.Count > 0 Then
                    For Each tk As EvTrig_BASE In ev.EvGroup.GlobalConditions.GetAll
                        If tk.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                            RemoveTrigRef(tk)
                        End If
                    Next
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' Registers every plug-in trigger reachable from the event, the same three sources
    ''' RemoveTrigRefsFromEvent clears. Results of AddTrigRef are not checked, so a trigger already
    ''' present stays as it was.
    ''' </summary>
    Public Sub AddTrigRefsFromEvent(ByRef ev As EventClass)
        ' adds all trigger references associated with specified event

        If ev Is Nothing Then Exit Sub

        If ev.Triggers IsNot Nothing Then
            If ev.Triggers.Count > 0 Then
                For Each tk As EvTrig_BASE In ev.Triggers.GetAll
                    If tk IsNot Nothing Then
                        If tk.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                            AddTrigRef(tk)
                        End If
                    End If
                Next
            End If
        End If

        Dim tX As EvTrig_BASE()

        tX = ev.GetAllActionConditions()

        If tX IsNot Nothing Then
            For Each tj As EvTrig_BASE In tX
                If tj.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                    AddTrigRef(tj)
                End If
            Next
        End If

        ' The global conditions of a group are reached through each member event. For a second
        ' event of the same group they return AlreadyExists and stay registered once.
        If ev.EvGroup IsNot Nothing Then
            If ev.EvGroup.GlobalConditions IsNot Nothing Then
                If ev.EvGroup.GlobalConditions.Count > 0 Then
                    For Each tk As EvTrig_BASE In ev.EvGroup.GlobalConditions.GetAll
                        If tk.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then
                            AddTrigRef(tk)
                        End If
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Registers a plug-in action under "K" plus its UID. Other action types return Bad_Object. A
    ''' missing UID is generated and written into the action. An existing key returns AlreadyExists
    ''' and leaves the stored entry in place.
    ''' </summary>
    Public Function AddActRef(ByRef Act As EvAct_BASE) As eTrigActRefStatus
        'Adds the action to the lookup list of plug-in action needed to respond to a action variant request

        If Act Is Nothing Then Return eTrigActRefStatus.Bad_Object

        If Act.Action_Type <> ACTION_TYPE.ACTION_PLUGIN Then Return eTrigActRefStatus.Bad_Object

        'Make a copy as a plug-in action
        Dim actP As EvACT_PLUGIN = Nothing

        Try
            actP = CType(Act, EvACT_PLUGIN)
        Catch ex As Exception
            actP = Nothing
        End Try

        If actP Is Nothing Then Return eTrigActRefStatus.Error_Unknown

        ' Writes the new UID into the action, so later removal can find the same key.
        If actP.mvarAI.UID < 1 Then
            actP.mvarAI.UID = Me.GenActRef
        End If
        If colActRefs.ContainsKey("K" & actP.mvarAI.UID.ToString) Then
            Return eTrigActRefStatus.AlreadyExists
        End If

        Try
            SyncLock colActRefs.SyncRoot
                Me.colActRefs.Add("K" & actP.mvarAI.UID.ToString, actP)
            End SyncLock
        Catch ex As Exception
            Return eTrigActRefStatus.Error_Unknown
        End Try

        Return eTrigActRefStatus.Added

    End Function

    ''' <summary>
    ''' Removes a plug-in action entry by reference. It returns NotPresent if there is no such key,
    ''' and Removed on success.
    ''' </summary>
    Public Function RemoveActRef(ActRef As Integer) As eTrigActRefStatus
        ' Removes the action associated with the reference from the lookup list of plug-in actions needed to respond to a action variant request

        If (Me.colActRefs.ContainsKey("K" & ActRef.ToString) = True) Then
            Try
                SyncLock colActRefs.SyncRoot
                    Me.colActRefs.Remove("K" & ActRef.ToString)
                End SyncLock
            Catch ex As Exception
                Return eTrigActRefStatus.Error_Unknown
            End Try
        Else
            Return eTrigActRefStatus.NotPresent
        End If

        Return eTrigActRefStatus.Removed

    End Function

    ''' <summary>
    ''' Removes a plug-in action entry using the UID held on the action. An action without a UID
    ''' returns NotPresent.
    ''' </summary>
    Public Function RemoveActRef(ByRef Act As EvAct_BASE) As eTrigActRefStatus
        ' Removes the action associated with the reference from the lookup list of plug-in actions needed to respond to a action variant request

        If Act Is Nothing Then Return eTrigActRefStatus.Bad_Object

        If Act.Action_Type <> ACTION_TYPE.ACTION_PLUGIN Then Return eTrigActRefStatus.Bad_Object

        'Make a copy as a plug-in action class 
        Dim actP As EvACT_PLUGIN = Nothing

        Try
            actP = CType(Act, EvACT_PLUGIN)
        Catch ex As Exception
            actP = Nothing
        End Try

        If actP Is Nothing Then Return eTrigActRefStatus.Error_Unknown

        Dim iRef As Integer

        iRef = actP.mvarAI.UID

        If iRef < 1 Then
            Return eTrigActRefStatus.NotPresent
        End If

        If (Me.colActRefs.ContainsKey("K" & iRef.ToString) = True) Then
            Try
                SyncLock colActRefs.SyncRoot
                    Me.colActRefs.Remove("K" & iRef.ToString)
                End SyncLock
            Catch ex As Exception
                Return eTrigActRefStatus.Error_Unknown
            End Try
        Else
            Return eTrigActRefStatus.NotPresent
        End If

        Return eTrigActRefStatus.Removed

    End Function

    ''' <summary>
    ''' Unregisters the plug-in actions of the event and of its group's global actions, mirroring
    ''' AddActRefsFromEvent.
    ''' </summary>
    Public Sub RemoveActRefsFromEvent(ByRef ev As EventClass)
        ' Removes all action references associated with specified event

        If ev Is Nothing Then Exit Sub

        Dim aX As EvAct_BASE()

        aX = ev.GetEventActions

        If aX IsNot Nothing AndAlso aX.Count > 0 Then
            For Each ak As EvAct_BASE In aX
                If ak IsNot Nothing Then
                    If ak.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                        RemoveActRef(ak)
                    End If
                End If
            Next
        End If
        If ev.EvGroup IsNot Nothing Then
            If ev.EvGroup.GlobalActions IsNot Nothing Then
                If ev.EvGroup.GlobalActions.Count > 0 Then
                    For Each ak As EvAct_BASE In ev.EvGroup.GlobalActions.GetAll
                        If ak.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                            RemoveActRef(ak)
                        End If
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Registers the plug-in actions of the event and of its group's global actions. For a group's
    ''' actions already registered through another event, AddActRef returns AlreadyExists.
    ''' </summary>
    Public Sub AddActRefsFromEvent(ByRef ev As EventClass)
        ' Adds all action references associated with specified event

        If ev Is Nothing Then Exit Sub

        Dim aX As EvAct_BASE()

        aX = ev.GetEventActions

        If aX IsNot Nothing AndAlso aX.Count > 0 Then
            For Each ak As EvAct_BASE In aX
                If ak IsNot Nothing Then
                    If ak.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                        AddActRef(ak)
                    End If
                End If
            Next
        End If
        If ev.EvGroup IsNot Nothing Then
            If ev.EvGroup.GlobalActions IsNot Nothing Then
                If ev.EvGroup.GlobalActions.Count > 0 Then
                    For Each ak As EvAct_BASE In ev.EvGroup.GlobalActions.GetAll
                        If ak.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then
                            AddActRef(ak)
                        End If
                    Next
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' The last event reference handed out. GenEvRef raises it before use, so on a new manager the
    ''' first reference tried is 2.
    ''' </summary>
    Private colref As Integer = 1

    ''' <summary>
    ''' Generates event references under GenEvRefLock: the counter is raised by one, wraps back to 1
    ''' at 16000, and then climbs past any value already used as a "K" key. For example, with the
    ''' counter at 5 and events K6 and K7 present, the result is 8. When more than 9000 events exist
    ''' it logs an error and returns -1, which AddEvent treats as failure.
    ''' </summary>
    Public Function GenEvRef() As Integer
        ' Generates a unique reference ID maintained by this manager class

        ' As of Version 1.7 this is atomized because the v-event entry point can add events
        ' to the collection at the same time that the main plug-in code

        SyncLock GenEvRefLock

            ' Raised before the uniqueness check, so a reference is not handed out twice in a row.
            colref += 1

            ' Wraps the counter back to 1 once it reaches 16000.
            If colref >= 16000 Then colref = 1

            ' Checked before searching for a free reference, so no reference is given out once the
            ' collection holds more than 9000 events.
            If colEvents.Count > 9000 Then
                WriteMon("Error", "Too many events, cannot create more than 9000 events", "", 0, "HomeSeer", 0, True)
                Return -1
            End If

            ' Climb the sequence until one is found that is unique

            Do While True

                ' Check for uniqueness
                Dim okToProceeed As Boolean = False
                ' An exception during the check leaves the flag False, which ends the loop and
                ' hands out the current value.
                Try
                    If colEvents.ContainsKey("K" & colref.ToString) Then
                        okToProceeed = True
                    End If
                Catch ex As Exception

                End Try

                ' A value with no matching key is free and ends the climb.
                If okToProceeed = False Then
                    Exit Do
                End If

                ' Climb the sequene
                colref += 1

            Loop

            Return colref

        End SyncLock

    End Function

    ''' <summary>
    ''' Serializes RemoveEvent calls, so two removals do not interleave their map updates and group
    ''' checks.
    ''' </summary>
    Private RemoveEventLock As New Object

    ''' <summary>
    ''' Removes an event by reference from both event maps and from storage, announces the change,
    ''' and unregisters its plug-in triggers and actions. If no remaining event names its group, the
    ''' group is dropped from both maps and from storage too. Returns False for a reference below 1
    ''' or one that is not present.
    ''' </summary>
    Public Function RemoveEvent(evRef As Integer) As Boolean
        'atomizing / serializing the remove events

        SyncLock RemoveEventLock

            ' Removes the event specified by the reference ID from the events collection if it exists

            If evRef < 1 Then Return False

            ' Remove the event to the collection

            Dim e As EventClass = Nothing

            Try
                e = CType(Me.colEvents.Item("K" & evRef.ToString), EventClass)
            Catch ex As Exception
                e = Nothing
            End Try

            If e Is Nothing Then
                'Not in the collection
                Return False
            End If

            ' The group name and reference are captured first, because the group test below runs
            ' after the event has left the collection.
            Dim sGroup As String = ""
            Dim GroupRef As Integer = -1

            If e.EvGroup IsNot Nothing Then
                sGroup = e.EvGroup.Group
                GroupRef = e.EvGroup.Ref
            End If

            'Remove from primary list
            Me.colEvents.Remove("K" & evRef.ToString)

            'Remove from alpha sorted list
            Me.colEVE_Sorted.Remove(e.Name.Trim.ToLower)

            ' The event is removed from the maps first and from storage afterwards. Nothing is
            ' passed as the object, only the reference.
            SyvoNiaEvents.DoDBConfigItem(DBDoWhat.DeleteEvent, Nothing, evRef)
            SyvoNiaEvents.SetConfigChangeEvent(EConfigChangeTarget.Event, 0, evRef, EConfigChangeAction.Deleted, "Event Deleted")


            ' A failure to unregister references is logged but does not stop the removal, since
            ' the event is already gone from the maps.
            Try
                Me.RemoveTrigRefsFromEvent(e)
            Catch ex As Exception
                fDEBUG_EVENTS("Error, exception removing event trigger reference from event " & Global_Utils.EventName(e.Name) & ": " & ex.Message)
            End Try

            Try
                Me.RemoveActRefsFromEvent(e)
            Catch ex As Exception
                fDEBUG_EVENTS("Error, exception removing event action reference from event " & Global_Utils.EventName(e.Name) & ": " & ex.Message)
            End Try
            Dim ev2 As EventClass = Nothing
            ' The scan runs after removal, so the event being deleted does not count as keeping
            ' its group alive.
            If Not Global_Utils.StringIsNullOrEmpty(sGroup) Then
                Dim OtherEventsInGroup As Boolean = False
                SyncLock colEventsRaw.SyncRoot
                    For count As Integer = 0 To colEventsRaw.Count - 1
                        ev2 = CType(colEventsRaw.GetByIndex(count), EventClass)
                        If ev2 IsNot Nothing Then
                            If ev2.EvGroup IsNot Nothing Then
                                If Not Global_Utils.StringIsNullOrEmpty(ev2.EvGroup.Group) Then
                                    If ev2.EvGroup.Group.Trim.ToLower = sGroup.Trim.ToLower Then
                                        OtherEventsInGroup = True
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next
                End SyncLock
                ' The last event of the group is gone, so the group is removed from both maps and
                ' from storage, each step guarded separately.
                If OtherEventsInGroup = False Then
                    'remove the group from groups collection
                    Try
                        colEventGroups.Remove(sGroup.Trim.ToLower)
                    Catch ex As Exception

                    End Try
                    Try
                        colEventGroupsRef.Remove("K" & GroupRef.ToString)
                    Catch ex As Exception

                    End Try
                    Try
                        SyvoNiaEvents.DoDBConfigItem(DBDoWhat.DeleteEventGroup, sGroup, 0)
                    Catch ex As Exception

                    End Try

                    SyvoNiaEvents.SetConfigChangeEvent(EConfigChangeTarget.Group, 0, GroupRef, EConfigChangeAction.Deleted, "Deleted Event Group=" & sGroup)
                End If
            End If

            CheckSpecialTriggers()

            e = Nothing

            Return True

        End SyncLock

    End Function

    ''' <summary>
    ''' Deletes every group that GetEvents finds no events for, removing it from storage, from both
    ''' maps, and announcing the change. It walks an array snapshot, so removing groups from the
    ''' maps during the loop does not disturb the iteration.
    ''' </summary>
    Public Sub RemoveOrphanGroups()

        Dim groupList As EventGroup() = Nothing
        ' The snapshot comes through the global EventManager instance.
        groupList = Global_Vars2.EventManager.DBGetGroups()

        If Not groupList Is Nothing Then

            If groupList.Count > 0 Then

                Dim events As List(Of EventClass) = Nothing
                Dim DeleteMe As Boolean

                For Each g As EventGroup In groupList
                    If Not g Is Nothing Then
                        DeleteMe = False
                        Try
                            events = Global_Vars2.EventManager.GetEvents(g.Group, "All Types")
                        Catch ex As Exception
                            events = Nothing
                        End Try
                        ' A failed lookup is treated the same as an empty group, so the group is
                        ' deleted.
                        If events Is Nothing Then
                            DeleteMe = True
                        ElseIf events.Count < 1 Then
                            DeleteMe = True
                        End If
                        If DeleteMe = True Then
                            'this is an orphan
                            SyvoNiaEvents.DoDBConfigItem(DBDoWhat.DeleteEventGroup, g.Group, g.Ref)
                            'remove the group event grps
                            Try
                                SyncLock colEventGroups.SyncRoot
                                    colEventGroups.Remove(g.Group.Trim.ToLower)
                                End SyncLock
                            Catch ex As Exception

                            End Try
                            Try
                                SyncLock colEventGroupsRef.SyncRoot
                                    colEventGroupsRef.Remove("K" & g.Ref.ToString)
                                End SyncLock
                            Catch ex As Exception

                            End Try

                            SyvoNiaEvents.SetConfigChangeEvent(EConfigChangeTarget.Group, 0, g.Ref, EConfigChangeAction.Deleted, "Event Group Deleted = " & g.Group)

                        End If

                    End If
                Next

            End If
        End If

    End Sub

    Public Sub CheckSpecialTriggers()

    End Sub

    ''' <summary>
    ''' Announces the deletion of all events and groups, then empties every in-memory collection,
    ''' including timers, counters and plug-in references. No storage or device call is made here.
    ''' </summary>
    Public Sub RemoveAllEventsIHopeYouKnowWhatYouAreDoing()
        'This should only be accessible by the system manager
        'For Debug and Dev only

        Try
            SyvoNiaEvents.SetConfigChangeEvent(EConfigChangeTarget.Event, 0, 0, EConfigChangeAction.Deleted, "ALL EVENTS DELETED")
            SyvoNiaEvents.SetConfigChangeEvent(EConfigChangeTarget.Group, 0, 0, EConfigChangeAction.Deleted, "ALL EVENT GROUPS DELETED")

            ' Clear is skipped on empty collections. Timers and counters below are cleared
            ' unconditionally.
            If colEvents.Count > 0 Then
                colEvents.Clear()
            End If

            If colEventGroups.Count > 0 Then
                colEventGroups.Clear()
            End If

            If colEventGroupsRef.Count > 0 Then
                colEventGroupsRef.Clear()
            End If

            colTimers.Clear()

            colCounters.Clear()


            If colEVE_Sorted.Count > 0 Then
                colEVE_Sorted.Clear()
            End If

            If colTrigRefs.Count > 0 Then
                colTrigRefs.Clear()
            End If

            If colActRefs.Count > 0 Then
                colActRefs.Clear()
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception clearing event collections: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

    End Sub

    ''' <summary>
    ''' Finds a group by name, case-insensitively and ignoring outer spaces. A blank name maps to
    ''' the single-space key that AddGroup uses. Nothing in, or an unknown name, returns Nothing.
    ''' </summary>
    Public Function GetEvGroup(Group As String) As EventGroup

        If Group Is Nothing Then Return Nothing

        Dim sKey As String = ""

        ' Mirrors AddGroup's handling of blank names, so that a blank group can be found again.
        If String.IsNullOrEmpty(Group.Trim) Then
            sKey = " "
        Else
            sKey = Group.Trim.ToLower
        End If

        Dim eg As EventGroup = Nothing

        Try
            eg = CType(colEventGroups.Item(sKey), EventGroup)
        Catch ex As Exception
            eg = Nothing
        End Try

        Return eg

    End Function

    ''' <summary>
    ''' Returns the registered groups in name-key order. The result is never Nothing: a missing or
    ''' empty map, or an exception, gives an empty or partial list.
    ''' </summary>
    Public Function GetAllEvGroups() As List(Of EventGroup)

        Dim egl As New List(Of EventGroup)

        Try
            If colEventGroups Is Nothing Then Return egl

            If colEventGroups.Count < 1 Then Return egl

            Dim g As EventGroup = Nothing

            For count As Integer = 0 To colEventGroups.Count - 1

                g = CType(colEventGroups.GetByIndex(count), EventGroup)
                If g IsNot Nothing Then
                    egl.Add(g)
                End If
            Next

            Return egl
        Catch ex As Exception
            Return egl
        End Try


    End Function

    ''' <summary>
    ''' True if any event's group name matches, case-insensitively. Returning inside the SyncLock
    ''' releases the lock.
    ''' </summary>
    Public Function EvGroupInUse(sGroup As String) As Boolean
        'this is used to determine if a Group can be deleated from the system, its only used by the event editor
        If Global_Utils.StringIsNullOrEmpty(sGroup) = True Then
            Return False
        End If

        If colEventsRaw.Count < 1 Then Return False

        Dim ev As EventClass = Nothing

        SyncLock colEventsRaw.SyncRoot
            For count As Integer = 0 To colEventsRaw.Count - 1

                ev = CType(colEventsRaw.GetByIndex(count), EventClass)

                If ev IsNot Nothing Then
                    If ev.EvGroup IsNot Nothing Then
                        If ev.EvGroup.Group IsNot Nothing Then
                            If ev.EvGroup.Group.Trim.ToLower = sGroup.Trim.ToLower Then
                                Return True
                            End If
                        End If
                    End If
                End If
            Next
        End SyncLock

        Return False

    End Function

    ''' <summary>
    ''' Finds a group by its reference through the "K" key. References below 1 are never registered,
    ''' so they return Nothing.
    ''' </summary>
    Public Function GetEvGroup(GroupRef As Integer) As EventGroup

        If GroupRef < 1 Then Return Nothing

        Dim eg As EventGroup = Nothing

        Try
            eg = CType(colEventGroupsRef.Item("K" & GroupRef.ToString), EventGroup)
        Catch ex As Exception
            eg = Nothing
        End Try

        Return eg

    End Function

    ''' <summary>
    ''' Returns events whose main triggers include a device-value trigger on the given device, or
    ''' one flagged AnyDevice. Each event is added at most once.
    ''' </summary>
    Public Function GetEventsWithDeviceTrigger(dvRef As Integer) As List(Of EventClass)

        'Get all events in the Raw Event Collection For only this device
        Dim evCol As New List(Of EventClass)

        Dim evr As EventClass = Nothing
        Dim tmpRC As EvTrig_DEVICE_VALUE = Nothing
        Dim trigs As EvTrig_BASE()

        SyncLock colEventsRaw.SyncRoot
            For count As Integer = 0 To colEventsRaw.Count - 1
                evr = CType(colEventsRaw.GetByIndex(count), EventClass)

                If evr IsNot Nothing Then

                    ' Only main triggers are searched. Group conditions and action conditions are
                    ' not part of this search.
                    trigs = evr.Triggers.GetAllMains
                    If trigs IsNot Nothing AndAlso trigs.Count >= 1 Then
                        For Each trig As EvTrig_BASE In trigs
                            If trig IsNot Nothing Then
                                If trig.TriggerType = TRIGGER_TYPE.TYPE_VALUE_CHANGE Then
                                    'Make a copy as a device change class
                                    tmpRC = Nothing
                                    Try
                                        tmpRC = CType(trig, EvTrig_DEVICE_VALUE)
                                    Catch ex As Exception
                                        tmpRC = Nothing
                                    End Try

                                    If tmpRC IsNot Nothing Then
                                        ' Exit For stops at the first matching trigger, so an
                                        ' event with two matching triggers still appears once.
                                        If tmpRC.ev_trig_dvRef = dvRef Or tmpRC.AnyDevice Then
                                            evCol.Add(evr)
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If

                End If
            Next
        End SyncLock

        Return evCol

    End Function

    ''' <summary>
    ''' Returns events with a main counter trigger naming this counter, case-insensitively. A blank
    ''' name gives an empty list.
    ''' </summary>
    Public Function GetEventsWithCounterTrigger(CounterName As String) As List(Of EventClass)

        'Get all events in the Raw Event Collection For only this counter

        Dim evCol As New List(Of EventClass)

        If Global_Utils.StringIsNullOrEmpty(CounterName) = True Then Return evCol

        Dim evr As EventClass = Nothing
        Dim tmpRC As EvTrig_COUNTER = Nothing

        Dim trigs As EvTrig_BASE()

        SyncLock colEventsRaw.SyncRoot
            For count As Integer = 0 To colEventsRaw.Count - 1
                evr = CType(colEventsRaw.GetByIndex(count), EventClass)

                If evr IsNot Nothing Then

                    trigs = evr.Triggers.GetAllMains
                    If trigs IsNot Nothing AndAlso trigs.Count >= 1 Then
                        For Each trig As EvTrig_BASE In trigs
                            If trig IsNot Nothing Then
                                If trig.TriggerType = TRIGGER_TYPE.TYPE_COUNTER Then
                                    'Make a copy as a counter class
                                    tmpRC = Nothing
                                    Try
                                        tmpRC = CType(trig, EvTrig_COUNTER)
                                    Catch ex As Exception
                                        tmpRC = Nothing
                                    End Try

                                    If tmpRC IsNot Nothing Then
                                        If tmpRC.CounterName.Trim.ToLower = CounterName.Trim.ToLower Then
                                            evCol.Add(evr)
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End SyncLock

        Return evCol

    End Function

    ''' <summary>
    ''' Returns events with a main timer trigger naming this timer, case-insensitively. Unlike the
    ''' counter version, a blank name returns Nothing, so callers must check for that.
    ''' </summary>
    Public Function GetEventsWithTimerTrigger(TimerName As String) As List(Of EventClass)

        'Get all events in the Raw Event Collection For only this timer

        If Global_Utils.StringIsNullOrEmpty(TimerName) = True Then Return Nothing

        Dim evCol As New List(Of EventClass)

        Dim evr As EventClass = Nothing

        Dim tmpRC As EvTrig_TIMER = Nothing

        Dim trigs As EvTrig_BASE()

        SyncLock colEventsRaw.SyncRoot
            For count As Integer = 0 To colEventsRaw.Count - 1
                evr = CType(colEventsRaw.GetByIndex(count), EventClass)

                If evr IsNot Nothing Then
                    trigs = evr.Triggers.GetAllMains
                    If trigs IsNot Nothing AndAlso trigs.Count >= 1 Then
                        For Each trig As EvTrig_BASE In trigs
                            If trig IsNot Nothing Then
                                If trig.TriggerType = TRIGGER_TYPE.TYPE_TIMER Then
                                    'Make a copy as a timer class
                                    tmpRC = Nothing
                                    Try
                                        tmpRC = CType(trig, EvTrig_TIMER)
                                    Catch ex As Exception
                                        tmpRC = Nothing
                                    End Try

                                    If tmpRC IsNot Nothing Then
                                        If tmpRC.TimerName.Trim.ToLower = TimerName.Trim.ToLower Then
                                            evCol.Add(evr)
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End SyncLock

        Return evCol

    End Function

    ''' <summary>
    ''' Returns events having at least one main trigger of the given type, each listed once.
    ''' </summary>
    Public Function GetEventsWithTrigger(Trigger As TRIGGER_TYPE) As List(Of EventClass)

        'Get all events in the Raw Event Collection with the specified trigger
        Dim evCol As New List(Of EventClass)

        Try

            Dim evr As EventClass = Nothing
            Dim trigs As EvTrig_BASE()

            SyncLock colEventsRaw.SyncRoot
                For count As Integer = 0 To colEventsRaw.Count - 1
                    evr = CType(colEventsRaw.GetByIndex(count), EventClass)

                    If evr IsNot Nothing Then
                        trigs = evr.Triggers.GetAllMains
                        If trigs IsNot Nothing AndAlso trigs.Count >= 1 Then
                            For Each trig As EvTrig_BASE In trigs
                                If trig IsNot Nothing Then
                                    If trig.TriggerType = Trigger Then
                                        evCol.Add(evr)
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End SyncLock

        Catch ex As Exception
            ' On an exception the events collected so far are still returned.
            WriteMon("Error", "Getting events in GetEventsWithTrigger: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

        Return evCol

    End Function

    ''' <summary>
    ''' Adds a timer under its trimmed lowercased name. A duplicate name returns False and the
    ''' existing timer stays. A blank name is stored under the empty key. A successful add then
    ''' ensures the timer has a virtual device.
    ''' </summary>
    Public Function AddTimer(ByRef T As clsTIMER) As Boolean

        If T Is Nothing Then Return False

        ' A missing name becomes "", so the key derivation below cannot fail on Nothing.
        If Global_Utils.StringIsNullOrEmpty(T.TimerName) = True Then T.TimerName = ""

        If colTimers.ContainsKey(T.TimerName.Trim.ToLower) Then Return False

        Try
            colTimers.Add(T.TimerName.Trim.ToLower, T)
        Catch ex As Exception
            Return False
        End Try

        ' Runs only after a real add, so a rejected duplicate does not scan the device list.
        CreateTimerDevices()

        Return True

    End Function

    ''' <summary>
    ''' Adds a counter under its trimmed lowercased name, rejecting duplicates with False. A
    ''' successful add then ensures the counter has a virtual device.
    ''' </summary>
    Public Function AddCounter(ByRef C As clsCOUNTER) As Boolean

        If C Is Nothing Then Return False

        If Global_Utils.StringIsNullOrEmpty(C.CounterName) = True Then C.CounterName = ""

        If colCounters.ContainsKey(C.CounterName.Trim.ToLower) Then Return False

        Try
            colCounters.Add(C.CounterName.Trim.ToLower, C)
        Catch ex As Exception
            Return False
        End Try

        CreateCounterDevices()

        Return True

    End Function

    ''' <summary>
    ''' Renames a counter: the old entry is removed from memory and storage, the counter's name is
    ''' changed, and it is stored again under the new key. Both names must be given, the new one
    ''' must be unused and the old one must exist. The steps are not undone on failure: if the
    ''' storage delete throws, the counter is already out of the collection.
    ''' </summary>
    Public Function CounterRename(OldName As String, NewName As String) As Boolean

        If Global_Utils.StringIsNullOrEmpty(OldName) = True Then Return False
        If Global_Utils.StringIsNullOrEmpty(NewName) = True Then Return False

        ' A new name already in use, in any letter case, is refused before anything changes.
        If CounterExists(NewName) = True Then Return False

        Dim c As clsCOUNTER = Nothing

        Try
            c = CType(colCounters.Item(OldName.Trim.ToLower), clsCOUNTER)
        Catch ex As Exception
            c = Nothing
        End Try

        If c Is Nothing Then Return False

        ' From here on each step can fail, leaving the earlier steps done.
        Try
            colCounters.Remove(OldName.Trim.ToLower)
        Catch ex As Exception
            Return False
        End Try

        ' Deletes the stored record under the old name, as given by the caller.
        Try
            SyvoNiaEvents.DoDBConfigItem(DBDoWhat.DeleteCounter, OldName, 0)
        Catch ex As Exception
            Return False
        End Try

        'rename the c
        c.CounterName = NewName.Trim

        ' The new key is the trimmed lowercased name, matching the key AddCounter would use.
        Try
            colCounters.Add(NewName.Trim.ToLower, c)
        Catch ex As Exception
            Return False
        End Try

        SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveCounter, c, 0)

        Return True

    End Function

    ''' <summary>
    ''' Renames a timer with the same steps as CounterRename: the old entry is removed from memory
    ''' and storage, the timer is renamed, then stored again under the new key. The steps are not
    ''' undone if a later one fails.
    ''' </summary>
    Public Function TimerRename(OldName As String, NewName As String) As Boolean

        If Global_Utils.StringIsNullOrEmpty(OldName) = True Then Return False
        If Global_Utils.StringIsNullOrEmpty(NewName) = True Then Return False

        If TimerExists(NewName) = True Then Return False

        Dim t As clsTIMER = Nothing

        Try
            t = CType(colTimers.Item(OldName.Trim.ToLower), clsTIMER)
        Catch ex As Exception
            t = Nothing
        End Try

        If t Is Nothing Then Return False

        ' Removal from memory and the storage delete share one handler, so a failed delete reports
        ' False after the timer has already left the collection.
        Try
            colTimers.Remove(OldName.Trim.ToLower)
            SyvoNiaEvents.DoDBConfigItem(DBDoWhat.DeleteTimer, OldName, 0)
        Catch ex As Exception
            Return False
        End Try

        'rename the t
        t.TimerName = NewName.Trim

        Try
            colTimers.Add(NewName.Trim.ToLower, t)
        Catch ex As Exception
            Return False
        End Try

        SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveTimer, t, 0)

        Return True

    End Function

    ''' <summary>
    ''' Case-insensitive check on the counter map. Blank names are never reported as existing.
    ''' </summary>
    Public Function CounterExists(CounterName As String) As Boolean

        If Global_Utils.StringIsNullOrEmpty(CounterName) = True Then Return False

        If colCounters.ContainsKey(CounterName.Trim.ToLower) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function CounterCount() As Integer

        If colCounters Is Nothing Then Return 0

        Return colCounters.Count

    End Function

    ''' <summary>
    ''' True when any event's trigger list names this timer, case-insensitively. Group conditions
    ''' and actions are not checked.
    ''' </summary>
    Public Function TimerInUse(TimerName As String) As Boolean
        'returns true and will not allow a Timer to be removed

        If Global_Utils.StringIsNullOrEmpty(TimerName) = True Then Return False

        Dim ev As EventClass

        Dim events As List(Of EventClass) = GetEvents("All Groups", "All Types")

        Dim tm As EvTrig_TIMER = Nothing

        ' The list comes from GetEvents with no filters, so every event is examined in raw-list
        ' order.
        For Each ev In events

            If ev IsNot Nothing Then

                ' process triggers
                For Each trig In ev.Triggers.GetAll()
                    ' process the trigger
                    ' how to we ask if a timer is running
                    If trig IsNot Nothing Then
                        'Does this event have a trigger that is a timer device?

                        If TypeOf trig Is EvTrig_TIMER Then

                            Try
                                tm = CType(trig, EvTrig_TIMER)
                            Catch ex As Exception
                                tm = Nothing
                            End Try

                            If tm IsNot Nothing Then
                                If tm.TimerName.Trim.ToLower = TimerName.Trim.ToLower Then
                                    Return True
                                End If
                            End If

                        End If

                    End If

                Next

            End If

        Next

        Return False

    End Function

    Public Function TimerExists(TimerName As String) As Boolean

        If Global_Utils.StringIsNullOrEmpty(TimerName) = True Then Return False

        If colTimers.ContainsKey(TimerName.Trim.ToLower) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function TimerCount() As Integer

        If colTimers Is Nothing Then Return 0

        Return colTimers.Count

    End Function

    ''' <summary>
    ''' True when any event's trigger list names this counter, case-insensitively. Group conditions
    ''' and actions are not checked.
    ''' </summary>
    Public Function CounterInUse(CounterName As String) As Boolean
        'returns true and will not allow a counter to be removed

        If Global_Utils.StringIsNullOrEmpty(CounterName) = True Then Return False

        Dim ev As EventClass

        Dim events As List(Of EventClass) = GetEvents("All Groups", "All Types")

        Dim tc As EvTrig_COUNTER = Nothing

        For Each ev In events

            If Not (ev Is Nothing) Then

                ' process triggers
                For Each trig In ev.Triggers.GetAll()

                    ' process the trigger
                    ' how to we ask if a counter is running
                    If trig IsNot Nothing Then

                        'Does this event have a trigger that is a counter device?
                        If TypeOf trig Is EvTrig_COUNTER Then
                            'Yes

                            Try
                                tc = CType(trig, EvTrig_COUNTER)
                            Catch ex As Exception
                                tc = Nothing
                            End Try

                            If tc IsNot Nothing Then
                                If tc.CounterName.Trim.ToLower = CounterName.Trim.ToLower Then
                                    Return True
                                End If
                            End If

                        End If
                    End If

                Next

            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Removes a counter, its device and its stored record. A counter that is not present counts as
    ''' removed, so True is returned. A blank name or one still used by a trigger returns False.
    ''' </summary>
    Public Function CounterRemove(CounterName As String) As Boolean

        If Global_Utils.StringIsNullOrEmpty(CounterName) = True Then Return False

        ' Nothing to remove still counts as success.
        If colCounters.ContainsKey(CounterName.Trim.ToLower) = False Then Return True

        If CounterInUse(CounterName) = True Then Return False


        Dim c As clsCOUNTER = CType(colCounters.Item(CounterName.Trim.ToLower), clsCOUNTER)

        ' The linked device is looked up by the reference saved when it was created, and removed
        ' from the system.
        If c IsNot Nothing Then
            ' remove device
            Dim d As DeviceClass = Global_Utils.GetDeviceByRef(c.DeviceRef)
            SyvoNiaEvents.RemoveDeviceFromHomeSeer(d)
        End If

        Try
            colCounters.Remove(CounterName.Trim.ToLower)
        Catch ex As Exception

        End Try

        Try
            SyvoNiaEvents.DoDBConfigItem(DBDoWhat.DeleteCounter, CounterName.Trim, 0)
        Catch ex As Exception

        End Try
        Return True

    End Function

    ''' <summary>
    ''' Removes a timer, its device and its stored record, with the same rules as CounterRemove.
    ''' </summary>
    Public Function TimerRemove(TimerName As String) As Boolean

        If Global_Utils.StringIsNullOrEmpty(TimerName) = True Then Return False

        If colTimers.ContainsKey(TimerName.Trim.ToLower) = False Then Return True

        If TimerInUse(TimerName) = True Then Return False

        Dim t As clsTIMER = CType(colTimers.Item(TimerName.Trim.ToLower), clsTIMER)

        If t IsNot Nothing Then
            ' remove device
            Dim d As DeviceClass
            d = Global_Utils.GetDeviceByRef(t.DeviceRef)
            SyvoNiaEvents.RemoveDeviceFromHomeSeer(d)
        End If

        Try
            colTimers.Remove(TimerName.Trim.ToLower)
        Catch ex As Exception

        End Try

        Try
            SyvoNiaEvents.DoDBConfigItem(DBDoWhat.DeleteTimer, TimerName.Trim, 0)
        Catch ex As Exception

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Looks up a counter by name, case-insensitively. Blank or unknown names give Nothing.
    ''' </summary>
    Public Function CounterGet(Name As String) As clsCOUNTER

        If Global_Utils.StringIsNullOrEmpty(Name) = True Then Return Nothing

        If colCounters.ContainsKey(Name.Trim.ToLower) = False Then Return Nothing

        Dim c As clsCOUNTER = Nothing

        Try
            c = CType(colCounters.Item(Name.Trim.ToLower), clsCOUNTER)
        Catch ex As Exception
            Return Nothing
        End Try

        Return c

    End Function

    ''' <summary>
    ''' Looks up a timer by name, case-insensitively. Blank or unknown names give Nothing.
    ''' </summary>
    Public Function TimerGet(Name As String) As clsTIMER

        If Global_Utils.StringIsNullOrEmpty(Name) = True Then Return Nothing

        If colTimers.ContainsKey(Name.Trim.ToLower) = False Then Return Nothing

        Dim t As clsTIMER = Nothing

        Try
            t = CType(colTimers.Item(Name.Trim.ToLower), clsTIMER)
        Catch ex As Exception
            Return Nothing
        End Try

        Return t

    End Function

    ''' <summary>
    ''' Removes timers and counters that no event uses. Names are gathered from four sources: event
    ''' triggers, group global conditions, event actions and group global actions. Those names are
    ''' lowercased like the map keys, and any entry whose key is missing from the gathered sets is
    ''' removed and deleted from storage. With no events at all, both maps are simply cleared.
    ''' Devices are not touched here.
    ''' </summary>
    Public Sub CleanTimersCounters()

        'Goal clean is walk through the event triggers and action to find timer and counter references in the system and leave what is needed then delete anything not needed

        'Get all events in master collection
        Dim AllEvents As List(Of EventClass) = Nothing

        Dim e As EventClass = Nothing

        AllEvents = GetEvents("All Groups", "All Types")

        If AllEvents IsNot Nothing Then

            ' No events means nothing can use a timer or counter, so both maps are emptied without
            ' per-entry storage deletes.
            If AllEvents.Count < 1 Then
                'No events then nuke everthing
                colCounters.Clear()

                colTimers.Clear()

                Return
            End If

            ' Sets of lowercased names in use. Key and value are the same string, since only
            ' membership matters.
            Dim timers As New SortedList
            Dim counters As New SortedList

            Dim triggerC As EvTrig_COUNTER = Nothing
            Dim triggerT As EvTrig_TIMER = Nothing


            Dim actionC As EvACT_COUNTER = Nothing
            Dim actionT As EvACT_TIMER = Nothing

            Dim n As String = ""

            ' First source: every trigger in each event's trigger list, both counter and timer
            ' triggers.
            For Each e In AllEvents
                'process main event triggers
                If e IsNot Nothing Then
                    If e.Triggers IsNot Nothing Then
                        If e.Triggers.Count >= 1 Then
                            triggerC = Nothing
                            triggerT = Nothing

                            For Each trig As EvTrig_BASE In e.Triggers.GetAll

                                If TypeOf trig Is EvTrig_COUNTER Then
                                    Try
                                        triggerC = CType(trig, EvTrig_COUNTER)
                                    Catch ex As Exception
                                        Continue For
                                    End Try

                                    n = triggerC.CounterName.Trim.ToLower

                                    If counters.ContainsKey(n) = False Then
                                        Try
                                            counters.Add(n, n)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                ElseIf TypeOf trig Is EvTrig_TIMER Then
                                    Try
                                        triggerT = CType(trig, EvTrig_TIMER)
                                    Catch ex As Exception
                                        Continue For
                                    End Try

                                    n = triggerT.TimerName.Trim.ToLower

                                    If timers.ContainsKey(n) = False Then
                                        Try
                                            timers.Add(n, n)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            'process groups
            For Each e In AllEvents
                'process group global conditions
                If e IsNot Nothing Then
                    ' Second source: the group's global conditions. They are reached through each
                    ' member event, so a group is visited once per event, but the set ignores
                    ' repeats.
                    If e.EvGroup IsNot Nothing Then
                        If e.EvGroup.GlobalConditions IsNot Nothing Then
                            If e.EvGroup.GlobalConditions.Count >= 1 Then
                                triggerC = Nothing
                                triggerT = Nothing

                                For Each trig As EvTrig_BASE In e.EvGroup.GlobalConditions.GetAll

                                    If TypeOf trig Is EvTrig_COUNTER Then
                                        Try
                                            triggerC = CType(trig, EvTrig_COUNTER)
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                        n = triggerC.CounterName.Trim.ToLower

                                        If counters.ContainsKey(n) = False Then
                                            Try
                                                counters.Add(n, n)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    ElseIf TypeOf trig Is EvTrig_TIMER Then
                                        Try
                                            triggerT = CType(trig, EvTrig_TIMER)
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                        n = triggerT.TimerName.Trim.ToLower

                                        If timers.ContainsKey(n) = False Then
                                            Try
                                                timers.Add(n, n)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Next
            ' Third source: counter and timer actions among the event's actions.
            For Each e In AllEvents
                'process actions
                If e IsNot Nothing Then
                    Dim aX As EvAct_BASE()

                    aX = e.GetEventActions

                    If aX IsNot Nothing Then
                        If aX.Count >= 1 Then
                            actionC = Nothing
                            actionT = Nothing

                            For Each act As EvAct_BASE In aX

                                If TypeOf act Is EvACT_COUNTER Then
                                    Try
                                        actionC = CType(act, EvACT_COUNTER)
                                    Catch ex As Exception
                                        Continue For
                                    End Try

                                    n = actionC.CounterName.Trim.ToLower

                                    If counters.ContainsKey(n) = False Then
                                        Try
                                            counters.Add(n, n)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                ElseIf TypeOf act Is EvACT_TIMER Then
                                    Try
                                        actionT = CType(act, EvACT_TIMER)
                                    Catch ex As Exception
                                        Continue For
                                    End Try

                                    n = actionT.TimerName.Trim.ToLower

                                    If timers.ContainsKey(n) = False Then
                                        Try
                                            timers.Add(n, n)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next
            ' Fourth source: counter and timer actions among the group's global actions.
            For Each e In AllEvents
                'process group global actions
                If e IsNot Nothing Then
                    If e.EvGroup IsNot Nothing Then
                        If e.EvGroup.GlobalActions IsNot Nothing Then
                            If e.EvGroup.GlobalActions.Count >= 1 Then
                                actionC = Nothing
                                actionT = Nothing

                                For Each act As EvAct_BASE In e.EvGroup.GlobalActions.GetAll

                                    If TypeOf act Is EvACT_COUNTER Then
                                        Try
                                            actionC = CType(act, EvACT_COUNTER)
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                        n = actionC.CounterName.Trim.ToLower

                                        If counters.ContainsKey(n) = False Then
                                            Try
                                                counters.Add(n, n)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    ElseIf TypeOf act Is EvACT_TIMER Then
                                        Try
                                            actionT = CType(act, EvACT_TIMER)
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                        n = actionT.TimerName.Trim.ToLower

                                        If timers.ContainsKey(n) = False Then
                                            Try
                                                timers.Add(n, n)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Next


' Removal by index shifts later entries, and the For bound was fixed on entry, so after each
' removal the scan restarts from index 0. For example, with keys a, b and c where b is unused, b
' is removed and the rescan checks a and c.
STARTCounters:

            For i As Integer = 0 To colCounters.Count - 1
                Dim ck As String = CStr(colCounters.GetKey(i))

                If counters.ContainsKey(ck) = False Then
                    'remove this counter from the counters collection
                    colCounters.RemoveAt(i)
                    'Tell the database
                    SyvoNiaEvents.DoDBConfigItem(DBDoWhat.DeleteCounter, ck.Trim, 0)
                    ' Restarts after every removal, so each pass removes at most one entry and the
                    ' loop ends once no unused key remains.
                    GoTo STARTCounters
                End If
            Next
' Same restart-after-removal scheme for timers.
STARTTIMERS:
            For i As Integer = 0 To colTimers.Count - 1
                Dim tk As String = CStr(colTimers.GetKey(i))
                If timers.ContainsKey(tk) = False Then
                    'remove this timer from the timers collection
                    colTimers.RemoveAt(i)
                    'Tell the database
                    SyvoNiaEvents.DoDBConfigItem(DBDoWhat.DeleteTimer, tk.Trim, 0)
                    GoTo STARTTIMERS
                End If
            Next


        End If


    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Renames an event and moves its name-map entry. It silently does nothing when the reference
    ''' is unknown, or when the new name belongs to another key. A change of letter case alone is
    ''' allowed, since old and new lowercase keys are then equal.
    ''' </summary>
    Public Sub RenameName(ref As Integer, OldName As String, NewName As String)

        Dim e As EventClass = GetEvent(ref)
        If Not e Is Nothing Then
            ' The second condition lets "lights" become "Lights": the key already exists, but it
            ' is this event's own key.
            If colEVE_Sorted.Contains(NewName.Trim.ToLower) AndAlso NewName.Trim.ToLower <> OldName.Trim.ToLower Then Exit Sub
            e.Name = NewName
            ' The old key is removed before the Add, so a rename that keeps the same key does not
            ' clash with itself.
            If colEVE_Sorted.Contains(OldName.Trim.ToLower) Then
                colEVE_Sorted.Remove(OldName.Trim.ToLower)
            End If
            colEVE_Sorted.Add(NewName.Trim.ToLower, e)
        End If
    End Sub

    ''' <summary>
    ''' Renames a group and moves its name-map entry, leaving its reference key as it is. It refuses
    ''' blank names, unknown references and names already used as a key, with a warning. A change of
    ''' letter case alone is refused too, because the lowercased key exists. The stored record is
    ''' deleted under the old name and saved under the new one, then the change is announced.
    ''' </summary>
    Public Sub RenameGroup(GroupRef As Integer, NewName As String)

        If GroupRef < 1 Then Exit Sub

        If NewName Is Nothing Then Exit Sub

        If String.IsNullOrEmpty(NewName.Trim) Then Exit Sub

        Dim g As EventGroup = Nothing

        Try
            g = CType(colEventGroupsRef.Item("K" & GroupRef.ToString), EventGroup)
        Catch Exception As Exception
            g = Nothing
        End Try

        If g Is Nothing Then
            ' Error this group does not exist
            WriteMon("Warning", "An attempt was made to change an event group name (ID=" & GroupRef.ToString & ") to '" & NewName & "', but the event group referenced by " _
                   & "ID=" & GroupRef.ToString & " was not found.", "", 0, "HomeSeer", 0, True)
            Exit Sub
        End If

        Dim oldGroupName As String = g.Group

        If oldGroupName Is Nothing Then oldGroupName = "" ' should never happen ...
        ' Compares against the lowercased key, so "Kitchen" to "KITCHEN" counts as taken.
        If colEventGroups.ContainsKey(NewName.Trim.ToLower) Then

            ' Error - there is already a group that uses the new name specified
            WriteMon("Warning", "An attempt was made to change the event group '" & oldGroupName & "' to '" & NewName & "', but that name is already in use.", "", 0, "HomeSeer", 0, True)
            Exit Sub

        End If

        ' A non-blank old name has a key to remove. A blank one skips straight to adding the new
        ' key.
        If Not String.IsNullOrEmpty(oldGroupName.Trim) Then

            ' Safely move this group object to a new key position in the collection
            Try
                ' Monitor locks are re-entrant, so the wrapper's own locking inside this block
                ' does not deadlock. Other users of the same root cannot see the group missing
                ' between the Remove and the Add.
                SyncLock colEventGroups.SyncRoot

                    colEventGroups.Remove(oldGroupName.Trim.ToLower)
                    SyvoNiaEvents.DoDBConfigItem(DBDoWhat.DeleteEventGroup, oldGroupName, g.Ref)

                    g.Group = NewName.Trim
                    ' Re-insert into the collection with the new key
                    colEventGroups.Add(NewName.Trim.ToLower, g)
                    SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveEventGroup, g, g.Ref)
                End SyncLock
            Catch ex As Exception
                WriteMon("Error", "An attempt to rename an event group from " & oldGroupName & " to " & NewName & " caused an exception and may result in inconsistent event data: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Exit Sub
            End Try
        Else
            ' Old name blank: only the new key is added, and the group object keeps its place in
            ' the ref map.
            Try
                SyncLock colEventGroups.SyncRoot
                    g.Group = NewName.Trim
                    colEventGroups.Add(NewName.Trim.ToLower, g)
                    SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveEventGroup, g, g.Ref)
                End SyncLock
            Catch ex As Exception
                WriteMon("Error", "An attempt to rename an event group from (ID=" & GroupRef.ToString & ") to " & NewName & " caused an exception and may result in inconsistent event data: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Exit Sub
            End Try

        End If
        ' Advise system of change to event group
        SyvoNiaEvents.SetConfigChangeEvent(EConfigChangeTarget.Group, 0, g.Ref, EConfigChangeAction.Renamed, "Group Name Changed: Old=" & oldGroupName & ", New=" & NewName)

    End Sub

    ''' <summary>
    ''' Lock for GenEvRef. As a field initializer it is created with the object, wherever it sits in
    ''' the class.
    ''' </summary>
    Private GenEvRefLock As New Object
#End Region

#Region "Trigger Helper Codes"

    ''' <summary>
    ''' Outcome codes returned by the add and remove methods for plug-in trigger and action
    ''' references.
    ''' </summary>
    <Serializable()>
    Public Enum eTrigActRefStatus As Integer
        Added = 2
        Removed = 3
        AlreadyExists = 4
        NotPresent = 5
        Bad_Object = 1
        ''' <summary>
        ''' Zero is Error_Unknown, so an unset value of this type reads as an error.
        ''' </summary>
        Error_Unknown = 0
    End Enum

#End Region

    ''' <summary>
    ''' True when a trigger refers to the device. Plug-in triggers ask the referencedDevices cache
    ''' if one is given, otherwise the trigger itself. Device-value triggers compare their device
    ''' reference. Timer and counter triggers compare the device's name with the timer or counter
    ''' name, case-insensitively, which matches the devices CreateTimerDevices and
    ''' CreateCounterDevices name after them. References below 1 always give False.
    ''' </summary>
    Public Function CheckTriggerForDevice(Trig As EvTrig_BASE, dvRef As Integer, Optional referencedDevices As PluginReferencedDevices = Nothing) As Boolean

        If Trig Is Nothing Then Return False

        If dvRef < 1 Then Return False

        Select Case Trig.TriggerType
            Case TRIGGER_TYPE.TYPE_PLUGIN

                Dim epv As EvTrig_PLUGIN = Nothing
                Try
                    epv = CType(Trig, EvTrig_PLUGIN)
                Catch ex As Exception
                    epv = Nothing
                End Try

                If Not epv Is Nothing Then

                    ' If we are using a trigger variant cache then we can do this quickly
                    If Not referencedDevices Is Nothing Then
                        ' With a cache supplied, the trigger's own check is not called.
                        If referencedDevices.TriggerReferencesDevice(epv, dvRef) Then
                            Return True
                        End If
                    Else
                        If epv.TriggerReferencesDevice(dvRef) Then
                            Return True
                        End If
                    End If
                End If
            ' Only the exact device reference counts here.
            Case TRIGGER_TYPE.TYPE_VALUE_CHANGE
                Dim dvt As EvTrig_DEVICE_VALUE = Nothing
                Try
                    dvt = CType(Trig, EvTrig_DEVICE_VALUE)
                Catch ex As Exception
                    dvt = Nothing
                End Try

                If Not dvt Is Nothing Then
                    If dvt.ev_trig_dvRef = dvRef Then
                        Return True
                    End If
                End If
            ' Timer and counter triggers name their timer or counter rather than a device, so the
            ' link to the device is made through its name.
            Case TRIGGER_TYPE.TYPE_TIMER
                Dim timer As EvTrig_TIMER = Nothing
                Try
                    timer = CType(Trig, EvTrig_TIMER)
                Catch ex As Exception
                    timer = Nothing
                End Try

                If Not timer Is Nothing Then
                    ' For example, a device named "Laundry" matches a timer named "laundry".
                    If Global_Utils.GetDeviceByRef(dvRef).Name(Nothing).ToLower = timer.TimerName.ToLower Then
                        Return True
                    End If
                End If
            Case TRIGGER_TYPE.TYPE_COUNTER
                Dim counter As EvTrig_COUNTER = Nothing
                Try
                    counter = CType(Trig, EvTrig_COUNTER)
                Catch ex As Exception
                    counter = Nothing
                End Try

                If Not counter Is Nothing Then
                    If Global_Utils.GetDeviceByRef(dvRef).Name(Nothing).ToLower = counter.CounterName.ToLower Then
                        Return True
                    End If
                End If
        End Select

        Return False

    End Function

    ''' <summary>
    ''' True when an action refers to the device. Device actions check their reference list, and
    ''' plug-in actions use the cache if one is given, otherwise the action itself. Delayed-device
    ''' removals check their own reference. Timer and counter actions compare the device name with
    ''' the timer or counter name, case-insensitively. Other action types give False.
    ''' </summary>
    Public Function CheckActionForDevice(Act As EvAct_BASE, dvRef As Integer, Optional referencedDevices As PluginReferencedDevices = Nothing) As Boolean

        If Act Is Nothing Then Return False

        If dvRef < 1 Then Return False

        Select Case Act.Action_Type
            Case ACTION_TYPE.ACTION_DEVICE
                Dim epv As EvACT_DEVICE = Nothing

                Try
                    epv = CType(Act, EvACT_DEVICE)
                Catch ex As Exception
                    epv = Nothing
                End Try

                If Not epv Is Nothing Then
                    If epv.DVRefsContain(dvRef) Then
                        Return True
                    End If
                End If

            ' Same cache-or-direct choice as plug-in triggers in CheckTriggerForDevice.
            Case ACTION_TYPE.ACTION_PLUGIN
                Dim epv As EvACT_PLUGIN = Nothing

                Try
                    epv = CType(Act, EvACT_PLUGIN)
                Catch ex As Exception
                    epv = Nothing
                End Try

                If Not epv Is Nothing Then
                    If Not referencedDevices Is Nothing Then
                        If referencedDevices.ActionReferencesDevice(epv, dvRef) Then
                            Return True
                        End If
                    Else
                        If epv.ActionReferencesDevice(dvRef) Then
                            Return True
                        End If
                    End If
                End If
            Case ACTION_TYPE.ACTION_REMOVE_DELAYED_DV
                Dim delDv As EvACT_REM_DEL_DEVICE = Nothing

                Try
                    delDv = CType(Act, EvACT_REM_DEL_DEVICE)
                Catch ex As Exception
                    delDv = Nothing
                End Try

                If Not delDv Is Nothing Then
                    If delDv.ReferencesDevice(dvRef) Then
                        Return True
                    End If
                End If
            ' Timer and counter actions are matched through the device name, like their trigger
            ' counterparts.
            Case ACTION_TYPE.ACTION_TIMER
                Dim timer As EvACT_TIMER = Nothing

                Try
                    timer = CType(Act, EvACT_TIMER)
                Catch ex As Exception
                    timer = Nothing
                End Try

                If Not timer Is Nothing Then
                    If Global_Utils.GetDeviceByRef(dvRef).Name(Nothing).ToLower = timer.TimerName.ToLower Then
                        Return True
                    End If
                End If
            Case ACTION_TYPE.ACTION_COUNTER
                Dim counter As EvACT_COUNTER = Nothing
                Try
                    counter = CType(Act, EvACT_COUNTER)
                Catch ex As Exception
                    counter = Nothing
                End Try

                If Not counter Is Nothing Then
                    If Global_Utils.GetDeviceByRef(dvRef).Name(Nothing).ToLower = counter.CounterName.ToLower Then
                        Return True
                    End If
                End If
        End Select

        Return False

    End Function

    ''' <summary>
    ''' True as soon as any global condition of the group refers to the device. A missing group or
    ''' condition list gives False.
    ''' </summary>
    Public Function CheckGroupGlobalConditionsForDevice(group As EventGroup, dvRef As Integer, Optional referencedDevices As PluginReferencedDevices = Nothing) As Boolean

        If Not group Is Nothing Then
            If Not group.GlobalConditions Is Nothing Then
                If group.GlobalConditions.Count() > 0 Then
                    For Each Trig As EvTrig_BASE In group.GlobalConditions.GetAll()
                        If CheckTriggerForDevice(Trig, dvRef, referencedDevices) = True Then
                            Return True
                        End If
                    Next
                End If
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' True as soon as any global action of the group refers to the device, checked through the
    ''' global EventManager instance.
    ''' </summary>
    Public Function CheckGroupGlobalActionsForDevice(group As EventGroup, dvRef As Integer, Optional referencedDevices As PluginReferencedDevices = Nothing) As Boolean

        If Not group Is Nothing Then
            If Not group.GlobalActions Is Nothing Then
                If group.GlobalActions.Count() > 0 Then
                    For Each Act As EvAct_BASE In group.GlobalActions.GetAll()
                        If Global_Vars2.EventManager.CheckActionForDevice(Act, dvRef, referencedDevices) = True Then
                            Return True
                        End If
                    Next
                End If
            End If
        End If

        Return False

    End Function


    ''' <summary>
    ''' Fetches one trigger by position. With isGroupCond set it reads the group's global
    ''' conditions, with the reference taken as a group reference. With isActionCond set it reads a
    ''' condition of the event's conditional action at groupIndex. Otherwise it reads the event's
    ''' trigger list. Any failure, such as an unknown reference, a bad index or a groupIndex outside
    ''' the Short range, returns Nothing.
    ''' </summary>
    Public Function GetTrigger(ref As Integer, index As Integer, groupIndex As Integer, isGroupCond As Boolean, isActionCond As Boolean) As EvTrig_BASE

        Dim trig As EvTrig_BASE = Nothing

        Try

            ' isGroupCond is tested first, so when both flags are set, ref is treated as a group
            ' reference.
            If isGroupCond Then
                trig = Global_Vars2.EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, CType(groupIndex, Short))
            Else

                If isActionCond Then
                    trig = Global_Vars2.EventManager.GetEvent(ref).ConditionalActions(groupIndex).GetOneCondition(index)
                Else
                    trig = Global_Vars2.EventManager.GetEvent(ref).Triggers.GetOne(index, CType(groupIndex, Short))
                End If

            End If

        Catch ex As Exception

        End Try

        Return trig

    End Function

End Class
End Namespace
