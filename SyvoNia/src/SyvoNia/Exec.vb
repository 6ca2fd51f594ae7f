Imports System.Threading
Imports HomeSeerAPI
Imports HomeSeerAPI.Enums
Imports Scheduler
Imports Scheduler.Classes
Imports SyvoNia.AlvoTra
Imports HomeSeer.PluginSdk.Devices
Imports Scheduler.Util.Devices
Imports HomeSeer.PluginSdk.Logging

Namespace SyvoNia
''' <summary>
''' Device control and event actions meet here. ControlDevice batches control requests and queues
''' them. The single exec thread drains the queue through ExecDeviceWork. EventActionExec dispatches
''' an event action to the matching ACTION_*_Handle function, and the device action handler feeds
''' ControlDevice in turn.
''' </summary>
Module Exec
    ''' <summary>
    ''' The one worker thread created by InitExecThread. It runs ExecDeviceThread for the life of
    ''' the process, so queued batches never execute in parallel with each other.
    ''' </summary>
    Public gExecThread As System.Threading.Thread
    ''' <summary>
    ''' The plain queue underneath ExecQ. Code in this module enqueues and dequeues only through the
    ''' synchronized wrapper, never through this object directly.
    ''' </summary>
    Public ExecQ_real As System.Collections.Queue
    ''' <summary>
    ''' Each item is one List(Of CAPIControl) batch built by ControlDevice. The exec thread peeks
    ''' the head, executes it and only then dequeues it, so Count stays above zero while a batch is
    ''' running.
    ''' </summary>
    Public ExecQ As System.Collections.Queue
    ''' <summary>
    ''' Because the wait in ExecDeviceThread has a 200 ms timeout, a Set that arrives while the
    ''' thread is busy is not lost; at worst the next batch starts one poll interval later.
    ''' </summary>
    Public AREV_EXEC_EV As New System.Threading.AutoResetEvent(False) ' used to signal the exec thread to wake up and control a device
    ''' <summary>
    ''' The exec thread sets this each time it finds the queue empty; nothing in this module resets
    ''' it.
    ''' </summary>
    Public MREV_ExecDone_EV As New System.Threading.ManualResetEvent(False) ' used to signal events that no exec events are active
    ''' <summary>
    ''' Keyed by event reference, with the time the "configuration is not complete" message was last
    ''' written as the value. EventActionExec uses it under SyncLock to throttle that message, since
    ''' actions run on many threads.
    ''' </summary>
    Private NotConfiguredLog As New Collections.SortedList

    ''' <summary>
    ''' Pairs a device with flags saying whether its value, its string or both differ from the
    ''' requested control at the moment the change-script list is built. The flags later choose the
    ''' DeviceScriptChange code passed to the device's script.
    ''' </summary>
    Private Structure CCRunScript
        Dim dv As DeviceClass
        Dim StringChanged As Boolean
        Dim ValueChanged As Boolean
    End Structure

    ''' <summary>
    ''' Creates the queue and starts the exec thread. ControlDevice uses ExecQ without a null check,
    ''' so this must run before the first device control. Any exception during startup is swallowed,
    ''' leaving the queue or thread unset.
    ''' </summary>
    Public Sub InitExecThread()
        Try
            ExecQ_real = New Queue
            ' Queue.Synchronized makes each single call thread safe. Callers on many threads can
            ' therefore Enqueue while the exec thread Peeks and Dequeues.
            ExecQ = Queue.Synchronized(ExecQ_real)

            gExecThread = New System.Threading.Thread(AddressOf ExecDeviceThread)

            ' The name is a "(System)_" prefix, the ThreadDate() text and a fixed label.
            gExecThread.Name = "(System)_" + ThreadDate() + "_Interface Executive"
            ' As a background thread it does not keep the process alive on shutdown.
            gExecThread.IsBackground = True
            gExecThread.Start()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Loops forever, and each pass does one of two things. With an empty queue it signals
    ''' MREV_ExecDone_EV and sleeps until signalled or for 200 ms. Otherwise it runs exactly one
    ''' batch. Only a ThreadAbortException ends the loop; any other exception is logged and the loop
    ''' carries on.
    ''' </summary>
    Private Sub ExecDeviceThread()

        ' exec thread
        Do
            Try

                ' Rebuilds the queue pair if it was cleared, so the Count check below cannot fail
                ' on a null reference.
                If ExecQ Is Nothing Then
                    ' should not ever happen
                    ExecQ_real = New Queue
                    ExecQ = Queue.Synchronized(ExecQ_real)
                End If


                ' A recreated done event starts signalled, matching the idle state of an empty
                ' queue.
                If MREV_ExecDone_EV Is Nothing Then
                    MREV_ExecDone_EV = New ManualResetEvent(True)
                End If

                If AREV_EXEC_EV Is Nothing Then
                    AREV_EXEC_EV = New AutoResetEvent(False)
                End If

                ' The wait returns either on AREV_EXEC_EV.Set from ControlDevice or after 200 ms.
                ' Either way the loop comes back and rechecks Count, so work is found even if a
                ' signal was consumed earlier.
                If ExecQ.Count = 0 Then
                    MREV_ExecDone_EV.Set()

                    ' wait for some work
                    AREV_EXEC_EV.WaitOne(200, False)
                Else
                    ' process a work item

                    Dim colCC As List(Of HomeSeerAPI.CAPI.CAPIControl)
                    ' Peek rather than Dequeue keeps the running batch counted in ExecQ.Count. As
                    ' a result, MREV_ExecDone_EV is not set until ExecDeviceWork has returned and
                    ' the batch has been removed.
                    colCC = ExecQ.Peek()

                    ' A null entry is removed with a warning. Continue Do goes straight back to
                    ' the top so the next item is handled on the following pass.
                    If colCC Is Nothing Then
                        WriteMon("Warning", "In Exec: dequeuing device command, bad command in queue")
                        colCC = ExecQ.Dequeue()
                        Continue Do
                    End If

                    ' An empty list is removed the same way. This covers ControlDevice queuing a
                    ' batch in which every request was Nothing.
                    If colCC.Count < 1 Then
                        WriteMon("Warning", "In Exec: dequeuing device command, empty command in queue")
                        colCC = ExecQ.Dequeue()
                        Continue Do
                    End If

                    ' The debug line has its own empty Catch, so a failure reading colCC(0).Label
                    ' cannot stop the batch from running.
                    Try
                        fDEBUG_EVENTS(System.DateTime.Now.ToString("hh:mm:ss:ffff") & " Executing " & colCC.Count.ToString & " Exec Action(s): " & colCC(0).Label)
                    Catch
                    End Try

                    ' Runs synchronously on this thread. Batches therefore complete strictly in
                    ' the order ControlDevice queued them, one at a time.
                    ExecDeviceWork(colCC)

                    ' Removes the batch that was peeked, since no other code in this module
                    ' dequeues. If ExecDeviceWork throws, this line is skipped and the same batch
                    ' is peeked again on the next pass.
                    colCC = ExecQ.Dequeue()
                End If

            Catch ex1 As System.Threading.ThreadAbortException

                ' Leaving the loop on abort ends the thread. Every other exception falls to the
                ' next Catch and the loop keeps running.
                Exit Do
            Catch ex As Exception
                WriteMon("Error", "In Exec: " & (ex.Message))
            End Try
        Loop

    End Sub

    ''' <summary>
    ''' Sorts a batch into four lists, then processes them in a fixed order. Plug-in owned requests
    ''' go out grouped per plug-in interface through SetIOMulti. Common and virtual value changes
    ''' come next, followed by string, list and color changes, and finally scripts. Each stage has
    ''' its own Try, so an exception in one stage does not prevent the later ones.
    ''' </summary>
    Private Sub ExecDeviceWork(ByRef colCC As List(Of HomeSeerAPI.CAPI.CAPIControl))
        ' A null or empty batch does nothing.
        If colCC Is Nothing OrElse colCC.Count < 1 Then Exit Sub

        ' defs
        Dim cc As HomeSeerAPI.CAPI.CAPIControl = Nothing ' control change
        Dim colP As New List(Of HomeSeerAPI.CAPI.CAPIControl) ' ccs for plug-ins
        Dim colV As New List(Of HomeSeerAPI.CAPI.CAPIControl) ' ccs for common or virtual devices
        Dim colS As New List(Of HomeSeerAPI.CAPI.CAPIControl) ' ccs for string changes
        Dim colScripts As New List(Of HomeSeerAPI.CAPI.CAPIControl) ' ccs for run scripts on button
        Dim d As DeviceClass = Nothing

        ' sort the device change requests into groups for processing
        For Each cc In colCC
            ' Every request is resolved against DeviceListSync with the key "K" plus the
            ' reference; for example, Ref 42 looks up "K42". A request whose device cannot be
            ' found is dropped silently at this point.
            If cc Is Nothing Then Continue For
            d = Nothing
            Try
                d = DeviceListSync.Item("K" & cc.Ref.ToString)
            Catch ex As Exception
                d = Nothing
            End Try
            If d Is Nothing Then Continue For
            ' A Button_Script request always goes to the script list, even when the device is
            ' owned by a plug-in.
            If Not cc.ControlType = CAPIControlType.Button_Script Then
                ' A device with a nonblank HSInterface, or one DeviceIsIO reports as I/O, sends
                ' every non-script control type to the plug-in group. Because Or does not
                ' short-circuit, DeviceIsIO is evaluated even when HSInterface is set.
                If Not StringIsNullOrEmpty(d.HSInterface) Or DeviceIsIO(d) Then
                    ' comm or plug-in device
                    colP.Add(cc)
                Else
                    ' Numeric control types become value changes applied directly to the device.
                    Select Case cc.ControlType
                        Case CAPIControlType.Not_Specified, CAPIControlType.Values, CAPIControlType.Button, CAPIControlType.ValuesRange, CAPIControlType.ValuesRangeSlider, CAPIControlType.TextBox_Number, CAPIControlType.Radio_Option
                            ' common or virtual device
                            colV.Add(cc)
                        ' Text, list and color controls become string changes.
                        Case CAPIControlType.Single_Text_from_List, CAPIControlType.List_Text_from_List, CAPIControlType.TextList, CAPIControlType.TextBox_String, CAPIControlType.Color_Picker
                            ' string changes
                            colS.Add(cc)
                        ' Any other control type on a non-plug-in device is discarded without a
                        ' message.
                        Case Else
                            Continue For
                    End Select
                End If
            Else
                colScripts.Add(cc)
            End If
        Next

        ' process each collection
        '.controlValue
        '.ref
        '.label
        '.Do_Update
        ' these are plug-in device changes
        Try
            ' This stage drains colP one plug-in interface at a time, so each plug-in receives a
            ' single SetIOMulti call per pass.
            If Not colP Is Nothing AndAlso colP.Count > 0 Then
                Dim plugIn As String = ""
                Dim iface As String = ""
                Dim col1 As New List(Of HomeSeerAPI.CAPI.CAPIControl)
                Dim col2 As New List(Of HomeSeerAPI.CAPI.CAPIControl)

                ' Copies the requests into col1 so that colP can be reused to hold the leftovers
                ' of each pass.
                For Each cc In colP
                    If cc Is Nothing Then Continue For
                    col1.Add(cc)
                Next

                ' The first request with a nonblank HSInterface fixes the plug-in and instance for
                ' the pass. Every request matching that pair goes to col2, and the others go to
                ' colP for the next pass. Example: requests for A/1, A/2, A/1 and B/1 need three
                ' passes, sending {A/1, A/1}, then {A/2}, then {B/1}.
                Do
                    colP.Clear()
                    ' The target pair is cleared each pass so the first eligible leftover chooses
                    ' the next interface.
                    Dim plugIn_Last As String = ""
                    Dim iface_Last As String = ""

                    ' create a list of each interface
                    For Each cc In col1
                        If cc Is Nothing Then Continue For

                        Try
                            ' The device is looked up again on every pass because d is shared with
                            ' the sorting loop and holds a stale value.
                            d = DeviceListSync.Item("K" & cc.Ref.ToString)
                        Catch ex As Exception
                            d = Nothing
                        End Try

                        plugIn = ""
                        iface = ""
                        If Not d Is Nothing Then
                            If StringIsNullOrEmpty(d.HSInterface) Then
                                ' do nothing
                            Else
                                ' Trimmed values are used both for matching and as the SetIOMulti
                                ' target, so stray spaces do not split one interface into two
                                ' groups.
                                plugIn = d.HSInterface.Trim
                                iface = d.HSInterfaceInstance.Trim
                            End If
                        End If

                        ' A request whose device is missing or has a blank HSInterface goes into
                        ' neither col2 nor colP, so it is not sent in this or any later pass.
                        If StringIsNullOrEmpty(plugIn) Then
                            ' do nothing for this loop
                        ElseIf String.IsNullOrEmpty(plugIn_Last) Then
                            plugIn_Last = plugIn
                            iface_Last = iface
                            col2.Add(cc)
                        ElseIf plugIn_Last.ToUpper = plugIn.ToUpper And iface_Last.ToUpper = iface.ToUpper Then
                            col2.Add(cc)
                        Else
                            colP.Add(cc)
                        End If
                    Next

                    ' execute actions for this interface
                    ' controlValues .ref .label .do_update
                    If col2.Count > 0 Then
                        Try
                            ' DEBUG_EVENTS is a bit in the gDebug mask; only when that bit is on
                            ' is the plug-in call timed with a Stopwatch and logged.
                            If (gDebug And DEBUG_EVENTS) = DEBUG_EVENTS Then
                                Dim sw As New Stopwatch()
                                sw.Start()
                                WriteMon("EVENT DEBUG", Format(Now, "hh:mm:ss:ffff") & ": Sending control to plugin " + plugIn_Last)
                                ' The whole group goes in one call, so the plug-in sees the
                                ' requests for its interface together and in batch order.
                                gHSPI.SetIOMulti(plugIn_Last, iface_Last, col2)
                                WriteMon("EVENT DEBUG", Format(Now, "hh:mm:ss:ffff") & ": Plugin control took " & sw.ElapsedMilliseconds.ToString & " milliseconds")
                            Else
                                gHSPI.SetIOMulti(plugIn_Last, iface_Last, col2)
                            End If
                        Catch ex As Exception
                            WriteMon("Error", "Exception operating devices for " & plugIn_Last & " plug-in: " & ex.Message)
                        End Try
                    End If
                    ' Both working lists are emptied before col1 is refilled from the leftovers.
                    col2.Clear()
                    col1.Clear()

                    ' With no leftovers every interface has been served. Each pass removes at
                    ' least one request, so the loop always ends.
                    If colP.Count < 1 Then Exit Do

                    For Each cc In colP
                        If cc Is Nothing Then Continue For
                        col1.Add(cc)
                    Next
                Loop While col1.Count >= 1
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception operating Plug-In Owned device(s): " & ex.Message)
        End Try

        '.controlValue
        '.ref
        '.label
        '.do_Update
        ' these are common (can include virtual)
        Try
            ' This stage applies numeric values directly to common and virtual devices, then
            ' commits once at the end.
            If Not colV Is Nothing AndAlso colV.Count > 0 Then
                For Each cc In colV
                    If cc Is Nothing Then Continue For
                    Try
                        d = DeviceListSync.Item("K" & cc.Ref.ToString)
                    Catch ex As Exception
                        d = Nothing
                    End Try
                    If Not d Is Nothing Then
                        Try
                            ' When the control carries a range, a value inside
                            ' RangeStart..RangeEnd (inclusive) is used as given. A value outside
                            ' it is replaced by the midpoint; for example, range 0..100 with 150
                            ' gives 0 + (100 - 0) / 2 = 50.
                            If Not cc.Range Is Nothing Then
                                If cc.ControlValue >= cc.Range.RangeStart And cc.ControlValue <= cc.Range.RangeEnd Then
                                    UpdateValueMarkChange(d, cc.ControlValue, cc.Do_Update)
                                Else
                                    Dim d1 As Double = cc.Range.RangeStart + ((cc.Range.RangeEnd - cc.Range.RangeStart) / 2)
                                    UpdateValueMarkChange(d, d1, cc.Do_Update)
                                End If
                            Else
                                ' Without a range, the requested value is applied unchanged.
                                UpdateValueMarkChange(d, cc.ControlValue, cc.Do_Update)
                            End If
                        Catch exDevices As Exception
                            ' A failure on one device is logged and the loop continues with the
                            ' next request.
                            If Not d Is Nothing Then WriteMon("Error", "Exception operating virtual/common device " & DeviceName(d) & ": " & exDevices.Message)
                        End Try

                        Try
                            ' A device whose type is the Script API with a nonzero Device_Type is
                            ' queued for the change-script stage. That happens only if
                            ' HSScriptName is nonblank; otherwise the misconfiguration is logged.
                            If Not d.HSDeviceType Is Nothing AndAlso d.HSDeviceType.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Script AndAlso d.HSDeviceType.Device_Type <> 0 Then
                                ' script device
                                If Not d.HSScriptName Is Nothing AndAlso Not String.IsNullOrEmpty(d.HSScriptName.Trim) Then
                                    colScripts.Add(cc)
                                Else
                                    WriteMon("Error", "Device " & DeviceName(d) & " is configured to run a script when the device changes, but the ScriptName field is Nothing or empty.")
                                End If
                            End If
                        Catch exScripts As Exception
                            WriteMon("Warning", "Exception (colV) adding CAPIControl object for " & DeviceName(d) & " to a collection to be executed: " & exScripts.Message)
                        End Try
                    End If
                Next
                ' CommitDeviceStatusNow runs once after the whole group rather than per device,
                ' and only when the group was non-empty.
                CommitDeviceStatusNow()
            End If
        Catch exDevices As Exception
            WriteMon("Error", "Exception operating virtual/common device(s): " & exDevices.Message)
        End Try

        ' .ControlString
        '.ControlStringSelected
        '.ref
        '.label
        '.do_Update
        ' these are string, string list and color controls
        Try
            ' This stage applies string, list and color controls, then commits once, just as the
            ' value stage does.
            If Not colS Is Nothing AndAlso colS.Count > 0 Then
                For Each cc In colS
                    If cc Is Nothing Then Continue For
                    Try
                        d = DeviceListSync.Item("K" & cc.Ref.ToString)
                    Catch ex As Exception
                        d = Nothing
                    End Try
                    If Not d Is Nothing Then
                        ' For List_Text_from_List the whole selected array replaces
                        ' HSStringSelected.
                        If cc.ControlType = CAPIControlType.List_Text_from_List Then
                            Try
                                d.HSStringSelected = cc.ControlStringSelected
                                ' The device is flagged as changed only when the request asks for
                                ' an update; the new selection is stored either way.
                                If cc.Do_Update Then d.ChangedValueORString = True
                            Catch exStrings As Exception
                                If Not d Is Nothing Then WriteMon("Error", "Exception changing string LIST on device " & DeviceName(d) & ": " & exStrings.Message)
                            End Try
                        ElseIf cc.ControlType = CAPIControlType.Single_Text_from_List Then
                            Try
                                ' For Single_Text_from_List only the first selected entry is kept.
                                ' An empty or null array is assigned as it is.
                                If Not cc.ControlStringSelected Is Nothing AndAlso cc.ControlStringSelected.Length > 0 Then
                                    d.HSStringSelected = cc.ControlStringSelected(0)
                                Else
                                    d.HSStringSelected = cc.ControlStringSelected
                                End If
                                If cc.Do_Update Then d.ChangedValueORString = True
                            Catch exStrings As Exception
                                If Not d Is Nothing Then WriteMon("Error", "Exception changing string LIST from LIST on device " & DeviceName(d) & ": " & exStrings.Message)
                            End Try
                        Else
                            Try
                                ' A null ControlString is turned into "" so it can be assigned and
                                ' tested without a null check.
                                If cc.ControlString Is Nothing Then cc.ControlString = ""
                                d.NewDevString = cc.ControlString

                                If cc.ControlType = CAPIControlType.Color_Picker Then
                                    ' Color strings always carry a leading "#"; for example,
                                    ' "FF8800" is stored as "#FF8800", while "#FF8800" is left
                                    ' alone.
                                    If Not d.NewDevString.StartsWith("#") Then d.NewDevString = "#" + d.NewDevString

                                    ' make the value change as well
                                    Try
                                        Dim dHex As Double
                                        ' The device value is set from the color text converted by
                                        ' HexToArgbInt. Any failure in the conversion is ignored,
                                        ' so the string change above still stands.
                                        dHex = HexToArgbInt(cc.ControlString, 255)
                                        UpdateValueMarkChange(d, dHex, cc.Do_Update)
                                    Catch ex As Exception
                                    End Try

                                End If

                                ' Do_Update decides whether the string change is flagged on the
                                ' device.
                                If cc.Do_Update Then d.ChangedValueORString = True
                            Catch exStrings As Exception
                                If Not d Is Nothing Then WriteMon("Error", "Exception changing string on device " & DeviceName(d) & ": " & exStrings.Message)
                            End Try
                        End If

                        Try
                            ' The same script-device test as in the value stage. It lets a string
                            ' change also feed the device's change script.
                            If Not d.HSDeviceType Is Nothing AndAlso d.HSDeviceType.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Script AndAlso d.HSDeviceType.Device_Type <> 0 Then
                                ' script device
                                If Not d.HSScriptName Is Nothing AndAlso Not String.IsNullOrEmpty(d.HSScriptName.Trim) Then
                                    colScripts.Add(cc)
                                Else
                                    WriteMon("Error", "Device " & DeviceName(d) & " is configured to run a script when the device changes, but the ScriptName field is Nothing or empty.")
                                End If
                            End If
                        Catch exScripts As Exception
                            WriteMon("Warning", "Exception (colS) adding CAPIControl object for " & DeviceName(d) & " to a collection to be executed: " & exScripts.Message)
                        End Try

                    End If
                Next
                ' One commit for the whole string group.
                CommitDeviceStatusNow()
            End If
        Catch exStrings As Exception
            WriteMon("Error", "Exception changing string on device(s): " & exStrings.Message)
        End Try

        ' build the ccrunscript collection for run script on value or string change
        Dim colValScript As New List(Of CCRunScript)
        ' The change-script list is built after the value and string stages have run, and covers
        ' only requests whose device is a configured script device.
        Try
            Dim StringChanged As Boolean = False
            Dim ValueChanged As Boolean = False
            If Not colScripts Is Nothing AndAlso colScripts.Count > 0 Then
                For Each cc In colScripts
                    If cc Is Nothing Then Continue For
                    ' Button scripts are left for the next stage.
                    If cc.ControlType = CAPIControlType.Button_Script Then Continue For
                    Try
                        d = DeviceListSync.Item("K" & cc.Ref.ToString)
                    Catch ex As Exception
                        d = Nothing
                    End Try
                    StringChanged = False
                    ValueChanged = False
                    If d Is Nothing Then Continue For

                    If cc.ControlString Is Nothing Then cc.ControlString = ""
                    ' A string counts as changed only when the request string is nonblank and
                    ' differs from HSdevString. A blank request string never counts as a string
                    ' change.
                    If Not String.IsNullOrEmpty(cc.ControlString.Trim) Then
                        If Not d.HSdevString = cc.ControlString Then StringChanged = True
                    End If
                    ' The value counts as changed whenever HSdevValue is not equal to the
                    ' requested ControlValue.
                    If Not d.HSdevValue = cc.ControlValue Then ValueChanged = True

                    ' A request that changes neither value nor string produces no entry, so its
                    ' script does not run.
                    If ValueChanged Or StringChanged Then
                        Dim crs As New CCRunScript
                        crs.dv = d
                        crs.StringChanged = StringChanged
                        crs.ValueChanged = ValueChanged
                        colValScript.Add(crs)
                    End If
                Next
            End If
        Catch exStrings As Exception
            WriteMon("Error", "Exception changing string on device(s): " & exStrings.Message)
        End Try

        ' this is for button scripts
        Try
            ' Runs the script attached to the pressed button of each Button_Script request.
            ' Requests with a blank label are ignored.
            If Not colScripts Is Nothing AndAlso colScripts.Count > 0 Then
                For Each cc In colScripts
                    If cc Is Nothing Then Continue For
                    If cc.ControlType <> CAPIControlType.Button_Script Then Continue For
                    If Not cc.Label Is Nothing AndAlso Not String.IsNullOrEmpty(cc.Label.Trim) Then
                        d = Nothing
                        Try
                            d = DeviceListSync.Item("K" & cc.Ref.ToString)
                        Catch ex As Exception
                            d = Nothing
                        End Try
                        If d Is Nothing Then Continue For
                        ' Devices with no button scripts configured are skipped without a message.
                        If d.ButtonScriptsCount <= 0 Then Continue For

                        ' get the script for this button
                        Dim ButtonScript As DeviceButtonScript = Nothing
                        Dim NotConfigured As Boolean = False

                        Try
                            ' ButtonScripts is indexed by the control value as text; a value of 2
                            ' looks up "2". An exception or a missing entry marks the button as
                            ' not configured, and nothing is logged.
                            ButtonScript = d.ButtonScripts(cc.ControlValue.ToString)
                        Catch exException As Exception
                            NotConfigured = True
                        End Try
                        If Not NotConfigured Then
                            ' A script entry counts as configured only when its ScriptFile is
                            ' nonblank.
                            If ButtonScript Is Nothing Then
                                NotConfigured = True
                            ElseIf ButtonScript.ScriptFile Is Nothing Then
                                NotConfigured = True
                            ElseIf String.IsNullOrEmpty(ButtonScript.ScriptFile.Trim) Then
                                NotConfigured = True
                            Else
                                ' Null function and parameter fields become "" so the Trim and
                                ' assignment below cannot fail.
                                If ButtonScript.ScriptFunc Is Nothing Then ButtonScript.ScriptFunc = ""
                                If ButtonScript.ScriptParam Is Nothing Then ButtonScript.ScriptParam = ""
                            End If
                        End If

                        If Not NotConfigured Then
                            ' run the script
                            Dim p(1) As Object
                            p(0) = d.HSRef
                            p(1) = ButtonScript.ScriptParam
                            ' "Main" is the entry point unless the button names a function.
                            Dim theFunc As String = "Main"
                            If Not String.IsNullOrEmpty(ButtonScript.ScriptFunc.Trim) Then
                                theFunc = ButtonScript.ScriptFunc
                            End If

                            ' With the DEBUG_EVENTS bit set, the same call is timed and logged.
                            If (gDebug And DEBUG_EVENTS) = DEBUG_EVENTS Then
                                Dim sw As New Stopwatch()
                                sw.Start()
                                WriteMon("EVENT DEBUG", Format(Now, "hh:mm:ss:ffff") & ": Running button script " & ButtonScript.ScriptFile)
                                TriggerRunScript(ButtonScript.ScriptFile, False, 0, "", False, DeviceName(d), "", -1, theFunc, p, 0, True)
                                WriteMon("EVENT DEBUG", Format(Now, "hh:mm:ss:ffff") & ": Running script " & ButtonScript.ScriptFile & " took " & sw.ElapsedMilliseconds.ToString & " milliseconds")
                            Else
                                TriggerRunScript(ButtonScript.ScriptFile, False, 0, "", False, DeviceName(d), "", -1, theFunc, p, 0, True)
                            End If

                        End If
                    End If
                Next
            End If
        Catch exScripts As Exception
            WriteMon("Error", "Exception Button Script on device(s): " & exScripts.Message)
        End Try

        ' run script on value change for events pending.
        Dim p1(3) As Object ' ref, change_type, value, string()
        For Each vs In colValScript
            If vs.dv Is Nothing Then Continue For

            ' A script device whose script name has since become blank is logged and skipped.
            If vs.dv.HSScriptName Is Nothing OrElse String.IsNullOrEmpty(vs.dv.HSScriptName.Trim) Then
                WriteMon("Error", "Device " & DeviceName(vs.dv) & " is configured to run a script when the device changes, but the ScriptName field is Nothing.")
                Continue For
            End If
            ' A null function name becomes "" before it is passed to TriggerRunScript.
            If vs.dv.HSScriptFunc Is Nothing Then vs.dv.HSScriptFunc = ""

            Try
                ' run the script
                p1(0) = vs.dv.HSRef
                ' The entry has at least one flag set, so the final Else means a string-only
                ' change. Both flags give Both; only the value flag gives DevValue.
                If vs.ValueChanged And vs.StringChanged Then
                    p1(1) = DeviceScriptChange.Both
                ElseIf vs.ValueChanged Then
                    p1(1) = DeviceScriptChange.DevValue
                Else
                    p1(1) = DeviceScriptChange.DevString
                End If
                ' Value and string are read from the device when the script starts, so they
                ' reflect the updates already applied in this batch.
                p1(2) = vs.dv.HSdevValue
                p1(3) = vs.dv.HSdevString
                If (gDebug And DEBUG_EVENTS) = DEBUG_EVENTS Then
                    Dim sw As New Stopwatch()
                    sw.Start()
                    WriteMon("EVENT DEBUG", Format(Now, "hh:mm:ss:ffff") & ": Running button script " & vs.dv.HSScriptName)
                    TriggerRunScript(vs.dv.HSScriptName, True, 0, "", False, DeviceName(vs.dv), "", -1, vs.dv.HSScriptFunc, p1, 0, True)
                    WriteMon("EVENT DEBUG", Format(Now, "hh:mm:ss:ffff") & ": Running script " & vs.dv.HSScriptName & " took " & sw.ElapsedMilliseconds.ToString & " milliseconds")
                Else
                    TriggerRunScript(vs.dv.HSScriptName, True, 0, "", False, DeviceName(vs.dv), "", -1, vs.dv.HSScriptFunc, p1, 0, True)
                End If

            Catch ex As Exception
                WriteMon("Error", "Exception running script set on device " & DeviceName(vs.dv) & ", Ex=" & ex.Message)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Same as the three-argument form, with no source text for the log line.
    ''' </summary>
    Friend Sub ControlDevice(ByVal inCC As Object, ByVal LogIt As Boolean)
        ControlDevice(inCC, LogIt, "")
    End Sub

    ''' <summary>
    ''' Accepts either a single CAPIControl or a List of them. Any other type, or Nothing, returns
    ''' without queuing. The method builds one batch, queues it and signals the exec thread,
    ''' returning before any device has changed.
    ''' </summary>
    Public Sub ControlDevice(ByVal inCC As Object, ByVal LogIt As Boolean, ByVal From As String)
        ' From is normalized to "" so the comparisons below never see Nothing.
        If String.IsNullOrEmpty(From) Then From = ""
        ' control a device
        If inCC Is Nothing Then Exit Sub

        ' Collection of ccs
        Dim cs As List(Of HomeSeerAPI.CAPI.CAPIControl) = Nothing
        Dim cc As HomeSeerAPI.CAPI.CAPIControl = Nothing
        Dim colCC As New List(Of HomeSeerAPI.CAPI.CAPIControl)
        ' A single request is wrapped in a one-item list, so the logging and queuing code below
        ' handles both forms the same way.
        If TypeOf inCC Is HomeSeerAPI.CAPI.CAPIControl Then
            ' change one
            cs = New List(Of HomeSeerAPI.CAPI.CAPIControl)
            cc = CType(inCC, CAPI.CAPIControl)
            cs.Add(cc)

            ' See if this device links to another device (switch/dimmer)
            Dim d As DeviceClass = GetDeviceByRef(cc.Ref)
            ' A device with a nonzero HSLinkedDevice also drives the linked device. GetCCByValue
            ' picks the linked device's control for the same ControlValue, and that control is
            ' added to the batch ahead of the requested one.
            If Not d Is Nothing AndAlso d.HSLinkedDevice <> 0 Then
                Dim linkedCC As CAPI.CAPIControl = GetCCByValue(GetDeviceByRef(d.HSLinkedDevice), cc.ControlValue)
                If Not linkedCC Is Nothing Then
                    colCC.Add(linkedCC)
                End If
            End If
        ElseIf TypeOf inCC Is List(Of CAPI.CAPIControl) Then
            ' change many
            cs = CType(inCC, List(Of CAPI.CAPIControl))

            ' Find linked devices
            For Each cc In cs
                If Not cc Is Nothing Then
                    Dim d As DeviceClass = GetDeviceByRef(cc.Ref)
                    If Not d Is Nothing AndAlso d.HSLinkedDevice <> 0 Then
                        Dim linkedCC As CAPI.CAPIControl = GetCCByValue(GetDeviceByRef(d.HSLinkedDevice), cc.ControlValue)
                        If Not linkedCC Is Nothing Then
                            colCC.Add(linkedCC)
                        End If
                    End If
                End If
            Next
        End If

        ' Null requests are skipped; every other request is appended to the batch whether or not
        ' LogIt is set.
        If Not cs Is Nothing AndAlso cs.Count >= 1 Then
            Dim d As DeviceClass = Nothing
            For Each cc In cs
                If cc Is Nothing Then Continue For

                ' LogIt only controls logging; it never changes what goes into the batch.
                If LogIt Then
                    d = Nothing
                    Try
                        d = DeviceListSync.Item("K" & cc.Ref.ToString)
                    Catch ex As Exception
                        d = Nothing
                    End Try

                    colCC.Add(cc)
                    If Not d Is Nothing Then
                        ' log the control page change
                        Dim msgExtra As String = ""
                        If From <> "" Then
                            msgExtra = " by/from: " & From
                        End If

                        ' The debug line is written only when the DEBUG_STATUS_CHANGE bit is set
                        ' in gDebug.
                        If (gDebug And DEBUG_STATUS_CHANGE) = DEBUG_STATUS_CHANGE Then
                            fDEBUG_STATUS_CHANGE("Device: " & DeviceName(d, True) & " to " & cc.Label & " (" & cc.ControlValue.ToString & ")" & IIf(StringIsNullOrEmpty(From), "", msgExtra))
                        End If

                        ' The log text depends on the control type. Button scripts say "(Execute
                        ' Script)", colors show ControlString, and every other type shows the
                        ' label and numeric value.
                        If OKToLog(d) Then
                            If cc.ControlType = CAPIControlType.Button_Script Then
                                WriteMon(ELogType.Info, "HomeSeer", "Device Control: " & DeviceName(d, True) & " to " & cc.Label & " (Execute Script)" & IIf(StringIsNullOrEmpty(From), "", msgExtra), d.HSRef, 0)
                            ElseIf cc.ControlType = CAPIControlType.Color_Picker Then
                                WriteMon(ELogType.Info, "HomeSeer", "Device Control: " & DeviceName(d, True) & " to color " & cc.ControlString & IIf(StringIsNullOrEmpty(From), "", msgExtra), d.HSRef, 0)
                            Else
                                WriteMon(ELogType.Info, "HomeSeer", "Device Control: " & DeviceName(d, True) & " to " & cc.Label & " (" & cc.ControlValue.ToString & ")" & IIf(StringIsNullOrEmpty(From), "", msgExtra), d.HSRef, 0)
                            End If
                        End If
                    End If
                Else
                    colCC.Add(cc)
                End If
            Next

            If (gDebug And DEBUG_EVENTS) = DEBUG_EVENTS Then
                fDEBUG_EVENTS(System.DateTime.Now.ToString("hh:mm:ss:ffff") & " Queuing Exec Action(s) - count is " & colCC.Count.ToString & " Queue size is: " & ExecQ.Count.ToString)
            End If

            ' The whole batch, linked controls included, is queued as one item. If every request
            ' was Nothing and there was no link, an empty list is queued, and the exec thread
            ' discards it with a warning.
            ExecQ.Enqueue(colCC)
            ' Wakes the exec thread so it does not wait out its 200 ms poll.
            AREV_EXEC_EV.Set()
        End If
    End Sub

    ''' <summary>
    ''' Runs one action of an event by casting it to its concrete class and calling the matching
    ''' handler. The handlers' own return values are not passed back. The function returns True only
    ''' for if_then_else, and False for every other type, including ones that ran successfully.
    ''' </summary>
    Friend Function EventActionExec(ByRef ev As EventClass, ByRef eva As EvAct_BASE, ByVal host As String, ByVal ref_time As Date, ByVal voice_command As String, ByRef CalledFrom As String, ByRef UName As String, ByVal Phone_Line As Integer, Optional ByRef URights As Integer = -1, Optional ByVal force_thread As Boolean = False) As Boolean
        EventActionExec = False

        ' exec a single event action

        If ev Is Nothing Then Exit Function
        ' A null event or action, or a disabled action, returns False without logging.
        If eva Is Nothing Then Exit Function
        If eva.MiscCheck(evActMISC.Disabled) Then Exit Function
        ' An unconfigured action in an enabled event is not run; it is logged at most once per
        ' event per throttle period.
        If Not eva.ActionConfigured AndAlso Not ev.MiscCheck(evMISC.Disabled) Then
            SyncLock NotConfiguredLog
                ' The first call logs and records the time. Later calls within five minutes stay
                ' silent. The first call after that removes the entry without logging, so the call
                ' after it logs again. Example: a log at minute 0, silence at minute 3, removal at
                ' minute 6, a log at minute 7.
                If Not NotConfiguredLog.ContainsKey(ev.evRef) Then
                    WriteMon("Event", "Event " & EventName(ev) & ", Action of " & eva.ActionName & " could not be carried out because its configuration is not complete.")
                    Try
                        NotConfiguredLog.Add(ev.evRef, Now)
                    Catch ex As Exception

                    End Try
                Else
                    Try
                        Dim myDate As Date = CType(NotConfiguredLog.Item(ev.evRef), Date)
                        If Now > myDate.AddMinutes(5) Then
                            NotConfiguredLog.Remove(ev.evRef)
                        End If
                    Catch ex As Exception
                        ' did it get removed automatically?
                    End Try
                End If
            End SyncLock
            Exit Function
        End If

        ' These are ByRef, so replacing Nothing with "" here also updates the caller's variables,
        ' and the handlers never receive Nothing.
        If voice_command Is Nothing Then voice_command = ""
        If CalledFrom Is Nothing Then CalledFrom = ""
        If UName Is Nothing Then UName = ""

        Dim EventExecuted As Boolean = False ' always carried out on or before event execution
        Dim evName As String = EventName(ev.evRef)
        Dim TriggerType As String = eva.Action_Type.ToString.Replace("_", " ")

        Try
            ' An action with evRef -1 inherits the event's reference. The handlers use that
            ' reference to look up their owning event.
            If eva.evRef = -1 Then eva.evRef = ev.evRef ' added the "else" action reference

            Select Case eva.Action_Type
                Case ACTION_TYPE.launch_app
                    ACTION_LAUNCH_APP_Handle(CType(eva, EvACT_LAUNCH))

                Case ACTION_TYPE.change_audio
                    ACTION_CHANGE_AUDIO_Handle(CType(eva, EvACT_CHANGE_AUDIO))

                Case ACTION_TYPE.Counter
                    ACTION_COUNTER_Handle(CType(eva, EvACT_COUNTER))

                Case ACTION_TYPE.PlugIn
                    CType(eva, EvACT_PLUGIN).Handle(voice_command, Phone_Line)

                Case ACTION_TYPE.send_eMail
                    ACTION_SEND_EMAIL_Handle(CType(eva, EvACT_SEND_EMAIL))

                Case ACTION_TYPE.cancel_event
                    ACTION_CANCEL_EVENT_Handle(CType(eva, EvACT_CANCEL_EVENT))

                Case ACTION_TYPE.wave_file
                    ACTION_WAVE_FILE_Handle(CType(eva, EvACT_PLAYAUDIOFILE), Phone_Line)

                Case ACTION_TYPE.global_action
                    ACTION_GLOBAL_ACTIONS_Handle(CType(eva, EvACT_GLOBAL_ACTIONS), host, ref_time, voice_command, CalledFrom, UName, URights, Phone_Line)

                Case ACTION_TYPE.wait
                    ACTION_WAIT_Handle(CType(eva, EvACT_WAIT))

                Case ACTION_TYPE.run_script
                    ACTION_SCRIPT_Handle(CType(eva, EvACT_SCRIPT), Phone_Line, host, CalledFrom, UName, URights)

                Case ACTION_TYPE.speak_it
                    ACTION_SPEAK_Handle(CType(eva, EvACT_SPEAK))

                Case ACTION_TYPE.timer
                    ACTION_TIMER_Handle(CType(eva, EvACT_TIMER), ref_time)

                Case ACTION_TYPE.run_event
                    ACTION_RUN_EVENT_Handle(CType(eva, EvACT_RUN_EVENT), ref_time, voice_command, Phone_Line, host, force_thread)

                Case ACTION_TYPE.Remove_Delayed_Event
                    ACTION_REMOVE_DELAYED_EV_Handle(CType(eva, EvACT_REM_DEL_EVENT))

                Case ACTION_TYPE.control_device
                    ACTION_DEVICE_Handle(CType(eva, EvACT_DEVICE), voice_command, Phone_Line, host)

                Case ACTION_TYPE.Remove_Delayed_Device
                    ACTION_REMOVE_DELAYED_DV_Handle(CType(eva, EvACT_REM_DEL_DEVICE))

                Case ACTION_TYPE.eMail_Command
                    ACTION_EMAIL_COMMAND_Handle(CType(eva, EvACT_eMail_COMMAND))

                Case ACTION_TYPE.RecordVideo
                    ACTION_RECORD_VIDEO_Handle(CType(eva, EvACT_RECORD_VIDEO))

                Case ACTION_TYPE.Push_Notification
                    ACTION_NOTIFICATION_Handle(CType(eva, EvACT_NOTIFICATION))

                Case ACTION_TYPE.if_then_else
                    ' if_then_else does no work here; it only reports that the action counted as
                    ' executed.
                    EventExecuted = True

                Case Else
                    WriteMon("ERROR", "Event Action Exec: Unhandled event action = " & eva.Action_Type.ToString & " from " & evName)
            End Select
        Catch ex As System.Threading.ThreadAbortException
            ' ignore
        Catch ex As Exception
            ' Any other exception is logged together with the action type, with underscores shown
            ' as spaces.
            WriteMon("Error", "Exception handling event action " & TriggerType & " for event " & evName & ": " & ex.Message)
        End Try

        Return EventExecuted
    End Function

    ' Event Action
    ' WAIT
    Public Function ACTION_WAIT_Handle(ByRef eva As EvACT_WAIT) As Boolean
        ' wait the specified period of time

        Dim eva2 As EvACT_WAIT = eva
        ' Blocks the calling event thread for WaitPeriod; a zero or negative period returns at
        ' once. ACTION_CANCEL_EVENT_Handle aborts event threads, and its message refers to events
        ' with WAIT actions as the ones it can cancel.
        ACTION_WAIT_Handle = False

        Dim ev As EventClass
        Try
            ev = EventManager.GetEvent(eva2.evRef)
        Catch
        End Try

        Try
            ' The loop sleeps 1 ms at a time until the clock passes the deadline; for example, a
            ' 5-second period started at 12:00:00 ends at or just after 12:00:05.
            If eva2.WaitPeriod.TotalSeconds > 0 Then
                Dim WaitUntil As Date = Now.Add(eva2.WaitPeriod)
                Do
                    Thread.Sleep(1)
                Loop Until System.DateTime.Now >= WaitUntil
            End If
        Catch ex As Exception
            fDEBUG_EVENTS("Error with the WAIT action on event " & EventName(eva2.evRef) & ": " & ex.Message)
            Return False
        End Try

        eva2 = Nothing

        Return True
    End Function

    ' Event Action
    ' SPEAK SOMETHING
    Public Function ACTION_SPEAK_Handle(ByRef eva As EvACT_SPEAK) As Boolean
        ' handles the speak "something" action
        ' actually just puts a piece of text into the speak queue

        Dim eva2 As EvACT_SPEAK = eva
        ' Hands text to gSpeech.speakdev. The text is either a single string or each line of a
        ' speak file. The target is a joined list of speaker clients, or none when SCList is
        ' empty.
        ACTION_SPEAK_Handle = False

        Dim ev As EventClass = Nothing
        Try
            ev = EventManager.GetEvent(eva2.evRef)
        Catch ex As Exception
            ev = Nothing
        End Try

        ' A missing owning event stops the action, because its disabled flag decides whether
        ' speech is logged.
        If ev Is Nothing Then
            WriteMon("Error", "Could not find the event referenced with evRef=" & eva2.evRef.ToString & ", cannot process Speak action.")
            Return False
        End If

        ' Speech from a disabled event is passed on with logging turned off.
        Dim OKToLog As Boolean = True
        If ev.MiscCheck(evMISC.Disabled) Then OKToLog = False

        Try

            Dim bGroup As Boolean = True

            ' A non-empty SCList switches to group mode and limits output to the listed clients.
            If eva2.SCList Is Nothing OrElse eva2.SCList.Count < 1 Then
                bGroup = False
            Else
                bGroup = True
            End If

            If Not bGroup Then
                ' Every nonblank line of the file is spoken as a separate call in file order.
                ' Without a group, file lines target "*:*", while a single string targets "".
                If eva2.SpeakFile Then
                    Dim s() As String = eva2.GetSpeakFileContents()
                    If Not s Is Nothing AndAlso s.Count > 0 Then
                        For Each str As String In s
                            If str Is Nothing Then Continue For
                            If String.IsNullOrEmpty(str.Trim) Then Continue For
                            gSpeech.speakdev(0, str, eva2.audio_wait, "*:*", OKToLog, False)
                        Next
                    End If
                Else
                    gSpeech.speakdev(0, eva2.speak_string, eva2.audio_wait, "", OKToLog, False)
                End If
            Else
                ' The targets are joined as "host:instance" pairs separated by commas; for
                ' example, two clients give "hostA:1,hostB:2".
                Dim Selection As String = ""
                For Each sc1 As clsSpeakerClientInfo In eva2.SCList
                    If sc1 Is Nothing Then Continue For
                    If String.IsNullOrEmpty(Selection) Then
                        Selection = sc1.Host.Trim & ":" & sc1.Instance.Trim
                    Else
                        Selection = Selection & "," & sc1.Host.Trim & ":" & sc1.Instance.Trim
                    End If
                Next

                If eva2.SpeakFile Then
                    Dim s() As String = eva2.GetSpeakFileContents()
                    If Not s Is Nothing AndAlso s.Count > 0 Then
                        For Each str As String In s
                            If str Is Nothing Then Continue For
                            If String.IsNullOrEmpty(str.Trim) Then Continue For
                            gSpeech.speakdev(0, str, eva2.audio_wait, Selection, OKToLog, False)
                        Next
                    End If
                Else
                    gSpeech.speakdev(0, eva2.speak_string, eva2.audio_wait, Selection, OKToLog, False)
                End If
            End If


        Catch ex As Exception
            WriteMon("Error", "Exception processing SPEAK action in event " & EventName(eva2.evRef) & ": " & ex.Message)
            Return False
        End Try

        eva2 = Nothing

        Return True
    End Function

    Public Function ACTION_TIMER_Handle(ByRef eva As EvACT_TIMER, ByVal TimeVal As Date) As Boolean

        Dim eva2 As EvACT_TIMER = eva

        ' The timer is looked up by the name stored in the action; a missing timer is logged and
        ' returns False.
        Dim timer As clsTIMER = Nothing
        Try
            timer = EventManager.TimerGet(eva2.TimerName)
        Catch ex As Exception
            timer = Nothing
        End Try

        If timer Is Nothing Then
            WriteMon("Error", "in TIMER ACTION performing action " & eva2.TimerAction.ToString & " on timer " & eva2.TimerName & " the timer specified in the action does not exist or could not be found.")
            Return False
        End If

        ' set the time
        TimeVal = Date.Now()

        Dim Success As Boolean = True
        Try


            ' Each recognized action updates the timer and then queues a timer trigger evaluation
            ' for the same time, so events triggered by this timer are checked. An unknown action
            ' type returns False.
            Select Case eva2.TimerAction
                Case EvACT_TIMER.TIMER_ACTION_TYPE.ResetTo
                    timer.T_ResetTo(eva2.TimerActionResetTo, TimeVal)
                    TriggerEval(TimeVal, eva2.TimerName)

                Case EvACT_TIMER.TIMER_ACTION_TYPE.rResume
                    timer.T_Resume(TimeVal)
                    TriggerEval(TimeVal, eva2.TimerName)

                Case EvACT_TIMER.TIMER_ACTION_TYPE.sStop
                    timer.T_Stop(TimeVal)
                    TriggerEval(TimeVal, eva2.TimerName)

                Case EvACT_TIMER.TIMER_ACTION_TYPE.StartOrRestart
                    timer.T_Start_Restart(TimeVal)
                    TriggerEval(TimeVal, eva2.TimerName)

                Case Else
                    WriteMon("Warning", "Invalid/Unknown TIMER ACTION for timer " & eva2.TimerName & " in event " & EventName(eva2.evRef))
                    Success = False
            End Select

        Catch ex As Exception
            WriteMon("Error", "Exception in TIMER ACTION performing action " & eva2.TimerAction.ToString & " on timer " & eva2.TimerName & ": " & ex.Message)
            Success = False
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Wraps the timer name and time in a timer trigger-evaluation item and queues it with
    ''' TriggerEvalEnqueue.
    ''' </summary>
    Private Sub TriggerEval(ByVal TimeVal As Date, ByVal TimerName As String)
        Dim e As New clsEventTriggerEval_TIMER
        e.TimeVal = TimeVal
        e.TimerName = TimerName
        TriggerEvalEnqueue(e, False)
    End Sub

    Public Function ACTION_SEND_EMAIL_Handle(ByRef eva As EvACT_SEND_EMAIL) As Boolean

        ' Fills in the message fields, applies the defaults, and passes the result to
        ' gSendEmail.aq. True only means that call returned without an exception.
        Dim eva2 As EvACT_SEND_EMAIL = eva

        Try
            Dim sMessage As String = ""
            Dim sSubject As String = ""
            Dim sIP As String = ""
            Dim sTo As String = ""

            ' Null fields become "" so the Trim calls and the call below never see Nothing.
            If eva2.email_attachment Is Nothing Then eva2.email_attachment = ""
            If eva2.email_body Is Nothing Then eva2.email_body = ""
            If eva2.email_subject Is Nothing Then eva2.email_subject = ""
            If eva2.email_to Is Nothing Then eva2.email_to = ""
            If eva2.email_cc Is Nothing Then eva2.email_cc = ""
            If eva2.email_bcc Is Nothing Then eva2.email_bcc = ""
            If eva2.email_from Is Nothing Then eva2.email_from = ""

            sSubject = eva2.email_subject
            ' A blank subject or body falls back to gSMTPDefSubj or gSMTPDefMess.
            If String.IsNullOrEmpty(sSubject.Trim) Then sSubject = gSMTPDefSubj
            sMessage = eva2.email_body
            If String.IsNullOrEmpty(sMessage.Trim) Then sMessage = gSMTPDefMess
            ' The host's address is looked up only when the body contains "$ip", matched without
            ' regard to case. The lookup goes through DNS for the local host name, asking
            ' GetIPv4_6 for an InterNetwork (IPv4) address.
            If sMessage.ToLower.Contains("$ip") Then
                ' only if we need to find the ip address
                sIP = GetIPv4_6(System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName), Net.Sockets.AddressFamily.InterNetwork).ToString.Trim
                sMessage = FindReplace(sMessage, "$ip", sIP, 1)
            End If
            ' A blank recipient falls back to gSMTPTo; otherwise the trimmed address is used.
            If String.IsNullOrEmpty(eva2.email_to.Trim) Then
                sTo = gSMTPTo
            Else
                sTo = eva2.email_to.Trim
            End If

            gSendEmail.aq(sTo, eva2.email_from, sSubject, sMessage, eva2.email_cc, eva2.email_bcc, eva2.email_attachment)
            Return True
        Catch ex As Exception
            WriteMon("Error", "Event " & EventName(eva2.evRef) & " failed to send email: " & ex.Message)
            Return False
        End Try

    End Function

    Public Function ACTION_SCRIPT_Handle(ByRef eva As EvACT_SCRIPT, ByVal Phone_Line As Integer, ByVal host As String, ByVal CalledFrom As String, ByVal UName As String, ByVal URights As Integer) As Boolean

        ' The action is either an immediate statement, meaning text starting with "&", or a script
        ' file. Anything else is refused before TriggerRunScript is called.
        Dim cs_ImmediateType As Boolean = False ' built in scripting system
        Dim IsScript As Boolean = False

        Dim eva2 As EvACT_SCRIPT = eva
        ' local immediate command

        If Not eva2.mvarScript Is Nothing AndAlso Not String.IsNullOrEmpty(eva2.mvarScript.Trim) AndAlso eva2.mvarScript.Trim.StartsWith("&") Then   ' is immediate command
            ' An immediate statement takes no separate method or parameters, so both fields are
            ' cleared in the action itself.
            cs_ImmediateType = True
            IsScript = False
            eva2.mvarMethod = ""
            eva2.mvarParams = ""
        ElseIf Not eva2.mvarScript Is Nothing AndAlso Not String.IsNullOrEmpty(eva2.mvarScript.Trim) Then   ' is a file
            ' The file is accepted if it exists at the given path, or under the scripts folder of
            ' gExePath.
            If System.IO.File.Exists(eva2.mvarScript.Trim) Then
                IsScript = True
            ElseIf System.IO.File.Exists(FixPath(gExePath & "\scripts\" & eva2.mvarScript)) Then
                IsScript = True
            End If
        End If

        Dim ev As EventClass = Nothing
        Try
            ev = EventManager.GetEvent(eva2.evRef)
        Catch ex As Exception
            ev = Nothing
        End Try

        If cs_ImmediateType = False And IsScript = False Then
            WriteMon("Event Error", "Event (" & ev.Name & ") action Run Script could not be completed - action does not have a valid script file or immediate command.")
            Return False
        End If

        ' The log line describes how the script runs: waiting, immediately, or in the background.
        If EvLog(ev) Then
            If eva2.script_wait Then
                WriteMon("Event", "Running script and waiting (" & ev.Name & "): " & eva2.Script)
            ElseIf cs_ImmediateType Then
                WriteMon("Event", "Running script statement immediately (" & ev.Name & "): " & eva2.Script)
            Else
                WriteMon("Event", "Running script in background (" & ev.Name & "): " & eva2.Script)
            End If
        End If

        Dim result
        ' The function returns True once the script call has been made; the result of
        ' TriggerRunScript does not affect it.
        result = TriggerRunScript(eva2.Script, eva2.script_single_instance, Phone_Line, host, eva2.script_wait, CalledFrom, UName, URights, eva2.mvarMethod, eva2.mvarParams, eva2.evRef, True)
        eva2 = Nothing

        Return True
    End Function

    Public Function ACTION_RUN_EVENT_Handle(ByRef eva As EvACT_RUN_EVENT, ByRef ref_time As Date, ByRef voice_command As String, ByVal Phone_Line As Integer, ByRef host As String, ByVal force_thread As Boolean) As Boolean

        ' There are two outcomes. With a delay, a temporary event is created to run the target
        ' later. Without one, the target runs now, either inline or on the thread pool, after an
        ' optional check of its conditions.
        Dim eva2 As EvACT_RUN_EVENT = eva
        Dim ev1 As EventClass = Nothing ' event to be run
        Dim ev2 As EventClass = Nothing ' event holding the action
        Dim DEA As EvACT_RUN_EVENT = Nothing
        Dim bFoundEvent As Boolean = False

        Try
            ' The target event must exist; if not, the failure is logged and the action returns
            ' False.
            ev1 = EventManager.GetEvent(eva2.run_event_ref)
            If Not ev1 Is Nothing Then bFoundEvent = True
        Catch ex As Exception
            bFoundEvent = False
        End Try

        If bFoundEvent = False Then
            WriteMon("Error", "Running event: " & EventName(eva2.evRef) & ".  Event to be run was not found: " & eva2.run_event_ref.ToString)
            Return False
        End If

        ' error check
        Try
            ev2 = EventManager.GetEvent(eva2.evRef)
        Catch ex As Exception
            ev2 = Nothing
        End Try
        ' The event holding the action must also exist, because its name, flags and logging
        ' setting are used below.
        If ev2 Is Nothing Then Return False

        Try

            ' An event may not run itself. It counts as the same event when the group and name
            ' both match, ignoring case.
            If ev2.EvGroup.Group.ToLower = ev1.EvGroup.Group.ToLower And ev2.Name.ToLower = ev1.Name.ToLower Then
                WriteMon("Warning", "Event cannot have an action to run itself, action to run event " & ev1.Name & " aborted.")
                Return False
            End If

            ' Any positive delay creates a temporary event with a time trigger and returns without
            ' running the target. The copy inherits the holder's disabled flag, is marked
            ' Temporary and AutoRemove, and is also marked FutureEvents while gCatchingUp is set.
            If eva2.Delay_Time.TotalSeconds > 0 Then
                Dim ev As EventClass = New EventClass
                ev.evRef = EventManager.GenEvRef
                DEA = New EvACT_RUN_EVENT

                ' create a temp event
                ' add trigger
                Dim TRD As New EvTrig_TIME
                Dim NewDateTime As Date
                ' The trigger time is Now plus the delay; for example, 90 seconds at 12:00:00
                ' gives 12:01:30.
                NewDateTime = Now.Add(eva2.Delay_Time)
                TRD.TriggerSubType = 1
                TRD.ev_time = NewDateTime
                If TRD.TriggerConfigured Then
                    ' do nothing, should be configured
                End If
                ev.Misc_Set(evMISC.Temporary)
                If ev2.MiscCheck(evMISC.Disabled) Then
                    ev.Misc_Set(evMISC.Disabled)
                End If
                ev.Misc_Set(evMISC.AutoRemove)
                If gCatchingUp Then
                    ev.Misc_Set(evMISC.FutureEvents)
                End If

                Dim eg As EventGroup = Nothing
                Try
                    ' Delayed copies live in the "Delayed Events" group, which is created if
                    ' missing. If adding the group fails, the event is still added.
                    eg = EventManager.GetEvGroup("Delayed Events")
                Catch ex As Exception
                    eg = Nothing
                End Try
                If eg Is Nothing Then
                    eg = New EventGroup
                    eg.Group = "Delayed Events"
                    Try
                        EventManager.AddGroup(eg)
                    Catch ex As Exception
                    End Try
                End If
                If Not eg Is Nothing Then
                    ev.SetEvGroup = eg.Ref
                End If
                If Not EventManager Is Nothing Then EventManager.EvGroupChangeCheck(ev, "")

                ' The name starts with the target's name plus " (Delayed Event)".
                ' ACTION_REMOVE_DELAYED_EV_Handle finds copies by that prefix.
                ev.Name = EventManager.MakeNameUnique(ev1.Name & " (Delayed Event)")

                ' add a action
                DEA.run_event_ref = ev1.evRef
                DEA.Check_Conditions = eva2.Check_Conditions
                DEA.evRef = ev.evRef
                DEA.Action_Order = 0

                ' add events
                ev.Triggers.Add(TRD, 0)
                ev.ConditionalActions(0).Add(DEA) ' add to first (0) condition group

                ' need to add it to the system
                EventManager.AddEvent(ev, True)
                ' The temporary event is added to the manager and recorded through DoDBConfigItem.
                DoDBConfigItem(DBDoWhat.ConfiguredTemporaryEvent, ev, 0)
                Return True
            End If

            ' The target runs only if, for at least one of its main triggers, the global
            ' conditions and that trigger group's remaining conditions both hold now. If none do,
            ' the skip is logged and True is returned, because skipping is not an error.
            If eva2.Check_Conditions Then
                ' check to see if the one of the conditions has already been met before running the event
                ' this is called OR logic (it is the only vaild option now)

                Dim trigs() As EvTrig_BASE
                Try
                    trigs = ev1.Triggers.GetAllMains()
                Catch ex As Exception
                    trigs = Nothing
                End Try

                ' If the triggers could not be read, the check is passed over and the target runs.
                If Not trigs Is Nothing Then

                    Dim trig_eval As Boolean = False
                    For Each trig As EvTrig_BASE In trigs
                        If CheckGlobalConditions(ev1, Now) = True Then
                            If TriggerEval_REMAINING(Now, ev1, trig.TriggerGroupID) = True Then trig_eval = True : Exit For
                        End If
                    Next
                    If trig_eval = False Then

                        If EvLog(ev2) Then WriteMon("Event", "'Run Event' action execution skipped, the conditions applied were not met: " & EventName(ev1))
                        Return True
                    End If
                End If
            End If

            ' A missing reference time, MinValue or MaxValue, becomes Now. Because ref_time is
            ' ByRef, the caller sees the new value.
            If ref_time = Date.MinValue Then
                ref_time = Now
            End If
            If ref_time = Date.MaxValue Then
                ref_time = Now
            End If

            If Not ev2.evRef = ev1.evRef Then
                Dim ei As New EventItem(ev1.evRef, ref_time, host, voice_command, Phone_Line)
                ' The target runs on the thread pool when forced, when it contains a wait action,
                ' or when RunInSequence is off. Otherwise it runs inline on this thread.
                If force_thread Or EventContainsWaitAction(ei) Or Not eva2.RunInSequence Then
                    fDEBUG_THREADPOOL("Launching thread from Event Run Handle ei.evref: " & ei.evref.ToString)
                    ThreadPool.QueueUserWorkItem(Sub(o)
                                                     ProcessEventItem(o, True)
                                                 End Sub, ei)
                Else
                    ' this is an "in-stack event"
                    Dim waitNeeded As Boolean = True
                    ' This branch is reached only when RunInSequence is True, so waitNeeded is
                    ' always False here.
                    If eva2.RunInSequence Then waitNeeded = False
                    ProcessEventItem(ei, waitNeeded)
                End If
            End If

            Return True
        Catch ex As Exception
            WriteMon("Error", "Event " & ev2.Name & " action to run an event failed: " & ex.Message)
            Return False
        End Try

    End Function

    Public Function ACTION_REMOVE_DELAYED_EV_Handle(ByRef eva As Scheduler.Classes.EvACT_REM_DEL_EVENT) As Boolean
        ' removes a delayed event created by an event action

        Dim eva2 As EvACT_REM_DEL_EVENT = eva
        ' Removes every delayed copy of the target event, meaning any event whose name starts with
        ' its name plus " (delayed event)", ignoring case. The target event itself is never
        ' removed. Returns True only if at least one copy was removed.
        Dim evRemove As EventClass = Nothing
        Dim ev As EventClass = Nothing
        Dim RemName As String = ""
        Dim bFoundEvent As Boolean = False
        ' Matches are gathered first and removed only after the scan, so the event list is not
        ' changed while it is being enumerated.
        Dim ae As New Collection

        Try
            evRemove = EventManager.GetEvent(eva2.evRef_Remove)
            ' If the lookup returned Nothing, reading Name throws, and the Catch leaves evRemove
            ' as Nothing for the check below.
            RemName = evRemove.Name

        Catch ex As Exception
            evRemove = Nothing
        End Try

        If evRemove Is Nothing Then
            WriteMon("Error", "Running event. Event not found")
            Return False
        End If

        Try
            ev = EventManager.GetEvent(eva2.evRef)
        Catch ex As Exception
            ev = Nothing
        End Try

        If ev Is Nothing Then Return False

        Try

            Dim events As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
            If Not events Is Nothing AndAlso events.Count > 0 Then
                For Each evItem As EventClass In events
                    If evItem Is Nothing Then Continue For
                    If evItem.evRef = eva2.evRef_Remove Then Continue For
                    ' For example, a target named "Porch" matches "Porch (Delayed Event)" and
                    ' anything else starting with that text.
                    If evItem.Name.ToLower.StartsWith(RemName.ToLower & " (delayed event)") Then
                        ae.Add(evItem)
                    End If
                Next
            End If

        Catch ex As Exception
            WriteMon("Error", "EAE REMOVE_DELAYED_EV error-2, " & ex.Message)
            Return False
        End Try

        If ae.Count > 0 Then
            For Each evItem As EventClass In ae
                ' The database record is dropped before the event is removed from the manager.
                DoDBConfigItem(DBDoWhat.RemovedTemporaryEvents, Nothing, evItem.evRef)
                EventManager.RemoveEvent(evItem.evRef)
                If EvLog(ev) Then WriteMon("Event", "Delayed Trigger Event Removed: " & evItem.Name)
            Next
            bFoundEvent = True
        End If

        ae = Nothing

        If bFoundEvent Then
            Return True
        End If

        eva2 = Nothing
        Return False

    End Function

    Public Function ACTION_REMOVE_DELAYED_DV_Handle(ByRef eva As Scheduler.Classes.EvACT_REM_DEL_DEVICE) As Boolean
        ' remove delayed device action

        ' count on the fact that delayed thread actions are not processed while this is processing

        Dim eva2 As EvACT_REM_DEL_DEVICE = eva
        ' The action must name at least one device; otherwise it logs and returns False.
        If eva2.selected_devices Is Nothing OrElse eva2.selected_devices.Count < 1 Then
            WriteMon("Error", "No Devices configured for remove delayed device action")
            Return False
        End If

        Dim ev As EventClass = Nothing
        Dim evRemove As New List(Of EventClass)
        Dim dv As DeviceClass = Nothing
        Dim evl As List(Of EventClass)
        Dim bDeviceAction As Boolean = False
        Dim bRemoveEvent As Boolean = False
        ' For each existing device, reference 1 or higher, the loop scans temporary events whose
        ' name contains "delayed action)". That is the suffix ACTION_DEVICE_Handle gives its
        ' delayed events. Events that control the device are marked for removal.
        For Each devRef As Integer In eva2.selected_devices
            If devRef < 1 Then Continue For
            Try
                dv = DeviceListSL("K" & devRef.ToString)
            Catch ex As Exception
                dv = Nothing
            End Try
            If dv Is Nothing Then
                WriteMon("Error", "Device not found in remove delayed device action. Ref=" & devRef.ToString)
                Continue For
            End If

            Try
                ' get a list of events
                evl = EventManager.GetEvents("All Groups", "All Types")
                If Not evl Is Nothing AndAlso evl.Count > 0 Then
                    For Each ev In evl
                        Try
                            If ev Is Nothing Then Continue For
                            If Not ev.MiscCheck(evMISC.Temporary) Then Continue For
                            If ev.Name Is Nothing Then ev.Name = ""
                            If Not ev.Name.ToLower.Contains("delayed action)") Then Continue For
                            If ev.EvGroup Is Nothing Then Continue For
                            If ev.EvGroup.GlobalActions Is Nothing Then ev.EvGroup.GlobalActions = New clsActionsInEvent(-1)
                            ' Events with no actions at all, counting both their own and their
                            ' group's global actions, are skipped.
                            If ev.EvGroup.GlobalActions.Count + ev.GetEventActions.Count < 1 Then Continue For

                            ' we have a hit
                            bDeviceAction = False
                            bRemoveEvent = False
                            For Each this_eva As EvAct_BASE In ev.GetEventActions
                                Try
                                    If this_eva Is Nothing Then Continue For
                                    ' A global_action entry means the device may be controlled
                                    ' through the group's global actions, which are checked next
                                    ' if no direct match is found.
                                    If this_eva.Action_Type = ACTION_TYPE.global_action Then
                                        bDeviceAction = True
                                    End If
                                    If this_eva.Action_Type = ACTION_TYPE.control_device Then
                                        ' The first direct device action that references this
                                        ' device marks the event, and the scan of this event
                                        ' stops.
                                        If CType(this_eva, EvACT_DEVICE).DVRefsContain(dv.HSRef) Then
                                            evRemove.Add(ev)
                                            bRemoveEvent = True
                                            Exit For
                                        End If
                                    End If
                                Catch ex As Exception
                                    fDEBUG_EVENTS("Exception in remove delayed device action while parsing events - inner loop 2-A: " & ex.Message)
                                End Try
                            Next
                            ' The group's global actions are searched only when the event has a
                            ' global_action entry and no direct match was found.
                            If bDeviceAction AndAlso Not bRemoveEvent Then
                                If Not ev.GetEventGlobalActions Is Nothing AndAlso ev.GetEventGlobalActions.Count > 0 Then
                                    For Each this_eva As EvAct_BASE In ev.GetEventGlobalActions
                                        Try
                                            If this_eva Is Nothing Then Continue For
                                            If this_eva.Action_Type = ACTION_TYPE.control_device Then
                                                If CType(this_eva, EvACT_DEVICE).DVRefsContain(dv.HSRef) Then
                                                    evRemove.Add(ev)
                                                    Exit For
                                                End If
                                            End If
                                        Catch ex As Exception
                                            fDEBUG_EVENTS("Exception in remove delayed device action while parsing events - inner loop 2-B: " & ex.Message)
                                        End Try
                                    Next
                                End If
                            End If
                        Catch ex As Exception
                            fDEBUG_EVENTS("Exception in remove delayed device action while parsing events - inner loop 1: " & ex.Message)
                        End Try
                    Next
                End If
            Catch ex As Exception
                WriteMon("Error", "Exception in remove delayed device action while processing device reference ID=" & devRef.ToString & ", Ex=" & ex.Message)
            End Try
        Next

        ' Removal happens after every device has been scanned. Each event is logged, its database
        ' record dropped, and it is then removed from the manager.
        If Not evRemove Is Nothing AndAlso evRemove.Count > 0 Then
            ' these events should be removed
            For Each Event1 As EventClass In evRemove
                If Event1 Is Nothing Then Continue For
                Try
                    Dim evRef_temp As Integer = Event1.evRef
                    If EvLog(Event1) Then WriteMon("Event", "Remove Delayed Device Action Removed event: " & EventName(Event1))
                    DoDBConfigItem(DBDoWhat.RemovedTemporaryEvents, Nothing, evRef_temp)
                    EventManager.RemoveEvent(evRef_temp)
                Catch ex As Exception
                    fDEBUG_EVENTS("Handle of Remove Delayed Device Action - exception removing action: " & ex.Message)
                End Try
            Next
        End If

        eva2 = Nothing
        ' Returns True once the scan ran, whether or not any event was removed.
        Return True
    End Function

    Public Function ACTION_RECORD_VIDEO_Handle(ByRef eva As EvACT_RECORD_VIDEO) As Boolean
        ' handles the record video event action.
        ' uses the Foscam server

        Dim eva2 As EvACT_RECORD_VIDEO = eva

        ' The owning event's name is passed as the label for the capture, together with the camera
        ' MAC and the length in seconds.
        Dim ev As EventClass = Nothing
        Try
            ev = EventManager.GetEvent(eva2.evRef)
        Catch ex As Exception
            ev = Nothing
        End Try

        Try

            HST_Server.FoscamAccess.StartVideoCapture(eva2.CameraMac, eva2.RecordDurationSeconds, ev.Name)

        Catch ex As Exception
            fDEBUG_EVENTS("Error with the RECORD action on event " & EventName(eva2.evRef) & ": " & ex.Message)
            Return False
        End Try

        eva2 = Nothing

        Return True
    End Function

    ' Event Action
    ' Play Wave File
    Public Function ACTION_WAVE_FILE_Handle(ByRef eva As EvACT_PLAYAUDIOFILE, ByVal Phone_Line As Integer) As Boolean
        ' handles the play wave file action

        Dim eva2 As EvACT_PLAYAUDIOFILE = eva
        Try
            Dim sStr As String = ""

            ' The target is a comma-joined list of "host:instance" pairs, or "" when SCList is
            ' empty, and is passed on to gSpeech.PlayWavFile.
            If Not eva2.SCList Is Nothing AndAlso eva2.SCList.Count > 0 Then
                For Each sc As clsSpeakerClientInfo In eva2.SCList
                    If sc Is Nothing Then Continue For
                    If String.IsNullOrEmpty(sStr) Then
                        sStr = sc.Host.Trim & ":" & sc.Instance.Trim
                    Else
                        sStr = sStr & "," & sc.Host.Trim & ":" & sc.Instance.Trim
                    End If
                Next
            Else
                sStr = ""
            End If
            gSpeech.PlayWavFile(eva2.file_to_play, sStr, -1, -1, eva2.audio_wait)
        Catch ex As Exception
            WriteMon("Error", "Exception playing an audio file in event " & EventName(eva2.evRef) & ": " & ex.Message)
            Return False
        End Try
        eva2 = Nothing
        Return True

    End Function

    Public Function ACTION_NOTIFICATION_Handle(ByRef eva As Scheduler.Classes.EvACT_NOTIFICATION) As Boolean
        ' handles the notification action by creating a notification for any clients to see
        ' we do not want to create a notification inside an event which contains a notification trigger,
        ' otherwise the event would trigger itself over and over again.

        Dim eva2 As EvACT_NOTIFICATION = eva
        ' Adds a notification in the Action category with replacement variables expanded in its
        ' title and message. It first refuses when the action's own event has a notification_queue
        ' trigger that reports true for that category.
        Dim ev As EventClass = Nothing
        Try
            ev = EventManager.GetEvent(eva2.evRef)
        Catch ex As Exception
            ev = Nothing
        End Try

        Try
            Dim evList As List(Of EventClass) = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.notification_queue)

            ' Only a trigger on this same event blocks the action; notification triggers on other
            ' events are not examined beyond the evRef comparison.
            For Each evt As EventClass In evList
                Dim trList As List(Of EvTrig_BASE) = evt.Triggers.GetAllOf(TRIGGER_TYPE.notification_queue)
                For Each tr As EvTrig_BASE In trList
                    Dim notifyTR As EvTrig_NOTIFICATION = CType(tr, EvTrig_NOTIFICATION)
                    If tr.TriggerType = TRIGGER_TYPE.notification_queue AndAlso evt.evRef = ev.evRef AndAlso notifyTR.TriggerTrue(ZenmeTo.NotificationManager.NotificationCategory.Action) Then
                        ' Exit Function leaves the default False as the result.
                        WriteMon(ELogType.Error, "HomeSeer", "Unable to execute this Notification action in event '" & ev.Name & "' as it will cause the original event to trigger multiple times.")
                        Exit Function
                    End If
                Next
            Next
            gNotificationManager.AddNotification(ZenmeTo.NotificationManager.NotificationCategory.Action, ReplacementVariables(eva.mvarNotificationTitle, False), ReplacementVariables(eva.mvarNotificationMessage, False), True)
        Catch ex As Exception
            fDEBUG_EVENTS("Error with the NOTIFICATION action on event " & EventName(eva2.evRef) & ": " & ex.Message)
            Return False
        End Try
        eva2 = Nothing
        Return True
    End Function

    Public Function ACTION_GLOBAL_ACTIONS_Handle(ByRef eva As EvACT_GLOBAL_ACTIONS, ByVal host As String, ByVal ref_time As Date, ByVal voice_command As String, ByRef CalledFrom As String, ByRef UName As String, ByRef URights As Integer, ByVal Phone_Line As Integer) As Boolean
        ' handles the global action list

        Dim eva2 As EvACT_GLOBAL_ACTIONS = eva
        ' Runs every enabled action in the event group's global action list through
        ' EventActionExec, in list order, with force_thread off.
        Dim ev As EventClass = Nothing
        Try
            ev = EventManager.GetEvent(eva2.evRef)
        Catch ex As Exception
            ev = Nothing
        End Try

        ' A missing owning event returns False. A missing group or an empty action list counts as
        ' success.
        If ev Is Nothing Then Return False
        If ev.EvGroup Is Nothing Then Return True
        If ev.EvGroup.GlobalActions Is Nothing Then Return True
        If ev.EvGroup.GlobalActions.Count < 1 Then Return True

        Dim eva_item As EvAct_BASE = Nothing
        Try
            For Each eva_item In ev.EvGroup.GlobalActions.GetAll
                If eva_item Is Nothing Then Continue For
                If eva_item.MiscCheck(evActMISC.Disabled) Then Continue For
                ' Each result is ignored; an exception stops the remaining global actions and
                ' returns False.
                EventActionExec(ev, eva_item, host, ref_time, voice_command, CalledFrom, UName, Phone_Line, URights, False)
            Next
        Catch ex As Exception
            fDEBUG_EVENTS("Error, exception executing global actions for event " & EventName(ev) & " in group " & ev.EvGroup.Group & ": " & ex.Message)
            WriteMon("Error", "Exception executing global actions for event " & EventName(ev) & " in group " & ev.EvGroup.Group & ": " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    Public Function ACTION_COUNTER_Handle(ByRef eva As EvACT_COUNTER) As Boolean
        ' handles COUNTER actions
        Dim Success As Boolean = True
        ' Applies the counter action to every counter whose trimmed name matches the action's
        ' name, ignoring case. With no matches it returns False without logging.
        Dim eva2 As EvACT_COUNTER = eva

        ' get the counters with the name used by this action
        Dim evl_counters As New List(Of clsCOUNTER)
        Dim counter As clsCOUNTER = Nothing
        Try
            For Each counter In EventManager.GetCounters
                If Not counter Is Nothing Then
                    If counter.CounterName.Trim.ToLower = eva2.CounterName.Trim.ToLower Then evl_counters.Add(counter)
                End If
            Next
        Catch ex As Exception
            WriteMon("Error", "Exception in COUNTER ACTION enumerating events for COUNTER triggers looking for " & eva2.CounterName & ": " & ex.Message)
            Return False
        End Try

        If evl_counters Is Nothing Then
            Return False
        End If
        If evl_counters.Count < 1 Then
            Return False
        End If

        ' loop through counters for this action
        Success = True

        Try

            For Each counter In evl_counters

                If counter Is Nothing Then Continue For

                ' Each counter updated queues its own counter trigger evaluation, so two counters
                ' with the same name queue two evaluations. An unknown action type is logged, sets
                ' the result to False, and the loop continues.
                Select Case eva2.CounterAction
                    Case EvACT_COUNTER.COUNTER_ACTION_TYPE.increment
                        counter.Increment()
                        TriggerEval(eva2.CounterName)
                    Case EvACT_COUNTER.COUNTER_ACTION_TYPE.decrement
                        counter.Decrement()
                        TriggerEval(eva2.CounterName)
                    Case EvACT_COUNTER.COUNTER_ACTION_TYPE.IncrementByValue
                        counter.Increment(eva2.CounterActionValue)
                        TriggerEval(eva2.CounterName)
                    Case EvACT_COUNTER.COUNTER_ACTION_TYPE.DecrementByValue
                        counter.Decrement(eva2.CounterActionValue)
                        TriggerEval(eva2.CounterName)
                    Case EvACT_COUNTER.COUNTER_ACTION_TYPE.reset
                        counter.Reset()
                        TriggerEval(eva2.CounterName)
                    Case EvACT_COUNTER.COUNTER_ACTION_TYPE.ResetToValue
                        counter.Reset(eva2.CounterActionValue)
                        TriggerEval(eva2.CounterName)
                    Case Else
                        WriteMon("Warning", "Invalid/Unknown COUNTER ACTION for counter " & eva2.CounterName & " in event " & EventName(eva2.evRef))
                        Success = False
                End Select

            Next

        Catch ex As Exception
            WriteMon("Error", "Exception in COUNTER ACTION performing action " & eva2.CounterAction.ToString & " on counter " & eva2.CounterName & ": " & ex.Message)
            Success = False
        End Try

        Return Success

    End Function

    ''' <summary>
    ''' Queues a counter trigger evaluation stamped with the current time.
    ''' </summary>
    Private Sub TriggerEval(ByVal CounterName As String)
        Dim e As New clsEventTriggerEval_COUNTER
        e.TimeVal = Now
        e.CounterName = CounterName
        TriggerEvalEnqueue(e, False)
    End Sub
    ' Event Action
    ' CANCEL EVENT
    Public Function ACTION_CANCEL_EVENT_Handle(ByRef evactcancelevent As EvACT_CANCEL_EVENT) As Boolean
        ' cancels running event threads by event name, or any running event

        Dim eva2 As EvACT_CANCEL_EVENT = evactcancelevent
        ' The default result is True, and only the explicit Returns below change it.
        ACTION_CANCEL_EVENT_Handle = True

        ' The action needs either a positive event reference or the "any event" option.
        If eva2.Cancel_evRef < 1 And Not eva2.Cancel_ANY_Event Then Return False

        Dim sThreadName As String = ""
        Dim sThread As String = ""

        Dim ev As EventClass = Nothing

        Try
            ev = EventManager.GetEvent(eva2.evRef)
        Catch ex As Exception
            ev = Nothing
        End Try

        Dim evc As EventClass = Nothing
        ' For a specific target the event must still exist; otherwise the failure is logged with
        ' the holder's name.
        If Not eva2.Cancel_ANY_Event Then
            Try
                evc = EventManager.GetEvent(eva2.Cancel_evRef)
            Catch ex As Exception
                evc = Nothing
            End Try

            If evc Is Nothing Then
                WriteMon("Warning", "Event " & EventName(ev) & " could not cancel the event referenced by ID " & evactcancelevent.Cancel_evRef.ToString & " because it is no longer in the system.")
                Return False
            End If
        End If

        Try

            Dim bCanceled As Boolean = False

            ' loop through events that are running
            Dim i As Integer = 0
            Dim t As Threading.Thread
            Dim bCancel As Boolean
            Dim dSubmitTime As Date
            ' The loop holds gEventThreadsLock while it walks gEventThreads by index, aborting and
            ' joining the threads that match. Join waits for each aborted thread to end before the
            ' loop moves on.
            SyncLock gEventThreadsLock
                Do While i < gEventThreads.Count
                    ' kill a thread by name
                    t = gEventThreads.GetByIndex(i)

                    bCancel = False

                    ' Dead threads are skipped. Threads with no parsed event name are skipped
                    ' unless every event is being cancelled.
                    If t.IsAlive = True Then

                        GetThreadName(t.Name, sThread, dSubmitTime, sThreadName)

                        If StringIsNullOrEmpty(sThreadName) And Not evactcancelevent.Cancel_ANY_Event Then
                            i += 1
                            Continue Do
                        End If

                        If evactcancelevent.Cancel_ANY_Event Then
                            bCancel = True
                        ElseIf Not evc Is Nothing AndAlso (sThreadName.Trim.ToUpper = EventName(evc).Trim.ToUpper Or sThreadName.Trim.ToUpper = evc.Name.Trim.ToUpper) Then
                            bCancel = True
                        End If

                        If bCancel Then
                            bCanceled = True
                            ' kill it
                            t.Abort()
                            t.Join()
                        End If
                    End If

                    i += 1
                Loop
            End SyncLock

            ' True if at least one thread was aborted. Otherwise warnings are written, but only
            ' when the holding event exists and is enabled.
            If bCanceled Then
                Return True
            Else
                If Not ev Is Nothing AndAlso Not ev.MiscCheck(evMISC.Disabled) Then
                    If Not evc Is Nothing Then
                        WriteMon("Warning", "Event " & EventName(evc) & " could not be cancelled, it was not found.")
                    ElseIf eva2.Cancel_ANY_Event Then
                        WriteMon("Warning", "No Events were cancelled, none were found.")
                    Else
                        WriteMon("Warning", "Event at Ref ID=" & eva2.Cancel_evRef.ToString & " could not be cancelled, it was not found.")
                    End If
                    WriteMon("Warning", "Only events with 'WAIT' actions can be cancelled.")
                End If
                Return False
            End If


        Catch ex As Exception
            ' Without the holding event the exception is not logged.
            If ev Is Nothing Then Return False
            If Not evc Is Nothing Then
                WriteMon("Error", "Event " & EventName(ev) & " action 'cancel event' (" & EventName(evc) & ") failed: " & ex.Message)
            ElseIf eva2.Cancel_ANY_Event Then
                WriteMon("Error", "Event " & EventName(ev) & " action 'cancel event' (Any Event) failed: " & ex.Message)
            Else
                WriteMon("Error", "Event " & EventName(ev) & " action 'cancel event' (evRef=" & eva2.Cancel_evRef.ToString & ") failed: " & ex.Message)
            End If
            Return False
        End Try

    End Function

    Public Function ACTION_CHANGE_AUDIO_Handle(ByRef evactchangeaudio As EvACT_CHANGE_AUDIO) As Boolean
        ' handles change audio event actions

        Try
            Dim slist As String = ""
            Dim bGroup As Boolean = False
            ' Speaker clients are joined with commas as produced by SCString.
            If Not evactchangeaudio.SCList Is Nothing AndAlso evactchangeaudio.SCList.Count > 0 Then
                For Each sc As clsSpeakerClientInfo In evactchangeaudio.SCList
                    If sc Is Nothing Then Continue For
                    If bGroup = False Then
                        slist = SCString(sc)
                        bGroup = True
                    Else
                        slist = slist & "," & SCString(sc)
                    End If
                Next
            Else
                ' they never configured it, so don't get confused
                ' add ALL audio sources
                slist = "*:*"
            End If
            ' Only the four listed audio actions do anything; any other value falls through and
            ' still returns True.
            Select Case evactchangeaudio.AudioEvent
                Case EvACT_CHANGE_AUDIO.CHANGE_AUDIO_EVENT.mute
                    gSpeech.MuteAudio(slist)
                Case EvACT_CHANGE_AUDIO.CHANGE_AUDIO_EVENT.unmute
                    gSpeech.UnMuteAudio(slist)
                Case EvACT_CHANGE_AUDIO.CHANGE_AUDIO_EVENT.pause
                    gSpeech.PauseAudio(slist)
                Case EvACT_CHANGE_AUDIO.CHANGE_AUDIO_EVENT.unpause
                    gSpeech.UnPauseAudio(slist)
            End Select
        Catch ex As Exception
            WriteMon("Error", "Exception with audio action (" & evactchangeaudio.Action_Type.ToString & ") type (" & evactchangeaudio.AudioEvent.ToString & ") in " & EventName(evactchangeaudio.evRef) & ": " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    Public Function ACTION_LAUNCH_APP_Handle(ByRef evactlaunchapp As EvACT_LAUNCH) As Boolean
        ' launch an exe action

        Dim sPath As String = evactlaunchapp.launch_application
        ' A path starting with "/" has every "/" turned into "\".
        If evactlaunchapp.launch_application.Trim.StartsWith("/") Then
            sPath = evactlaunchapp.launch_application.Replace("/", "\")
        End If
        ' A rooted path that does not exist is placed on the drive of gExePath; for example, root
        ' "C:\" and "\tools\a.exe" give "C:\tools\a.exe".
        If sPath.Trim.StartsWith("\") AndAlso Not IO.File.Exists(sPath) Then
            sPath = IO.Path.GetPathRoot(gExePath).TrimEnd("\"c) & sPath
        End If
        sPath = FixPath(sPath)

        ' The file must exist after FixPath; otherwise the failure is logged and the action
        ' returns False.
        If Not IO.File.Exists(sPath) Then
            WriteMon("Error", "Event " & EventName(evactlaunchapp.evRef) & " failed to launch " & sPath & " as the file could not be found.")
            Return False
        End If

        Try
            ' The program is started at below-normal priority with the configured parameters.
            LaunchApp(sPath, evactlaunchapp.launch_application_params, "", ProcessPriorityClass.BelowNormal)
        Catch ex As Exception
            WriteMon("Error", "Event " & EventName(evactlaunchapp.evRef) & " failed to launch " & evactlaunchapp.launch_application & ", see the log for more information.")
            Return False
        End Try
        Return True
    End Function

    Public Function ACTION_EMAIL_COMMAND_Handle(ByRef evactemail As EvACT_eMail_COMMAND) As Boolean
        ' handles a received email.  look for a command line in it.  if sees it, then attempts to do something

        If evactemail.mvarEnabled = False Then Return True

        Dim EventRunning As EventClass = Nothing
        Try
            ' Reads command lines from the most recent email that fired an eMail_Received trigger
            ' on the event. Each line is run as a command that triggers an event or controls a
            ' device. A disabled action returns True at once.
            EventRunning = EventManager.GetEvent(evactemail.mvarevref)
        Catch ex As Exception
            EventRunning = Nothing
        End Try

        If EventRunning Is Nothing Then
            ' error
            Return False
        End If

        Dim eTrigs As List(Of EvTrig_BASE) = EventRunning.Triggers.GetAllOf(TRIGGER_TYPE.eMail_Received)
        If eTrigs Is Nothing Then Return False

        If eTrigs.Count < 1 Then Return False
        Dim emailTrig As EvTrig_EMAIL = Nothing
        For Each et As EvTrig_BASE In eTrigs
            If et Is Nothing Then Continue For

            Dim eventTrigger As EvTrig_EMAIL
            Try
                eventTrigger = CType(et, EvTrig_EMAIL)
            Catch ex As Exception
                eventTrigger = Nothing
            End Try
            If eventTrigger Is Nothing Then Continue For

            ' Triggers that have never fired, whose time is MinValue, are ignored.
            If eventTrigger.TriggerTrue_Time = System.DateTime.MinValue Then Continue For

            If emailTrig Is Nothing Then
                emailTrig = eventTrigger
            ElseIf Now.Subtract(emailTrig.TriggerTrue_Time).TotalSeconds > Now().Subtract(eventTrigger.TriggerTrue_Time).TotalSeconds Then
                emailTrig = eventTrigger
            End If
        Next

        If emailTrig Is Nothing Then Return False

        If emailTrig.TriggerTrue_Body Is Nothing Then emailTrig.TriggerTrue_Body = ""
        If emailTrig.TriggerTrue_BodyHTML Is Nothing Then emailTrig.TriggerTrue_BodyHTML = ""

        ' An email with both bodies blank is treated as handled.
        If String.IsNullOrEmpty(emailTrig.TriggerTrue_Body.Trim) AndAlso String.IsNullOrEmpty(emailTrig.TriggerTrue_BodyHTML.Trim) Then Return True

        Dim scmd As String = ""

        ' The HTML body is stripped of markup first. The plain body replaces it when the stripped
        ' text is blank, or when the plain body is at least as long.
        If Not String.IsNullOrEmpty(emailTrig.TriggerTrue_BodyHTML.Trim) Then
            scmd = StripHTML(emailTrig.TriggerTrue_BodyHTML, True)
        End If
        If Not String.IsNullOrEmpty(emailTrig.TriggerTrue_Body.Trim) Then
            If String.IsNullOrEmpty(scmd.Trim) OrElse emailTrig.TriggerTrue_Body.Length >= scmd.Length Then
                scmd = emailTrig.TriggerTrue_Body
            End If
        End If
        scmd = scmd.Trim

        Try

            ' The text is split on carriage returns. Each line is read as "command:arg1:arg2",
            ' with the command matched regardless of case; for example,
            ' "controldevicebyref:25:100" sets device 25 to 100.
            Dim s() As String = scmd.Split(Chr(13))
            Dim emailcmd As String = ""

            For Each emailcmd In s

                emailcmd = emailcmd.Trim
                If emailcmd = "" Then Continue For

                Dim vEmailCmd() As String = emailcmd.Split(":")
                Dim dv As DeviceClass

                ' Lines shorter than three characters are skipped. A line with missing fields or
                ' text that will not convert throws, and the outer Catch then stops all remaining
                ' lines.
                If emailcmd.Length < 3 Then Continue For

                Select Case vEmailCmd(0).ToLower
                    Case "triggerevent"
                        ' we have an event name
                        Dim ev As EventClass = Nothing
                        Try
                            ' The two fields after the command are passed to GetEvent to find the
                            ' event, which is then queued through EventEnqueue with the sender and
                            ' subject as its source.
                            ev = EventManager.GetEvent(vEmailCmd(1), vEmailCmd(2))
                        Catch ex As Exception
                            ev = Nothing
                        End Try
                        If ev Is Nothing Then Continue For

                        WriteMon("eMail Action", "A received eMail is triggering event: " & EventName(ev) & " from event " & EventName(EventRunning))
                        EventEnqueue(ev, "eMail Action from " & emailTrig.TriggerTrue_From & " Subject:" & emailTrig.TriggerTrue_Subject, emailTrig.TriggerTrue_Time, "", 0, "", False)

                    Case "controldevicebyname"
                        ' we have a device name
                        ' device control
                        dv = GetDeviceRefUsingName(vEmailCmd(1))
                        If Not dv Is Nothing Then
                            Dim c As HomeSeerAPI.CAPI.CAPIControl
                            Dim v As Double = System.Convert.ToDouble(vEmailCmd(2))
                            ' The value is parsed as a Double, a matching control is looked up,
                            ' and the control is run with that value through CAPIControlHandler.
                            ' Any result other than All_Success is logged.
                            c = GetDeviceCAPIControlMatch(dv, v)
                            If c Is Nothing Then Continue For
                            c.ControlValue = v
                            If CAPICode.CAPIControlHandler(c) <> CAPI.CAPIControlResponse.All_Success Then
                                WriteMon("Warning", "In email command, could not control device: " & vEmailCmd(1))
                            End If
                        Else
                            WriteMon("Warning", "In email command, could not find a device named: " & vEmailCmd(1))
                        End If


                    Case "controldevicebyref"
                        ' we have a device reference
                        ' device control
                        dv = GetDeviceByRef(System.Convert.ToInt32(vEmailCmd(1)))
                        If Not dv Is Nothing Then
                            Dim c As HomeSeerAPI.CAPI.CAPIControl
                            Dim v As Double = System.Convert.ToDouble(vEmailCmd(2))
                            c = GetDeviceCAPIControlMatch(dv, v)
                            If c Is Nothing Then Continue For
                            c.ControlValue = v
                            If CAPICode.CAPIControlHandler(c) <> CAPI.CAPIControlResponse.All_Success Then
                                WriteMon("Warning", "In email command, could not control device: " & vEmailCmd(1))
                            End If
                        Else
                            WriteMon("Warning", "In email command, could not find a device named: " & vEmailCmd(1))
                        End If
                    Case "controldevicebynamewithcommand"
                        ' we have a device name
                        ' device control
                        dv = GetDeviceRefUsingName(vEmailCmd(1))
                        If Not dv Is Nothing Then
                            Dim c As HomeSeerAPI.CAPI.CAPIControl
                            ' The third field is passed as text, so the match is made on the
                            ' command rather than on a parsed number.
                            c = GetDeviceCAPIControlMatch(dv, vEmailCmd(2), "", "", "") ' either works 3 or 3.0
                            If Not c Is Nothing Then
                                If CAPICode.CAPIControlHandler(c) <> CAPI.CAPIControlResponse.All_Success Then
                                    WriteMon("Warning", "In email command, could not control device: " & vEmailCmd(1))
                                End If
                            End If
                        Else
                            WriteMon("Warning", "In email command, could not find a device named: " & vEmailCmd(1))
                        End If

                    Case "controldevicebyrefwithcommand"
                        ' we have a device reference
                        ' device control
                        dv = GetDeviceByRef(System.Convert.ToInt32(vEmailCmd(1)))
                        If Not dv Is Nothing Then
                            Dim c As HomeSeerAPI.CAPI.CAPIControl
                            c = GetDeviceCAPIControlMatch(dv, vEmailCmd(2), "", "", "") ' either works 3 or 3.0
                            If Not c Is Nothing Then
                                If CAPICode.CAPIControlHandler(c) <> CAPI.CAPIControlResponse.All_Success Then
                                    WriteMon("Warning", "In email command, could not control device: " & vEmailCmd(1))
                                End If
                            End If
                        Else
                            WriteMon("Warning", "In email command, could not find a device named: " & vEmailCmd(1))
                        End If
                End Select
            Next

        Catch ex As Exception
            WriteMon("eMail Command Error", ex.Message)
        End Try

        Return True
    End Function

    Public Function ACTION_DEVICE_Handle(ByRef evactdev As EvACT_DEVICE, ByRef voice_command As String, ByVal Phone_Line As Integer, ByRef host As String) As Boolean
        ' event device action handler

        Dim delayEvent As EvACT_DEVICE = Nothing
        Dim dv As DeviceClass = Nothing

        ' Each device action either runs now or is turned into a temporary event that fires after
        ' the delay. A missing owning event returns False, and an empty device list returns True.
        Dim ev As EventClass = Nothing
        Try
            ev = EventManager.GetEvent(evactdev.evRef)
        Catch ex As Exception
            ev = Nothing
        End Try
        If ev Is Nothing Then Return False

        If evactdev.devices Is Nothing Then Return True
        If evactdev.devices.Count < 1 Then Return True

        Try

            ' Delays of 3000 ms or more become a temporary event. Shorter delays are waited out
            ' inline; for example, 2500 ms waits on this thread, while 3000 ms schedules an event.
            If evactdev.delay.TotalMilliseconds > 2999 Then

                ' add a delay event

                Dim devEvent As EventClass = New EventClass
                Dim dev_action As EvACT_DEVICE.clsDevAction
                Dim TRD As EvTrig_TIME
                Dim NewDateTime As Date
                Dim dvLast As DeviceClass = Nothing

                delayEvent = New EvACT_DEVICE

                devEvent.evRef = EventManager.GenEvRef

                ' add a trigger
                TRD = New EvTrig_TIME
                TRD.TriggerSubType = 1
                NewDateTime = Now.Add(evactdev.delay)
                TRD.ev_time = NewDateTime
                If TRD.TriggerConfigured Then
                    ' do nothing, should be configured
                End If
                ' The temporary event copies the disabled flag and is marked Temporary and
                ' AutoRemove. While gCatchingUp is set it is also marked FutureEvents.
                devEvent.Misc_Set(evMISC.Temporary)
                If ev.MiscCheck(evMISC.Disabled) Then
                    devEvent.Misc_Set(evMISC.Disabled)
                End If
                devEvent.Misc_Set(evMISC.AutoRemove)
                If gCatchingUp Then
                    devEvent.Misc_Set(evMISC.FutureEvents)
                End If

                ' Only actions whose device still exists are copied into the delayed action. The
                ' last such device supplies the event's name.
                For k As Integer = 0 To evactdev.devices.Count - 1
                    dev_action = Nothing
                    Try
                        dev_action = evactdev.devices(k)
                    Catch ex As Exception
                        dev_action = Nothing
                    End Try
                    If dev_action Is Nothing Then Continue For

                    ' make sure the device exists
                    dv = Nothing
                    Try
                        dv = DeviceListSL("K" & dev_action.dvRef.ToString)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                    If dv Is Nothing Then
                        Continue For
                    End If

                    ' we made it this far then add the action to the event
                    delayEvent.DVAdd(dev_action)
                    dvLast = dv
                Next

                ' add data to the event
                delayEvent.evRef = devEvent.evRef
                delayEvent.Action_Order = 0

                ' add triggers
                devEvent.Triggers.Add(TRD, 0)

                ' When Now plus the delay falls on another calendar day, for example 23:59 plus 5
                ' minutes, a date trigger for that date is added. The event is then tied to the
                ' target date as well as the time.
                If Not NewDateTime.Date = Now.Date Then
                    Dim trg_new2 As EvTrig_DATE_DAY = EventManager.CreateTrigger(TRIGGER_TYPE.Trig_DATE_DAY)
                    trg_new2.TriggerSubType = EvTrig_DATE_DAY.enumDATE_Subtrigger.DATE_IS
                    trg_new2.Condition = True
                    trg_new2.AddSingleDate(NewDateTime.Date)
                    devEvent.Triggers.Add(trg_new2, 1)
                End If

                devEvent.ConditionalActions(0).Add(delayEvent) ' add to first (0) condition group

                ' need to add it to the system
                Dim EvG As EventGroup = Nothing
                Try
                    ' Delayed device events live in the "Delayed Actions" group, which is created
                    ' if missing.
                    EvG = EventManager.GetEvGroup("Delayed Actions")
                Catch ex As Exception
                    EvG = Nothing
                End Try
                If EvG Is Nothing Then
                    EvG = New EventGroup
                    EvG.Group = "Delayed Actions"
                    Try
                        EventManager.AddGroup(EvG)
                    Catch ex As Exception
                    End Try
                End If
                If Not EvG Is Nothing Then
                    devEvent.SetEvGroup = EvG.Ref
                End If
                If Not EventManager Is Nothing Then EventManager.EvGroupChangeCheck(devEvent, "")
                ' The name is the device name plus " (Delayed Action)", made unique;
                ' ACTION_REMOVE_DELAYED_DV_Handle looks for that suffix.
                devEvent.Name = EventManager.MakeNameUnique(dvLast.HSName & " (Delayed Action)")

                EventManager.AddEvent(devEvent, True)
                DoDBConfigItem(DBDoWhat.ConfiguredTemporaryEvent, devEvent, 0)

            Else

                If evactdev.delay.TotalMilliseconds > 0 Then
                    ' A short delay blocks this thread before any control is sent.
                    waitms(evactdev.delay.TotalMilliseconds)
                End If

                ' get a vector of devices to control
                Dim colCC As New List(Of HomeSeerAPI.CAPI.CAPIControl)
                Dim colDevString As New List(Of Scheduler.Classes.EvACT_DEVICE.clsDevAction)


                If evactdev.devices Is Nothing Then Return True
                If evactdev.devices.Count < 1 Then Return True

                Dim dev_action As EvACT_DEVICE.clsDevAction
                ' For each existing device, the stored action is resolved to one of the device's
                ' current controls. A legacy value match is tried first, then a label match.
                ' Devices with no matching control are left out of the batch.
                For j As Integer = 0 To evactdev.devices.Count - 1

                    Dim bFoundControl As Boolean = False
                    dev_action = Nothing
                    Try
                        dev_action = evactdev.devices(j)
                    Catch ex As Exception
                        dev_action = Nothing
                    End Try

                    If dev_action Is Nothing Then Continue For

                    dv = Nothing
                    Try
                        dv = DeviceListSL("K" & dev_action.dvRef.ToString)
                    Catch ex As Exception
                        dv = Nothing
                    End Try

                    If dv Is Nothing Then Continue For
                    Dim isColorControl As Boolean
                    Dim colControlPairs As List(Of HomeSeerAPI.CAPI.CAPIControl)
                    colControlPairs = Nothing
                    ' The first list is used only when its first control is a color picker;
                    ' otherwise the list is fetched again with False.
                    colControlPairs = CAPICode.CAPIGetAllControls(dv, True)
                    isColorControl = False
                    If Not colControlPairs Is Nothing Then
                        If colControlPairs.Item(0).ControlType = CAPIControlType.Color_Picker Then
                            isColorControl = True
                        Else
                            colControlPairs = CAPICode.CAPIGetAllControls(dv, False)
                        End If
                    End If

                    If Not colControlPairs Is Nothing AndAlso colControlPairs.Count > 0 Then

                        ' With LegacyCheck -5 on a color device, only the first control in the
                        ' list is taken. If it is a color picker, its string is set to the stored
                        ' value as six hex digits; for example, 16711680 becomes "FF0000".
                        If dev_action.LegacyCheck = -5 Then
                            ' when control range is set in colorpicker
                            ' must use ControlString for color
                            If isColorControl Then
                                For Each ControlPair As HomeSeerAPI.CAPI.CAPIControl In colControlPairs
                                    If ControlPair.ControlType = CAPIControlType.Color_Picker Then
                                        ControlPair.ControlString = System.Convert.ToInt32(dev_action.ControlValue).ToString("X6")
                                    End If
                                    colCC.Add(ControlPair)
                                    bFoundControl = True
                                    Exit For
                                Next
                            End If
                            ' Otherwise the first control whose value equals the stored value is
                            ' used.
                            If bFoundControl = False Then
                                For Each ControlPair As HomeSeerAPI.CAPI.CAPIControl In colControlPairs
                                    If ControlPair.ControlValue = dev_action.ControlValue Then
                                        colCC.Add(ControlPair)
                                        bFoundControl = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                        If bFoundControl = False Then

                            ' search for a value or string matching
                            For Each ControlPair As HomeSeerAPI.CAPI.CAPIControl In colControlPairs
                                If ControlPair Is Nothing Then Continue For
                                If Not String.IsNullOrEmpty(ControlPair.Label) AndAlso Not String.IsNullOrEmpty(ControlPair.Label.Trim) Then

                                    Dim lbl As String = ""
                                    ' Devices of version 4 or later take the label from the modern
                                    ' feature's status controls for that value; older devices use
                                    ' the control's own trimmed label.
                                    If dv.Version >= 4 Then
                                        Dim feature = Converters.ToModernFeature(dv)
                                        lbl = feature.StatusControls(ControlPair.ControlValue).GetLabelForValue(ControlPair.ControlValue, feature.AdditionalStatusData.ToArray)
                                    Else
                                        lbl = ControlPair.Label.Trim
                                    End If

                                    If lbl.ToLower = dev_action.ControlLabel.Trim.ToLower Then
                                        colCC.Add(ControlPair)
                                        Exit For
                                    End If
                                End If
                            Next

                        End If
                    End If
                    ' A nonblank device string is applied separately after the controls, even when
                    ' no control matched.
                    If Not StringIsNullOrEmpty(dev_action.dvString) Then
                        colDevString.Add(dev_action)
                    End If
                Next

                ' do the work
                '.controlValue
                '.ref
                '.label
                '.do_Update
                ' can use ControlLabel in editor, but it looks up a .controlValue to write into event data
                Try
                    If Not colCC Is Nothing AndAlso colCC.Count > 0 Then
                        ' The matched controls are queued as one batch through ControlDevice, with
                        ' logging turned off when the event is disabled. The call returns before
                        ' the exec thread applies them.
                        ControlDevice(colCC, IIf(ev.MiscCheck(evMISC.Disabled), False, True))
                    End If
                Catch exDevices As Exception
                    WriteMon("Error", "Exception controlling device " & DeviceName(dv) & " from device action in event " & EventName(ev) & " (ControlDevice). Exception=" & exDevices.Message)
                End Try

                ' will be no conflict in that each control (ccs) set the string as it changes it
                If Not colDevString Is Nothing AndAlso colDevString.Count > 0 Then
                    For Each dev_action In colDevString
                        If dev_action Is Nothing Then Continue For
                        dv = Nothing
                        Try
                            dv = DeviceListSL("K" & dev_action.dvRef.ToString)
                        Catch ex As Exception
                            dv = Nothing
                        End Try
                        If dv Is Nothing Then Continue For
                        ' The word "CLEAR", in any case, empties the device string; any other text
                        ' replaces it.
                        If dev_action.dvString.Trim.ToUpper = "CLEAR" Then
                            ' clear it
                            SetDevString(dv, "", False)
                        Else
                            SetDevString(dv, dev_action.dvString, False)
                        End If
                    Next
                End If

            End If

            Return True
        Catch ex As Exception
            WriteMon("Error", "Event " & ev.Name & " action to control a device failed: " & ex.Message)
            Return False
        End Try

    End Function


End Module
End Namespace
