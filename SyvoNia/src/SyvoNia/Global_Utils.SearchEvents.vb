' Searches the scheduler's events for a piece of text, and provides small helpers for
' comma-separated lists and for IPv4 and IPv6 subnet checks. SearchEvents walks each event and
' tests its group, name and note, plus the text fields of selected trigger and action types,
' through SearchUtil. Each matching field is recorded as a label in a SearchResult through
' SearchWhereFrom, and device actions are handed on to SearchDevices. Matches come back in a
' SortedList keyed by group, name and event reference. FixSubnet turns a partial dotted address
' into a network address and prefix length, and SameSubnet compares two addresses bit by bit over
' such a prefix.
Imports System.Web
Imports Scheduler
Imports HomeSeerAPI

Namespace SyvoNia
Partial Module Global_Utils

    ''' <summary>Searches all events for text</summary>
    Public Function SearchEvents(ByVal LookFor As String, Optional ByVal CaseSensitive As Boolean = False, Optional ByVal RegExpression As Boolean = False) As SortedList
        ' Every return path hands back this list, so callers get an empty or partly filled list on
        ' empty input or failure, never Nothing.
        Dim SearchResults As New SortedList
        ' A null or whitespace-only search text finds nothing. SearchUtil would reject it for
        ' every field anyway, so this only saves walking the events.
        If LookFor Is Nothing OrElse LookFor.Trim = "" Then
            Return SearchResults
        End If

        Dim ev As Scheduler.Classes.EventClass = Nothing
        ' Reused for each device looked up from device actions further down.
        Dim d As Classes.DeviceClass = Nothing
        ' Result key, rebuilt for each event from its group, name and reference.
        Dim i As String = "" ' the key

        Try
            Dim EventsCol As List(Of Scheduler.Classes.EventClass) = EventManager.GetEvents("All Groups", "All Types")
            ' A null or empty event list gives an empty result.
            If EventsCol Is Nothing Then Return SearchResults
            If EventsCol.Count < 1 Then Return SearchResults

            For Each ev In EventsCol
                If ev Is Nothing Then Continue For

                ' One result per event. Its WhereFrom collects a label for each field that
                ' matched, and the event is added only if at least one label was recorded.
                Dim sr As New SearchResult
                ' A null group or name is replaced by an empty string on the event object in the
                ' list, so the key below can be built and SearchUtil always gets a string.
                If ev.EvGroup.Group Is Nothing Then ev.EvGroup.Group = ""
                If ev.Name Is Nothing Then ev.Name = ""
                ' Example: group "Lights", name "Porch On" and reference 42 give the key
                ' "Lights_Porch On_42". The SortedList orders results by this text, so they come
                ' out grouped by group and then name.
                i = ev.EvGroup.Group & "_" & ev.Name & "_" & ev.evRef.ToString

                ' things that would not normally show in an event's description (there for clarity of search result)
                If SearchUtil(LookFor, ev.EvGroup.Group, CaseSensitive, RegExpression) Then SearchWhereFrom(sr, "Group, ")
                ' IOMisc is matched as plain event text, like the group, name and note around it;
                ' each label is added at most once per event.
                If SearchUtil(LookFor, ev.IOMisc, CaseSensitive, RegExpression) Then SearchWhereFrom(sr, "IOMisc, ")
                If SearchUtil(LookFor, ev.Name, CaseSensitive, RegExpression) Then SearchWhereFrom(sr, "Name, ")
                If SearchUtil(LookFor, ev.UserNote, CaseSensitive, RegExpression) Then SearchWhereFrom(sr, "Note, ")

                ' check Triggers
                Dim ts As Classes.EvTrig_BASE() = ev.Triggers.GetAll
                Dim t As Classes.EvTrig_BASE = Nothing
                If Not ts Is Nothing AndAlso ts.Count >= 1 Then
                    ' Each trigger is examined. Trigger types with no body, or whose body only
                    ' casts, add no label.
                    For Each t In ts
                        ' check the stuff that may be specific for a trigger
                        Select Case t.TriggerType
                            ' Each case casts to the class named for its TriggerType. These casts
                            ' have no local Try, so a trigger whose class does not fit its type
                            ' ends the whole scan in the outer handler.
                            Case Classes.TRIGGER_TYPE.CONTROL
                            Case Classes.TRIGGER_TYPE.X10
                            Case Classes.TRIGGER_TYPE.dDEVICE
                            Case Classes.TRIGGER_TYPE.INTERFACE
                            Case Classes.TRIGGER_TYPE.THERMOSTAT
                            Case Classes.TRIGGER_TYPE.COUNTER
                                Dim tt As Classes.EvTrig_COUNTER = CType(t, Classes.EvTrig_COUNTER)
                                If SearchUtil(LookFor, tt.CounterName, CaseSensitive, RegExpression) Then
                                    SearchWhereFrom(sr, "Trigger Counter Name, ")
                                End If
                            Case Classes.TRIGGER_TYPE.TIMER
                                Dim tt As Classes.EvTrig_TIMER = CType(t, Classes.EvTrig_TIMER)
                                If SearchUtil(LookFor, tt.TimerName, CaseSensitive, RegExpression) Then
                                    SearchWhereFrom(sr, "Trigger Timer Name, ")
                                End If
                            Case Classes.TRIGGER_TYPE.TIME
                                Dim tt As Classes.EvTrig_TIME = CType(t, Classes.EvTrig_TIME)
                                If SearchUtil(LookFor, tt.ev_time, CaseSensitive, RegExpression) Then
                                    SearchWhereFrom(sr, "Time, ")
                                End If
                            Case Classes.TRIGGER_TYPE.RECURRING
                                Dim tt As Classes.EvTrig_RECURRING = CType(t, Classes.EvTrig_RECURRING)
                                ' don't do anything with it, but this could incorporate some items specific to this trigger type
                            Case Classes.TRIGGER_TYPE.PLUGIN_TRIGGER
                                Dim tt As Classes.EvTrig_PLUGIN = CType(t, Classes.EvTrig_PLUGIN)
                                ' don't do anything with it, but this could incorporate some items specific to this trigger type
                            Case Classes.TRIGGER_TYPE.VOICE_RECOGNITION
                                Dim tt As Classes.EvTrig_VOICE_REC = CType(t, Classes.EvTrig_VOICE_REC)
                                If SearchUtil(LookFor, tt.VoiceCommand, CaseSensitive, RegExpression) Then
                                    SearchWhereFrom(sr, "Voice Cmd, ")
                                End If
                        End Select
                    Next
                Else
                    ' An event with no triggers has no trigger fields to check. Any group, name or
                    ' note match already recorded for it is kept, as for an event with no actions.
                End If

                '  - Check Actions
                Dim as_x As Classes.EvAct_BASE() = ev.GetAllEventActionsForSearch
                Dim a As Classes.EvAct_BASE = Nothing
                ' Null actions are skipped. Unlike the trigger casts, each action cast below sits
                ' in its own Try, so a failed cast only skips that action.
                If Not as_x Is Nothing AndAlso as_x.Count > 0 Then
                    For Each a In as_x
                        If a Is Nothing Then Continue For
                        Select Case a.Action_Type
                            ' Action types listed without a body have no searched field and add no
                            ' label.
                            Case Scheduler.Classes.ACTION_TYPE.AUDIO_RECORD
                            Case Scheduler.Classes.ACTION_TYPE.DMX
                            Case Scheduler.Classes.ACTION_TYPE.HTTP_URL
                            Case Scheduler.Classes.ACTION_TYPE.IR
                            Case Scheduler.Classes.ACTION_TYPE.LOG_EVENT
                            Case Scheduler.Classes.ACTION_TYPE.SET_VOLUME
                            Case Scheduler.Classes.ACTION_TYPE.WOL
                            Case Scheduler.Classes.ACTION_TYPE.device
                                ' Device actions are matched by searching the referenced devices
                                ' rather than fields of the action itself.
                                Dim at As Classes.EvACT_DEVICE = Nothing
                                Try
                                    at = CType(a, Classes.EvACT_DEVICE)
                                Catch ex As Exception
                                    at = Nothing
                                End Try
                                If Not at Is Nothing Then
                                    ' Any failure while collecting or searching devices is
                                    ' swallowed, so the remaining actions of this event are still
                                    ' checked.
                                    Try
                                        ' search this devices for this action
                                        Dim DevRefList As Integer() = Nothing
                                        Dim da As Classes.EvACT_DEVICE.clsDevAction = Nothing
                                        Dim da_all As Classes.EvACT_DEVICE.clsDevAction() = Nothing
                                        ' Collects the device reference of every sub-action,
                                        ' ignoring null entries and references below 1.
                                        da_all = at.DVGetAll
                                        If Not da_all Is Nothing AndAlso da_all.Count > 0 Then
                                            Dim DevRefs As New List(Of Integer)
                                            For Each da In da_all
                                                If da Is Nothing Then Continue For
                                                If da.dvRef < 1 Then Continue For
                                                Try
                                                    DevRefs.Add(da.dvRef)
                                                Catch ex As Exception
                                                End Try
                                            Next
                                            DevRefList = DevRefs.ToArray
                                        End If

                                        ' Each referenced device is searched in full. Any hit
                                        ' gives this event a single "Device Action" label, however
                                        ' many devices matched.
                                        If Not DevRefList Is Nothing AndAlso DevRefList.Count > 0 Then
                                            For Each m As Integer In DevRefList
                                                If m < 1 Then Continue For
                                                d = Nothing
                                                ' this is a device
                                                Try
                                                    ' Devices are looked up by the letter K followed by
                                                    ' the reference, so reference 17 uses the key "K17".
                                                    ' A failed lookup or cast leaves d as Nothing and
                                                    ' that device is skipped.
                                                    d = CType(DeviceListSync.Item("K" & m.ToString), Classes.DeviceClass)
                                                Catch ex As Exception
                                                    d = Nothing
                                                End Try
                                                If Not d Is Nothing Then ' this should always be true
                                                    ' Only whether SearchDevices returned any entries is
                                                    ' used. Its individual results are not merged into
                                                    ' this event's list.
                                                    Dim NewSearchResults As SortedList = SearchDevices(LookFor, CaseSensitive, RegExpression, d)
                                                    If NewSearchResults.Count > 0 Then
                                                        SearchWhereFrom(sr, "Device Action, ")
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                            Case Scheduler.Classes.ACTION_TYPE.launch_app
                                Dim at As Classes.EvACT_LAUNCH = Nothing
                                Try
                                    at = CType(a, Classes.EvACT_LAUNCH)
                                Catch ex As Exception
                                    at = Nothing
                                End Try
                                If Not at Is Nothing Then
                                    ' The application and its parameters are matched and labelled
                                    ' separately, so one action can show both labels.
                                    If SearchUtil(LookFor, at.launch_application, CaseSensitive, RegExpression) Then
                                        SearchWhereFrom(sr, "Launch App, ")
                                    End If
                                    If SearchUtil(LookFor, at.launch_application_params, CaseSensitive, RegExpression) Then
                                        SearchWhereFrom(sr, "Launch App Params, ")
                                    End If
                                End If
                            Case Scheduler.Classes.ACTION_TYPE.Sound_Volume_Change_Master
                                Dim at As Classes.EvACT_CHANGE_AUDIO = Nothing
                                Try
                                    at = CType(a, Classes.EvACT_CHANGE_AUDIO)
                                Catch ex As Exception
                                    at = Nothing
                                End Try
                                If Not at Is Nothing Then
                                    ' nothing to search
                                End If

                            Case Scheduler.Classes.ACTION_TYPE.plugin
                                Dim at As Classes.EvACT_PLUGIN = Nothing
                                Try
                                    at = CType(a, Classes.EvACT_PLUGIN)
                                Catch ex As Exception
                                    at = Nothing
                                End Try
                                If Not at Is Nothing Then
                                    ' nothing to search
                                End If
                            Case Scheduler.Classes.ACTION_TYPE.Script
                                Dim at As Classes.EvACT_SCRIPT = Nothing
                                Try
                                    at = CType(a, Classes.EvACT_SCRIPT)
                                Catch ex As Exception
                                    at = Nothing
                                End Try
                                If Not at Is Nothing Then
                                    If SearchUtil(LookFor, at.Script, CaseSensitive, RegExpression) Then
                                        SearchWhereFrom(sr, "Script Name, ")
                                    End If
                                End If
                            Case Scheduler.Classes.ACTION_TYPE.send_email
                                Dim at As Classes.EvACT_SEND_EMAIL = Nothing
                                Try
                                    at = CType(a, Classes.EvACT_SEND_EMAIL)
                                Catch ex As Exception
                                    at = Nothing
                                End Try
                                If Not at Is Nothing Then
                                    ' Subject, body and recipient are each tested, so one email
                                    ' action can add up to three labels.
                                    If SearchUtil(LookFor, at.email_subject, CaseSensitive, RegExpression) Then
                                        SearchWhereFrom(sr, "EMail Subject, ")
                                    End If
                                    If SearchUtil(LookFor, at.email_body, CaseSensitive, RegExpression) Then
                                        SearchWhereFrom(sr, "EMail Body, ")
                                    End If
                                    If SearchUtil(LookFor, at.email_to, CaseSensitive, RegExpression) Then
                                        SearchWhereFrom(sr, "EMail To, ")
                                    End If
                                End If
                            Case Scheduler.Classes.ACTION_TYPE.speak
                                Dim at As Classes.EvACT_SPEAK = Nothing
                                Try
                                    at = CType(a, Classes.EvACT_SPEAK)
                                Catch ex As Exception
                                    at = Nothing
                                End Try
                                If Not at Is Nothing Then
                                    If SearchUtil(LookFor, at.speak_string, CaseSensitive, RegExpression) Then
                                        SearchWhereFrom(sr, "Speak Text, ")
                                    End If
                                End If
                            Case Scheduler.Classes.ACTION_TYPE.wav
                                Dim at As Classes.EvACT_PLAYAUDIOFILE = Nothing
                                Try
                                    at = CType(a, Classes.EvACT_PLAYAUDIOFILE)
                                Catch ex As Exception
                                    at = Nothing
                                End Try
                                If Not at Is Nothing Then
                                    ' nothing to search
                                End If

                            Case Scheduler.Classes.ACTION_TYPE.counter
                                Dim at As Classes.EvACT_COUNTER = Nothing
                                Try
                                    at = CType(a, Classes.EvACT_COUNTER)
                                Catch ex As Exception
                                    at = Nothing
                                End Try
                                If Not at Is Nothing Then
                                    If SearchUtil(LookFor, at.CounterName, CaseSensitive, RegExpression) Then
                                        SearchWhereFrom(sr, "Counter Name, ")
                                    End If
                                    ' The counter action is searched in its text form, so the
                                    ' search text can match the kind of action as well as the
                                    ' counter's name.
                                    If SearchUtil(LookFor, at.CounterAction.ToString, CaseSensitive, RegExpression) Then
                                        SearchWhereFrom(sr, "Counter Action Type, ")
                                    End If
                                End If
                            Case Scheduler.Classes.ACTION_TYPE.event_control
                                Dim at As Classes.EvACT_CANCEL_EVENT = Nothing
                                Try
                                    at = CType(a, Classes.EvACT_CANCEL_EVENT)
                                Catch ex As Exception
                                    at = Nothing
                                End Try
                                If Not at Is Nothing Then
                                    ' nothing to search 
                                End If

                            Case Scheduler.Classes.ACTION_TYPE.delete_device
                                Dim at As Classes.EvACT_REM_DEL_DEVICE = Nothing
                                Try
                                    at = CType(a, Classes.EvACT_REM_DEL_DEVICE)
                                Catch ex As Exception
                                    at = Nothing
                                End Try
                                If Not at Is Nothing Then
                                    ' nothing to search for
                                End If

                            Case Scheduler.Classes.ACTION_TYPE.timer
                                Dim at As Classes.EvACT_TIMER = Nothing
                                Try
                                    at = CType(a, Classes.EvACT_TIMER)
                                Catch ex As Exception
                                    at = Nothing
                                End Try
                                If Not at Is Nothing Then
                                    If SearchUtil(LookFor, at.TimerName, CaseSensitive, RegExpression) Then
                                        SearchWhereFrom(sr, "Timer Name, ")
                                    End If
                                    ' As with counters, the timer name and the text form of the
                                    ' timer action are matched and labelled separately.
                                    If SearchUtil(LookFor, at.TimerAction.ToString, CaseSensitive, RegExpression) Then
                                        SearchWhereFrom(sr, "Timer Action Type, ")
                                    End If
                                End If
                        End Select
                    Next
                End If

                ' get the Global Conditions (IF's, ORs, ANDS...) now
                ' Not actually used in this function, or for a check of event data?
                Dim GblConds As Scheduler.Classes.clsTriggersInEvent = Nothing
                If Not ev.EvGroup Is Nothing AndAlso Not ev.EvGroup.GlobalConditions Is Nothing Then
                    GblConds = ev.EvGroup.GlobalConditions
                    Dim cnt As Integer = ev.EvGroup.GlobalConditions.Count()
                End If

                ' Every label ends in ", ", so the last separator is trimmed: "Name, Note, "
                ' becomes "Name, Note".
                If sr.WhereFrom.EndsWith(", ") Then
                    sr.WhereFrom = sr.WhereFrom.Substring(0, sr.WhereFrom.Length - 2)
                End If
                ' An event with no label matched nothing and is left out of the results.
                If sr.WhereFrom.Trim = "" Then Continue For
                ' add
                Try
                    ' The result keeps a reference to the event, so callers can reach the event
                    ' from the match.
                    sr.ev = ev
                    ' SortedList.Add throws on a key that is already present. That exception is
                    ' swallowed, so only the first event with a given key text is kept.
                    SearchResults.Add(i, sr)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            ' An exception not handled locally ends the scan. It is logged, and the matches
            ' gathered so far are returned.
            WriteMon("Error", "Exception processing devices in SearchDevices (" & Erl.ToString & "): " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return SearchResults
        End Try

        Return SearchResults
    End Function

    ''' <summary>Adds a field label ("Name, ") to the places a search result was found in, once each.</summary>
    Private Sub SearchWhereFrom(ByVal sr As SearchResult, ByVal where As String)
        ' A label already present is not added again, so several matching triggers of one type
        ' still show that label once.
        If Not sr.WhereFrom.Contains(where) Then sr.WhereFrom &= where
    End Sub

    ''' <summary>For searching functions that may be searched without knowing if content is regExpression, CaseSensitive or 
    ''' not.  Thus, we ensure that regEx, if present, correctly matches regardless of CaseSensitive.</summary>
    Private Function SearchUtil(ByVal LookFor As String, ByVal LookIn As String, Optional ByVal CaseSensitive As Boolean = False, Optional ByVal RegExpression As Boolean = False) As Boolean
        ' A new RegexOptions is the enum's zero value, None; both branches below replace it.
        Dim rgOptions As New System.Text.RegularExpressions.RegexOptions
        ' Null or whitespace-only text on either side never matches, so callers can pass event
        ' fields that may be empty without checking them first.
        If LookFor Is Nothing Then Return False
        If LookIn Is Nothing Then Return False
        If LookFor.Trim = "" Then Return False
        If LookIn.Trim = "" Then Return False

        If CaseSensitive = True Then
            rgOptions = Text.RegularExpressions.RegexOptions.None
        Else
            rgOptions = Text.RegularExpressions.RegexOptions.IgnoreCase
        End If

        ' In regex mode the pattern is used untrimmed, and case sensitivity comes only from the
        ' options. An invalid pattern throws while the Regex is built and counts as no match.
        If RegExpression = True Then
            Try
                Dim rg As New System.Text.RegularExpressions.Regex(LookFor, rgOptions)
                Return rg.IsMatch(LookIn)
            Catch ex As Exception
                Return False
            End Try
        Else ' regular string search
            ' Plain search trims the search text but not the text searched. Case-insensitive mode
            ' lowercases both sides, so "  porch " finds "Porch On".
            If CaseSensitive = True Then
                If LookIn.Contains(LookFor.Trim) = True Then
                    Return True
                End If
            Else
                If (LookIn.ToLower.Contains(LookFor.Trim.ToLower) = True) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns 1 when str_name, trimmed, equals one trimmed item of str_list, and 0 otherwise. Null
    ''' or empty input and any exception give 0. Example: the list "a, b ,c" with name "b" gives 1,
    ''' but name "b,c" gives 0 because items are compared one at a time.
    ''' </summary>
    Public Function SearchList(ByVal str_list As String, ByVal str_name As String) As Integer 'returns 1 if in list. 0 if not.
        If String.IsNullOrEmpty(str_list) Then Return 0
        If String.IsNullOrEmpty(str_name) Then Return 0

        Try
            Dim mlist() As String, key As Integer
            mlist = str_list.Split(",")
            For key = 0 To UBound(mlist)
                If (mlist(key).Trim = str_name.Trim) Then ' We found the list
                    Return 1
                End If
            Next
            Return 0
        Catch ex As Exception
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Replaces every item exactly equal to str_search, then rebuilds the list with commas and
    ''' drops empty items. Example: "a,b,,c" with search "b" and replacement "" gives "a,c". A null
    ''' list makes Split throw, and the handler returns that same Nothing.
    ''' </summary>
    Public Function ReplaceInList(ByVal str_list As String, ByVal str_search As String, ByVal str_replace As String) As String

        Dim nList As String = ""
        Dim items() As String, key As Integer
        Try
            items = str_list.Split(",")
            For key = 0 To UBound(items)
                ' The comparison is exact and untrimmed, so in "a, b" the item " b" does not match
                ' a search for "b".
                If (items(key) = str_search) Then ' We found the list
                    items(key) = str_replace
                End If
            Next
            ' Empty items, whether original or produced by an empty replacement, are left out, so
            ' the result has no doubled, leading or trailing commas.
            For key = 0 To UBound(items)
                If (items(key) <> "") Then
                    If nList = "" Then
                        nList = items(key)
                    Else
                        nList = nList & "," & items(key)
                    End If
                End If
            Next
        Catch ex As Exception
            Return str_list
        End Try

        Return nList
    End Function

    Public Function FixSubnet(ByRef AddressIn As String) As Array
        Dim Pattern As Short
        ' Return value is a two-element array with the
        ' first element being the network address (e.g. 192.168.1.0)
        ' and the second being the prefix length in bits (8, 16, 24 or 32)
        Dim DefaultValue(1) As Object
        Dim parts As String()
        Try
            DefaultValue(0) = "0.0.0.0"
            DefaultValue(1) = 32
            Dim RetValue(1) As Object
            ' error checking
            If (AddressIn Is Nothing) OrElse (AddressIn = "") OrElse AddressIn.Contains(":") Then
                Return DefaultValue
            End If
            If AddressIn.Contains("/") Then
                Return DefaultValue
            End If

            parts = Split(AddressIn, ".")
            'convert to num
            For Pattern = 0 To UBound(parts)
                ' Val reads the leading number of each part, so " 01 " becomes "1" and a
                ' non-numeric or empty part becomes "0". A value too large for Int32 makes Convert
                ' throw into the handler below.
                parts(Pattern) = Convert.ToInt32(Val(parts(Pattern).Trim)).ToString
            Next
            ' UBound is the part count minus one, so case 3 means four parts.
            Select Case UBound(parts)
                Case 3
                    RetValue(0) = Join(parts, ".")
                    ' see if this is one of those addresses that actually stands for a whole subnet
                    If parts(3) = "0" Or parts(3) = "255" Then ' special one
                        RetValue(1) = 24
                    Else
                        'single host address
                        RetValue(1) = 32
                    End If
                Case 2
                    RetValue(0) = Join(parts, ".") & ".0"
                    RetValue(1) = 24
                Case 1
                    RetValue(0) = Join(parts, ".") & ".0.0"
                    RetValue(1) = 16
                Case 0
                    RetValue(0) = parts(0) & ".0.0.0"
                    RetValue(1) = 8
                Case Else
                    Return DefaultValue
            End Select
            Dim strAddressToValidate As String = RetValue(0)
            Dim objAddress As System.Net.IPAddress = Nothing
            ' TryParse is used only as a check. The value returned is the built text, not the
            ' parsed address.
            If System.Net.IPAddress.TryParse(strAddressToValidate, objAddress) Then
                Return RetValue
            End If
            Return DefaultValue
        Catch ex As Exception
            ' Failures are logged, and the default is returned so callers always get a two-element
            ' array.
            WriteMon("Error", "Exception in FixSubnet (" & Erl.ToString & "):" & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return DefaultValue
        End Try
    End Function

    ''' <summary>Compares two addresses and returns true if they have the same first 'prefix' bits.</summary>
    Public Function SameSubnet(ByVal LocalAddress As String, ByVal IPPrefix As Integer,
                               ByVal RemoteAddress As String) As Boolean
        ' Both addresses must parse and the prefix must be positive, so a prefix of 0 returns
        ' False rather than matching everything.
        Try
            'Convert the local and remote addresses to IPAddress objects
            Dim LocalIPAddress As System.Net.IPAddress = Nothing
            Dim RemoteIPAddress As System.Net.IPAddress = Nothing

            If IsNothing(LocalAddress) OrElse (Not System.Net.IPAddress.TryParse(LocalAddress, LocalIPAddress)) Then
                Return False
            End If
            If IsNothing(RemoteAddress) OrElse (Not System.Net.IPAddress.TryParse(RemoteAddress, RemoteIPAddress)) Then
                Return False
            End If
            If IsNothing(IPPrefix) OrElse (IPPrefix <= 0) Then
                Return False
            End If

            ' A loopback remote address counts as the same subnet for any local address and any
            ' prefix.
            If RemoteIPAddress.Equals(System.Net.IPAddress.Loopback) _
            Or RemoteIPAddress.Equals(System.Net.IPAddress.IPv6Loopback) Then
                Return True
            End If

            If LocalIPAddress.AddressFamily <> RemoteIPAddress.AddressFamily Then
                ' type mismatch, no way they are the same (haed problems with 169.x.x.x addys
                Return False
            End If

            ' How many bits in an address for the remote type.
            Dim ipLength As Integer
            ' The bit length comes from the remote family; both families are equal at this point,
            ' so it fits both addresses.
            If RemoteIPAddress.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                ipLength = 32
            ElseIf RemoteIPAddress.AddressFamily = System.Net.Sockets.AddressFamily.InterNetworkV6 Then
                ipLength = 128
            Else
                Return False
            End If

            ' Verify that the prefix makes sense
            If (IPPrefix > ipLength) Or (IPPrefix < 0) Then
                Return False
            End If

            'Make a prefix BitArray
            Dim SubnetMask = New BitArray(ipLength, False)
            ' Entries follow the address bit order, lowest bit of each byte first, so the top
            ' IPPrefix bits of the address are set. For example, prefix 24 on IPv4 gives 24 True
            ' entries then 8 False.
            For k As Integer = 0 To ipLength - 1
                ' Example for prefix 26: bytes 0 to 2 are fully set, and in byte 3 only entries 31
                ' and 30 are set. Those are the two highest bits of the last octet, giving the
                ' mask 255.255.255.192.
                SubnetMask(k) = ((k \ 8) * 8 + 7 - (k Mod 8)) < IPPrefix
            Next

            ' Get Bit Arrays for the local and target address
            Dim lhs As BitArray = New BitArray(LocalIPAddress.GetAddressBytes())
            ' BitArray.And requires equal lengths. The address bytes give 32 or 128 bits, and
            ' setting Length keeps both arrays at the mask's size.
            lhs.Length = ipLength
            Dim rhs As BitArray = New BitArray(RemoteIPAddress.GetAddressBytes())
            rhs.Length = ipLength

            ' Mask the local and target addres to be sure the prefix bits match/return (0 needed to change e.g. 192.168.5.46/26 to 192.168.5.0)
            Dim ipNetwork1 As BitArray = lhs.And(SubnetMask)
            Dim ipNetwork2 As BitArray = rhs.And(SubnetMask)

            ' Iterate over each byte. Note that the rhs byte array should have the
            ' same length of the ipNetwork arrays since they are masked.
            For i As Integer = 0 To RemoteIPAddress.GetAddressBytes.Length - 1
                ' Walks each byte from its highest bit down, in address order. Bits inside the
                ' prefix must be equal, and the first bit outside it ends the walk with True.
                ' Example with /26: last octets 46 (00101110) and 70 (01000110) differ in the
                ' second bit, so the result is False. With /24 the walk returns True at that
                ' octet's first bit.
                For j As Integer = i * 8 + 7 To i * 8 Step -1
                    If SubnetMask(j) Then
                        If ipNetwork1(j) = ipNetwork2(j) Then
                            Continue For
                        Else
                            Return False
                        End If
                    Else
                        Return True
                    End If
                Next
            Next
            ' Reached only when the prefix covers every bit, such as /32 on IPv4, and all bits
            ' matched.
            Return True
        Catch ex As Exception
            ' Unexpected errors are logged and reported as different subnets.
            WriteMon("Error", "In SameSubnet: " & ex.Message & " Line: " & Err().Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try
    End Function
End Module
End Namespace
