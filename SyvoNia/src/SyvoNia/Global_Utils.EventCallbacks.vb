' Shared helpers for the HomeSeer side of the scheduler. It compares version strings and checks
' whether a file is loaded as a module by a running process. Device changes are posted to every
' registered webhook URL: callers push device refs onto whqueue, and one lazily started background
' thread drains it. Callback registrations are kept in CBObjList under string keys, and generic
' events are raised against them. A family of senders packs an event code plus its payload into an
' object array and hands it to hsiface.SendEventCallBack; each sender quietly does nothing while
' hsiface is Nothing.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Threading
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.PluginSdk

Namespace SyvoNia
Partial Module Global_Utils

    '************************************************************
    'Name:      CompareFileVersion
    'Purpose:   Compares File Versions for update checks
    'Parms:     string fileversions
    'Returns:   0 if they are equal
    'Notes:     Calling module fills version strings
    '           Returns a value indicating which is higher
    'Revision:  3.0.1.11
    '************************************************************
    Public Function CompareFileVersion(ByRef strFileVersion1 As String, ByRef strFileVersion2 As String) As Short
        ' Compar starts at 0 and becomes 1 or -1 at the first component that differs; the sign
        ' tells which argument is higher.
        Dim i As Short, Compar As Object

        ' Components are compared with Val, so "10" beats "9" numerically, not by text order; a
        ' non-numeric part such as "" or "x" counts as 0.
        Dim Pos1 As String() = Split(strFileVersion1, ".")
        Dim Pos2 As String() = Split(strFileVersion2, ".")

        Compar = 0
        For i = 0 To CShort(Math.Min(UBound(Pos1), UBound(Pos2)))
            If Val(Pos1(i)) > Val(Pos2(i)) Then
                Compar = 1
            ElseIf Val(Pos1(i)) < Val(Pos2(i)) Then
                Compar = -1
            End If
            If Compar <> 0 Then Exit For
        Next
        If Compar = 0 AndAlso UBound(Pos2) > UBound(Pos1) AndAlso Val(Pos2(UBound(Pos2))) <> 0 Then Compar = -1
        If Compar = 0 AndAlso UBound(Pos1) > UBound(Pos2) AndAlso Val(Pos1(UBound(Pos1))) <> 0 Then Compar = 1
        CompareFileVersion = CShort(Compar)
    End Function

    ''' <summary>
    ''' Only the Win32NT platform yields True; every other PlatformID value, including non-Windows
    ''' ones, falls to False.
    ''' </summary>
    Public Function IsNT() As Boolean
        Select Case Environment.OSVersion.Platform
            Case PlatformID.Win32NT
                Return True
            Case PlatformID.Win32S
                Return False
            Case PlatformID.Win32Windows
                Return False
            Case PlatformID.WinCE
                Return False
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Returns False as soon as any process has a loaded module whose path matches fname, compared
    ''' case-insensitively; otherwise it returns True.
    ''' </summary>
    Public Function CheckFileFree(ByVal fname As String) As Boolean
        Dim p As New Process()
        Dim m As ProcessModule
        Dim ms As ProcessModuleCollection
        Dim pss() As Process
        Dim i As Short

        ' For a path that does not exist, execution skips to the end of the function, and a
        ' Function with no Return yields the Boolean default, False.
        If My.Computer.FileSystem.FileExists(fname) Then
            pss = Process.GetProcesses()
            ' With exactly one process in the list, UBound is 0, so the scan is skipped and the
            ' file is reported free.
            If UBound(pss) > 0 Then

                For i = 0 To UBound(pss)
                    Try
                        p = pss(i)
                        ' Reading Modules of another process can throw, for example on access
                        ' denial or when the process has exited; the empty catches skip that
                        ' process or module and keep scanning.
                        ms = p.Modules

                        For Each m In ms
                            Try
                                If (m.FileName.ToLower = fname.ToLower) Then
                                    WriteMon("Test", "In use by " & m.ModuleName & " on process " & p.ProcessName, "", 0, "HomeSeer", 0, True, 0, 0)
                                    Return False
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    Catch ex As Exception

                    End Try
                Next

            End If
            Return True

        End If

    End Function


    ''' <summary>
    ''' Guards creation of the single webhook worker thread so concurrent callers cannot start two.
    ''' </summary>
    Private ReadOnly whthLock As New Object

    ''' <summary>
    ''' Entry point for device value/status changes: queues the device ref for webhook delivery and
    ''' wakes the worker; it never blocks on HTTP itself.
    ''' </summary>
    Public Sub SendEventWebbHookStatusValueChange(ByVal ref As Integer)
        Try
            ' With no webhooks configured nothing is queued, so no thread is ever started.
            If WebHookList.Count = 0 Then Exit Sub

            ' The queue is capped at 200 pending refs; further refs are dropped until the worker
            ' drains it.
            If whqueue.Count < 200 Then
                whqueue.Enqueue(ref)
                ' Lazy start: the first queued ref creates the thread, and later calls find whth
                ' set and only signal it.
                SyncLock whthLock
                    If whth Is Nothing Then
                        whth = New Thread(AddressOf WebHookThreadProc)
                        whth.Start()
                    End If
                End SyncLock
                ' Wakes the worker at once rather than waiting for its 100 ms poll timeout.
                whev.Set()
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Worker loop: waits on whev for up to 100 ms, then drains whqueue and posts one JSON payload
    ''' per ref to each webhook URL in turn.
    ''' </summary>
    Private Sub WebHookThreadProc()
        Dim ref As Integer

        Do While True

            ' Shutdown is checked once per outer pass, so an idle worker exits within about one
            ' wait timeout after gInShutDown is set.
            If gInShutDown Then Exit Do

            whev.WaitOne(100)
            If whqueue.Count > 0 Then
                While whqueue.Count > 0
                    If whqueue.TryDequeue(ref) Then
                        If WebHookList.Count > 0 Then
                            Dim WHurl As String = ""
                            ' ToArray iterates a snapshot, so webhooks added or removed while
                            ' posting do not break the loop.
                            For Each wh1 In WebHookList.ToArray
                                Try
                                    ' WHurl holds the URL so the catch block can name it.
                                    WHurl = wh1.url

                                    Dim wh As New webhookpostdata()
                                    wh.type = "devicechange"
                                    ' The device is looked up again for each URL. A deleted device
                                    ' skips every URL for that ref, because Continue For moves to
                                    ' the next webhook.
                                    Dim dv As DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(ref)
                                    If dv Is Nothing Then
                                        Continue For
                                    End If
                                    ' DEBUG_WEBHOOK in gDebug turns on a log line for every post.
                                    If (gDebug And DEBUG_WEBHOOK) = DEBUG_WEBHOOK Then
                                        WriteMon(ELogType.Info, "HomeSeer", "Posting device change to webhook: " & WHurl)
                                    End If

                                    wh.data.ref = ref
                                    wh.data.name = dv.HSName
                                    wh.data.location = dv.HSLocation
                                    wh.data.location2 = dv.HSLocation2
                                    wh.data.value = dv.HSdevValue
                                    wh.data.status = CAPIGetStatus(ref).Status
                                    wh.data.last_change = dv.HSLast_Change

                                    ' MicrosoftDateFormat makes Json.NET write dates such as
                                    ' last_change in its "\/Date(ticks)\/" form rather than ISO
                                    ' 8601.
                                    Dim jSettings As New JsonSerializerSettings
                                    jSettings.DateFormatHandling = DateFormatHandling.MicrosoftDateFormat
                                    Dim json As String = JsonConvert.SerializeObject(wh, jSettings)

                                    Dim httpWebRequest = DirectCast(WebRequest.Create(wh1.url), HttpWebRequest)
                                    httpWebRequest.Method = "POST"

                                    Dim postBytes As Byte() = Text.Encoding.UTF8.GetBytes(json)

                                    httpWebRequest.ContentLength = postBytes.Length
                                    httpWebRequest.ContentType = "application/json"

                                    Using requestStream As IO.Stream = httpWebRequest.GetRequestStream
                                        requestStream.Write(postBytes, 0, postBytes.Length)
                                        requestStream.Close()
                                    End Using
                                    ' The response is closed immediately to release the
                                    ' connection; only a failure status (raised as an exception)
                                    ' matters here.
                                    httpWebRequest.GetResponse.Close()
                                    ' A successful post clears the per-URL error flag, so the next
                                    ' failure for that URL is logged again.
                                    WebHookErrorMessageDisplayed(wh1.url) = False
                                Catch ex As Exception
                                    Dim wex As WebException = TryCast(ex, WebException)
                                    If wex IsNot Nothing AndAlso wex.Response IsNot Nothing Then wex.Response.Close()
                                    ' Failures are logged once per URL until a later success
                                    ' resets the flag. This keeps a dead endpoint from flooding
                                    ' the log on every device change.
                                    If Not WebHookErrorMessageDisplayed.ContainsKey(wh1.url) OrElse Not WebHookErrorMessageDisplayed(wh1.url) Then
                                        WebHookErrorMessageDisplayed(wh1.url) = True
                                        WriteMon(ELogType.Warning, "HomeSeer", "Posting to webhook failed: " & ex.Message & " URL: " & WHurl)
                                    End If
                                End Try
                            Next

                        End If
                    End If
                End While
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Registers an in-process object method for one event type; the entry carries no plug-in name,
    ''' instance or script.
    ''' </summary>
    Friend Sub RegisterLocalEventCB(ByVal evtype As Enums.HsEvent, ByRef CallbackObject As Object, ByVal CallBackFunction As String)
        'register a Homeseer event for Local callback to object
        Dim ocb As objcb
        ' Values not defined in Enums.HsEvent are ignored, so nothing is registered for them.
        If [Enum].IsDefined(GetType(Enums.HsEvent), evtype) Then
            ocb = New objcb
            ocb.PIName = ""
            ocb.PIInstance = ""
            ocb.evtype = evtype
            ocb.Script = ""
            ocb.LocalObject = CallbackObject
            ocb.LocalFunction = CallBackFunction
            SyncLock CBObjList.SyncRoot
                Try
                    ' The key holds only the function name and event type, so a second object
                    ' registering the same function name for the same event replaces the first.
                    Call CBObjList.Add("K" & CallBackFunction & "_" & evtype.ToString, ocb)
                Catch ex As ArgumentException
                    ' Duplicate key: the old entry is removed and the new one added, so the latest
                    ' registration wins.
                    Try
                        CBObjList.Remove("K" & CallBackFunction & "_" & evtype.ToString)
                    Catch
                    End Try
                    Try
                        CBObjList.Add("K" & CallBackFunction & "_" & evtype.ToString, ocb)
                    Catch
                    End Try
                End Try
            End SyncLock
        End If
    End Sub

#Region "Generic_Event_CB"

    ''' <summary>
    ''' Stores a generic-event subscription for a plug-in instance; RaiseGenericEventCB_Real later
    ''' scans these entries by evtype and GenericType.
    ''' </summary>
    Friend Sub RegisterGenericEventCB_Real(ByVal GenericType As String, ByVal PIName As String, ByVal PIInstance As String)
        'register a Homeseer event for Generic Type callback to a PI name
        '   GenericType - Name of an Event Trigger in a Paired Plug-In .xml Build File  
        '        When the IFace raises an event the SetGenericTypeEvent sub is called
        '        and the PI name of the esecuting app is passed. The IFace crossing _
        '        object is added to the object collection to be raised.
        '   PIName - name of the PI or subsystem calling this function

        Dim ocb As objcb = Nothing
        ' Definite callback

        If (GenericType Is Nothing) Then Exit Sub
        If (String.IsNullOrEmpty(GenericType)) Then Exit Sub

        If (PIName Is Nothing) Then Exit Sub
        If String.IsNullOrEmpty(PIName.Trim) Then Exit Sub

        ocb = New objcb

        ocb.PIName = PIName
        ocb.PIInstance = PIInstance
        ' RaiseGenericEventCB_Real matches entries against Enums.HsEvent.GENERIC, so this stored
        ' value must equal that member for the registration to be found.
        ocb.evtype = 32768
        ' The type is stored trimmed and lower-cased, so later matching ignores case and
        ' surrounding spaces. A value of "*" matches any generic type.
        ocb.GenericType = GenericType.Trim.ToLower

        SyncLock CBObjList.SyncRoot
            Try
                ' Key format: "K" + PIName + ":" + PIInstance + "-" + GENERIC + "-" + type. A
                ' duplicate throws ArgumentException and is swallowed, so the first registration
                ' is kept, unlike RegisterLocalEventCB.
                Call CBObjList.Add("K" & ocb.PIName & ":" & ocb.PIInstance & "-" & Enums.HSEvent.GENERIC.ToString & "-" & ocb.GenericType, ocb)
            Catch ex As ArgumentException
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes a registration by rebuilding exactly the key RegisterGenericEventCB_Real used;
    ''' PIName and PIInstance must be passed as they were at registration, untrimmed.
    ''' </summary>
    Friend Sub UnRegisterGenericEventCB_Real(ByVal GenericType As String, ByVal PIName As String, ByVal PIInstance As String)
        'unregister a Homeseer event for Generic Type callback to a PI name
        '   GenericType - Name of an Event Trigger in a Paired Plug-In .xml Build File  
        '   PIName - name of the PI or subsystem calling this function

        Dim sKey As String

        If String.IsNullOrEmpty(GenericType) Then Exit Sub
        If String.IsNullOrEmpty(GenericType.Trim) Then Exit Sub

        If String.IsNullOrEmpty(PIName) Then Exit Sub
        If String.IsNullOrEmpty(PIName.Trim) Then Exit Sub

        ' Only GenericType is normalised here, matching the register side; a PIName with extra
        ' spaces produces a different key and removes nothing.
        sKey = "K" & PIName & ":" & PIInstance & "-" & Enums.HSEvent.GENERIC.ToString & "-" & GenericType.Trim.ToLower

        If CBObjList Is Nothing Then Exit Sub
        If CBObjList.Count = 0 Then Exit Sub

        SyncLock CBObjList.SyncRoot
            If (CBObjList.ContainsKey(sKey)) Then
                Try
                    CBObjList.Remove(sKey)
                Catch ex As Exception

                End Try
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Checks whether any registration wants this generic type; if so, it forwards the event
    ''' through SetGenericTypeEvent with the type and plug-in name prepended.
    ''' </summary>
    Friend Sub RaiseGenericEventCB_Real(ByVal GenericType As String, ByVal Parms() As Object, ByVal PIName As String)
        ' raise an event of Generic Type for the registered CallBacks in the collection.
        ' The GenericType and PIName are inserted at the front of the array:
        'InParms(0) = GenericType
        'InParms(1) = PIName
        'so the first 2 args are the type of event and the Plug-In name before the user added parameters

        ' GenericType - that .xml trigger name passed to the "NaemGET_TriggerTypeList" .xml offer
        ' PiName - name of the PI or subsystem calling this function

        ' generic type is requred
        Dim ocb As objcb = Nothing
        If (GenericType Is Nothing) Then Exit Sub
        If String.IsNullOrEmpty(GenericType.Trim) Then Exit Sub

        ' if we do not have the PIname then we cannot pass this event
        If (PIName Is Nothing) Then Exit Sub
        If String.IsNullOrEmpty(PIName.Trim) Then Exit Sub

        ' add the generictype and plug-in name to the begining of the parms array
        ' so teh message can find its way to the plaug-in
        Dim InParms() As Object
        ' Builds InParms with two more slots than Parms. For Parms {5, "x"}, InParms becomes
        ' {GenericType, PIName, 5, "x"}; with Parms Nothing it is just the two names.
        Try
            If Parms Is Nothing Then
                ReDim InParms(1)
            Else
                If Parms.Length < 0 Then
                    ReDim InParms(1)
                Else
                    ReDim InParms((UBound(Parms) + 2))
                End If
            End If
            InParms(0) = GenericType
            InParms(1) = PIName
            ' When Parms is Nothing, UBound(InParms) is 1, so this loop does not run and Parms is
            ' never indexed.
            For n = 2 To UBound(InParms)
                InParms(n) = Parms(n - 2)
            Next
        Catch ex As Exception
            Exit Sub
        End Try

        If InParms Is Nothing Then Exit Sub
        If InParms.Length < 2 Then Exit Sub
        If InParms(0) Is Nothing Then Exit Sub
        If InParms(1) Is Nothing Then Exit Sub

        SyncLock CBObjList.SyncRoot
            ' The whole scan runs under CBObjList's lock, and the send happens inside it, so
            ' registrations cannot change while the event is dispatched.
            For CurCB = 0 To CBObjList.Count - 1
                ocb = DirectCast(CBObjList.GetByIndex(CurCB), objcb)
                If Not (ocb Is Nothing) Then
                    ' A registration matches on its exact normalised type or on the wildcard "*".
                    If ocb.evtype = Enums.HsEvent.GENERIC AndAlso (ocb.GenericType = GenericType.Trim.ToLower Or ocb.GenericType.Trim = "*") Then
                        Try
                            ' all generic events come in under this one event type
                            ' filtering is done in the set handler using the parameters passed in
                            Call SetGenericTypeEvent(InParms)
                            ' Stops at the first matching registration, so one raise sends exactly
                            ' one callback no matter how many plug-ins subscribed; subscribers
                            ' filter by the leading parameters.
                            Exit Sub
                        Catch ex As Exception
                        End Try
                    End If
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Shifts the received array right by one and puts the generic event code in slot 0, then sends
    ''' it as an HsEvent.GENERIC callback.
    ''' </summary>
    Public Sub SetGenericTypeEvent(ByVal Parms() As Object)
        ' Parms are the generic type and PI name followed by the added parameters.
        ' See notice in "RaiseGenericEventCB_Real" sub for details.

        ' All generic events come in under this one event type

        ' Some plug-ins may receive this CallBack before they have initialized and created the collection of events

        If Parms Is Nothing Then Exit Sub
        If Parms.Length < 0 Then Exit Sub
        If Parms(0) Is Nothing Then Exit Sub
        If Parms(0).ToString.Trim = "" Then Exit Sub

        Dim ll As Integer

        Dim Parmsnew() As Object
        ' ll is the original element count. For Parms {"mytype", "PI", 5}, ll is 3 and Parmsnew
        ' becomes {32768, "mytype", "PI", 5}.
        ll = UBound(Parms) + 1
        ReDim Parmsnew(ll)
        Try
            Parmsnew(0) = 32768
            For n = 1 To ll
                Parmsnew(n) = Parms(n - 1)
            Next

            ' The check sits inside the Try after the array is built, so a missing interface ends
            ' the call without an error log.
            If hsiface Is Nothing Then Exit Sub

            hsiface.SendEventCallBack(Enums.HsEvent.GENERIC, Parmsnew)
        Catch ex As Exception
            If Not gInShutDown Then WriteMon("Error", "In SetGenericTypeEvent: " & ex.Message, "", 0, "", 0, False, 0, 0)
        End Try
    End Sub

#End Region 'Generic_Event_CB

    ''' <summary>
    ''' Sends a backup callback whose payload is the event code followed by the mode as a plain
    ''' Int32.
    ''' </summary>
    Public Sub BackupChangeEvent(ByVal mode As Enums.eBackupChangeEvent)
        Dim Parms(1) As Object
        Try
            Parms(0) = 512
            Parms(1) = Convert.ToInt32(mode)


            If hsiface Is Nothing Then
                Exit Sub
            End If

            hsiface.SendEventCallBack(Enums.HsEvent.BACKUP, Parms)
        Catch ex As Exception
            If Not gInShutDown Then WriteMon("Error", "In BackupChangeEvent: " & ex.Message, "", 0, "", 0, False, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a setup callback carrying the changed section, key and value as given.
    ''' </summary>
    Public Sub SetSetupChangeEvent(section As String, key As String, value As String)
        Dim Parms(3) As Object
        Try
            Parms(0) = 8192
            Parms(1) = section
            Parms(2) = key
            Parms(3) = value

            If hsiface Is Nothing Then Exit Sub

            hsiface.SendEventCallBack(Enums.HsEvent.SETUP_CHANGE, Parms)
        Catch ex As Exception
            If Not gInShutDown Then WriteMon("Error", "In SetSetupChangeEvent: " & ex.Message, "", 0, "", 0, False, 0, 0)
        End Try


    End Sub

    ''' <summary>
    ''' Sends a config-change callback. The target and action enums are converted to Int32, so
    ''' receivers get plain integers in slots 1 and 4.
    ''' </summary>
    Public Sub SetConfigChangeEvent(ByVal cond_type As Systems.EConfigChangeTarget, ByVal id As Integer, ByVal dev_or_ev_ref As Integer, ByVal DAC As Systems.EConfigChangeAction, ByVal WhatChanged As String)
        Dim Parms(5) As Object
        Try
            Parms(0) = 32
            Parms(1) = Convert.ToInt32(cond_type)
            Parms(2) = id
            Parms(3) = dev_or_ev_ref
            Parms(4) = Convert.ToInt32(DAC)
            Parms(5) = WhatChanged

            If hsiface Is Nothing Then
                Exit Sub
            End If

            hsiface.SendEventCallBack(Enums.HsEvent.CONFIG_CHANGE, Parms)

        Catch ex As Exception
            If Not gInShutDown Then WriteMon("Error", "In SetConfigChangeEvent: " & ex.Message, "", 0, "", 0, False, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a string-change callback carrying the device address, the new string and the device
    ''' ref.
    ''' </summary>
    Public Sub SetStringChangeEvent(ByRef dv As Scheduler.Classes.DeviceClass, ByVal strval As String)
        Dim Parms(3) As Object
        Try
            Parms(0) = 64
            ' A failure reading the address falls back to "", but a Nothing dv still throws at
            ' HSRef below and is logged by the outer catch.
            Try
                Parms(1) = dv.HSAddress
            Catch ex As Exception
                Parms(1) = ""
            End Try
            Parms(2) = strval
            Parms(3) = dv.HSRef

            If hsiface Is Nothing Then Exit Sub

            hsiface.SendEventCallBack(Enums.HsEvent.STRING_CHANGE, Parms)

        Catch ex As Exception
            If Not gInShutDown Then WriteMon("Error", "In SetStringChangeEvent: " & ex.Message, "", 0, "", 0, False, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a speaker-connection callback with host, instance, connection status and IP address in
    ''' that order.
    ''' </summary>
    Public Sub SetSpeakerConnectEvent(ByVal host As String, ByVal instance As String, ByVal cStatus As Short, ByVal IPAddr As String)
        Dim Parms(4) As Object
        Try
            Parms(0) = 128
            Parms(1) = host
            Parms(2) = instance
            Parms(3) = cStatus
            Parms(4) = IPAddr

            If hsiface Is Nothing Then Exit Sub

            hsiface.SendEventCallBack(Enums.HsEvent.SPEAKER_CONNECT, Parms)

        Catch ex As Exception
            If Not gInShutDown Then WriteMon("Error", "In SetSpeakerConnectEvent: " & ex.Message, "", 0, "", 0, False, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Sends a voice-recognition callback; an empty recognised phrase is dropped, and a missing
    ''' host is sent as "".
    ''' </summary>
    Public Sub SetVoiceRecChange(ByVal VR As String, ByVal Host As String)
        If StringIsNullOrEmpty(VR) Then Exit Sub
        If String.IsNullOrEmpty(Host) Then Host = ""

        Dim Parms(2) As Object
        Try
            Parms(0) = 4096
            Parms(1) = VR
            Parms(2) = Host

            If hsiface Is Nothing Then Exit Sub

            hsiface.SendEventCallBack(Enums.HsEvent.VOICE_REC, Parms)

        Catch ex As Exception
            If Not gInShutDown Then WriteMon("Error", "In SetVoiceRecChange: " & ex.Message, "", 0, "", 0, False, 0, 0)
        End Try
    End Sub


    ''' <summary>
    ''' Rounds a value to the decimal places of the device's status range pair so callbacks match
    ''' what the device displays.
    ''' </summary>
    Public Function SetDecPlacesForDouble(ByVal dvref As Integer, ByVal dval As Double) As Double
        Dim dv As Scheduler.Classes.DeviceClass
        Dim i As Integer

        Try
            ' An unknown ref, or an entry that is not a DeviceClass, lands in the catch and leaves
            ' the value unrounded.
            dv = DirectCast(DeviceListSync("K" & dvref.ToString), Scheduler.Classes.DeviceClass)
        Catch ex As Exception
            dv = Nothing
        End Try
        If dv Is Nothing Then
            Return dval
        Else
            ' Without a status pair, values round to 3 places. Math.Round uses banker's rounding
            ' here, so 21.4567 gives 21.457 and 2.0005 gives 2.0.
            i = 3 ' default ...
            If dv.VSPairs IsNot Nothing AndAlso dv.VSPairs.Count > 0 Then
                Dim pair As VSVGPairs.VSPair
                For Each pair In dv.VSPairs.GetAllPairs
                    ' Only the first pair used for status decides. A range pair supplies its
                    ' decimal count; any other pair type returns the value unchanged.
                    If pair.ControlStatus = ePairStatusControl.Both Or pair.ControlStatus = ePairStatusControl.Status Then
                        If pair.PairType = VSVGPairs.VSVGPairType.Range Then
                            i = pair.RangeStatusDecimals()
                            Exit For
                        Else
                            Return dval
                        End If
                    End If
                Next
            End If
            Return Math.Round(dval, i)
        End If
    End Function

    ' utility provided to plug-ins to notify they have a device change
    Public Sub SetValueStringChangeRunScript(ByRef dv As Scheduler.Classes.DeviceClass, ByVal new_value As Double, ByVal old_value As Double)
        ' Unlike the other senders there is no Try here, so exceptions reach the caller, and slot
        ' 0 holds the device code rather than a numeric event code.
        If dv Is Nothing Then Return
        Dim Parms(4) As Object
        Parms(0) = dv.HSCode
        Parms(1) = dv.HSAddress
        Parms(2) = new_value
        Parms(3) = old_value
        Parms(4) = dv.HSRef

        If hsiface Is Nothing Then Exit Sub

        hsiface.SendEventCallBack(Enums.HsEvent.RUN_SCRIPT_SPECIAL, Parms)

    End Sub


    ''' <summary>
    ''' Sends a value-change callback with old and new values rounded per SetDecPlacesForDouble;
    ''' each rounding does its own device lookup by ref.
    ''' </summary>
    Public Sub SetValueChange(ByRef dv As Scheduler.Classes.DeviceClass, ByVal new_value As Double, ByVal old_value As Double)
        If dv Is Nothing Then Return
        Dim Parms(4) As Object
        Try
            Parms(0) = 1024
            Parms(1) = dv.HSAddress

            ' A device whose status range shows 1 decimal reports 21.46 as 21.5 in this slot.
            Parms(2) = SetDecPlacesForDouble(dv.HSRef, new_value)
            Parms(3) = SetDecPlacesForDouble(dv.HSRef, old_value)
            Parms(4) = dv.HSRef

            If hsiface Is Nothing Then Exit Sub

            hsiface.SendEventCallBack(Enums.HsEvent.VALUE_CHANGE, Parms)

        Catch ex As Exception
            If Not gInShutDown Then WriteMon("Error", "In SetValueChange: " & ex.Message, "", 0, "", 0, False, 0, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Same payload layout and rounding as SetValueChange, but sent as a VALUE_SET callback with
    ''' its own code in slot 0.
    ''' </summary>
    Public Sub SetValueSet(ByRef dv As Scheduler.Classes.DeviceClass, ByVal new_value As Double, ByVal old_value As Double)
        If dv Is Nothing Then Return
        Dim Parms(4) As Object
        Try
            Parms(0) = 2048
            Parms(1) = dv.HSAddress

            Parms(2) = SetDecPlacesForDouble(dv.HSRef, new_value)
            Parms(3) = SetDecPlacesForDouble(dv.HSRef, old_value)
            Parms(4) = dv.HSRef

            If hsiface Is Nothing Then Exit Sub

            hsiface.SendEventCallBack(Enums.HsEvent.VALUE_SET, Parms)

        Catch ex As Exception
            If Not gInShutDown Then WriteMon("Error", "In SetValueChange: " & ex.Message, "", 0, "", 0, False, 0, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Sends a log callback; null text arguments become "" so every string slot holds a value.
    ''' </summary>
    Public Sub SetLogEvent(ByVal log_date_time As Date, ByVal log_class As String, ByVal log_data As String, ByVal color As String, ByVal Pri As Integer, ByVal sFrom As String, ByVal ErrorCode As Integer)
        Dim Parms(8) As Object
        Try
            If log_class Is Nothing Then
                log_class = ""
            End If
            If log_data Is Nothing Then
                log_data = ""
            End If
            If color Is Nothing Then
                color = ""
            End If
            If sFrom Is Nothing Then
                sFrom = ""
            End If
            Parms(0) = 2
            ' The timestamp goes out twice: as text in slot 1 and as the original Date in slot 8.
            Parms(1) = log_date_time.ToString
            Parms(2) = log_class
            Parms(3) = log_data
            Parms(4) = color
            Parms(5) = Pri
            Parms(6) = sFrom
            Parms(7) = ErrorCode
            Parms(8) = log_date_time

            If hsiface Is Nothing Then Exit Sub

            hsiface.SendEventCallBack(Enums.HsEvent.LOG, Parms)

        Catch ex As Exception
            ' This error path writes to the console rather than calling WriteMon.
            If Not gInShutDown Then System.Console.WriteLine("Error In SetLogEvent: " & ex.Message, "", 0, "", 0, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sends an audio start or stop callback for a device on a given host and instance.
    ''' </summary>
    Public Sub SetAudioEvent(ByVal started As Boolean, ByVal device As Integer, ByVal host As String, ByVal instance As String)
        Dim Parms(4) As Object
        Try
            Parms(0) = 8
            Parms(1) = started
            Parms(2) = device
            Parms(3) = host
            Parms(4) = instance

            If hsiface Is Nothing Then
                Exit Sub
            End If

            hsiface.SendEventCallBack(Enums.HsEvent.AUDIO, Parms)
        Catch ex As Exception
            If Not gInShutDown Then WriteMon("Error", "In SetAudioEvent: " & ex.Message, "", 0, "", 0, False, 0, 0)
        End Try
    End Sub

End Module
End Namespace
