' Shared helpers for a scheduler's device list, users, settings, text substitution, calendar
' arithmetic and files. Devices live in Global_Lists.DeviceListSync under the key "K" plus their
' reference number: DV_Request adds, deletes, clears and enumerates them, GenDevRef hands out new
' references, and the lookups by reference, code, address or name all read that same table.
' ReplacementVariables expands $-tokens by calling GetVar_Real, the event manager, those device
' lookups, CAPICode status and FindReplace, in a fixed order where each $$ form runs before its
' single-$ counterpart. Settings go through CiniFile objects for files in the Config folder beside
' the application, and settings.ini is read and written through the shared gSettingsINI. The rest
' covers binary serialization to bytes or hex, checksummed and atomic file writes, colour parsing
' and a natural-order string comparer.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Globalization
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Binary
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.PluginSdk.Systems
Imports Scheduler.Classes

''' <summary>
''' Every member here is a shared module routine working on globals such as DeviceListSync,
''' UserList, TechAddress, GlobalSysVariables, gSettingsINI and the g-prefixed flags, so callers on
''' any thread see and change the same state.
''' </summary>
Public Module Global_Utils

    Public Sub CreateVoiceCommands()

    End Sub

    Public Sub fDEBUG_DATABASE(ByVal msg As String)

    End Sub



    Public Sub fDEBUG_EVENTS(ByVal msg As String)

    End Sub

    Sub fDEBUG_EMAIL(ByVal msg As String)

    End Sub

    ''' <summary>
    ''' Helper to write debug string to monitor if it is enabled.
    ''' </summary>
    Friend Sub WriteMon(mType As ELogType, source As String, msg As String)
        ' GetName turns the enum value into its member name, so ELogType.Error is sent as the text
        ' "Error". source becomes the sFrom argument, and the colour, priority and error code are
        ' left empty or zero.
        Call WriteMon(System.Enum.GetName(GetType(ELogType), mType), msg, "", 0, source, 0)
    End Sub

    Friend Sub WriteMon(mtype As String, msg As String, Optional ByVal color As String = "", Optional ByVal Pri As Integer = 0, Optional ByVal sFrom As String = "HomeSeer", Optional ByVal ErrorCode As Integer = 0, Optional DoSetEvent As Boolean = True)
        ' All monitor output funnels through SyvoNiaEvents.WriteMon. DoSetEvent defaults to True
        ' and is forwarded unchanged.
        Call SyvoNiaEvents.WriteMon(mtype, msg, color, Pri, sFrom, ErrorCode, DoSetEvent)
    End Sub

    ''' <summary>
    ''' Returns the calling thread's name prefixed with " Source: " so it can be appended straight
    ''' onto a log message, as GetUsers does. An unnamed thread gives Nothing, which VB compares
    ''' equal to "" and which concatenates as empty text.
    ''' </summary>
    Friend Function GetSource() As String
        GetSource = ""
        GetSource = Thread.CurrentThread.Name
        If GetSource <> "" Then
            GetSource = " Source: " & GetSource
        End If
    End Function

    ''' <summary>
    ''' Builds "name|rights" pairs joined by commas from UserList, so two users give text like
    ''' "admin|7,guest|1"; the rights part is the Rights value's ToString. An empty UserList gives
    ''' "".
    ''' </summary>
    Friend Function GetUsers() As String
        Dim di As DictionaryEntry
        Dim uref As Users
        Dim s As String = ""
        ' Access is gated by gUserListScriptAccess. When it is False a warning naming the calling
        ' thread is logged and "" is returned.
        If gUserListScriptAccess = False Then
            WriteMon("Warning", "Script or plugin is attempting to get user access list, access is disabled, call failed." & GetSource)
            Return ""
        End If
        For Each di In UserList
            uref = di.Value
            ' A comma goes before every entry except the first.
            If s <> "" Then s &= ","
            s = s & uref.username & "|" & uref.Rights.ToString
        Next
        GetUsers = s
    End Function

    ''' <summary>
    ''' Device lookups everywhere use the key "K" plus the reference, so ref 42 is stored under
    ''' "K42". Any exception from the indexer is turned into Nothing, which callers treat as "device
    ''' not present".
    ''' </summary>
    Public Function GetDeviceByRef(ByVal ref As Integer) As Classes.DeviceClass

        Try
            GetDeviceByRef = CType(Global_Lists.DeviceListSync(("K" + ref.ToString)), Classes.DeviceClass)
        Catch ex As Exception
            GetDeviceByRef = Nothing
        End Try

    End Function
    ''' <summary>
    ''' TechAddress maps a key to either one Integer reference or an Integer array of references.
    ''' The method finds the first entry holding iRef and drops that reference: a single-value entry
    ''' loses its key, and an array entry is rebuilt without it or removed once empty. It returns
    ''' True whether or not iRef was found, and False only when an exception occurs, for example an
    ''' array value that is not Integer().
    ''' </summary>
    Friend Function TechAddress_Remove(ByVal iRef As Integer) As Boolean
        Try
            Dim refVal As Integer
            Dim keyE As Object = Nothing
            Dim denum As IDictionaryEnumerator = Nothing
            Dim vals() As Integer

            Dim validator As Boolean

            validator = False

            denum = TechAddress.GetEnumerator
            ' The search phase only records keyE. The collection is changed after this loop ends,
            ' because changing it while the enumerator is live would make MoveNext fail.
            Do While denum.MoveNext
                If denum.Value Is Nothing Then Continue Do
                If TypeOf denum.Value Is Integer Then
                    ' Val reads the number from the value's text, then Convert narrows it to
                    ' Integer for the comparison.
                    refVal = Convert.ToInt32(Val(denum.Value.ToString))
                    If refVal <> iRef Then Continue Do
                    keyE = denum.Key
                    validator = True
                    Exit Do
                ElseIf TypeOf denum.Value Is Array Then
                    vals = DirectCast(denum.Value, Integer())
                    For Each refVal In vals
                        If refVal <> iRef Then Continue For
                        keyE = denum.Key
                        validator = True
                        ' Exit Do leaves both the For and the outer Do, so only the first key
                        ' holding iRef is handled even if the reference appears under several
                        ' keys.
                        Exit Do
                    Next
                End If
            Loop

            If (validator And Not keyE Is Nothing) Then
                Dim valWI As Object = Nothing
                ' The value is read again by key, since the enumerator has already finished at
                ' this point.
                valWI = TechAddress.Item(keyE)
                If TypeOf valWI Is Integer Then
                    TechAddress.Remove(keyE)
                ElseIf TypeOf valWI Is Array Then
                    vals = DirectCast(valWI, Integer())
                    Dim gl As New List(Of Integer)
                    For Each refVal In vals
                        If refVal <> iRef Then gl.Add(refVal)
                    Next
                    If gl.Count > 0 Then
                        ' Remove followed by Add stores the shorter array under the same key; for
                        ' example {5, 9, 12} with iRef 9 becomes {5, 12}.
                        TechAddress.Remove(keyE)
                        TechAddress.Add(keyE, gl.ToArray)
                    Else
                        TechAddress.Remove(keyE)
                    End If
                End If
            End If


        Catch ex As Exception

            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' This overload takes an integer reference and handles Delete_Device and z_Clear_Device_List;
    ''' any other request type returns False. A delete returns True only when a device with that ref
    ''' existed and was removed, and a missing ref falls through to False.
    ''' </summary>
    Public Function DV_Request(ByVal RQType As Classes.DeviceList_Request, ByVal Param As Integer) As Boolean

        Try

            Select Case RQType
                Case Classes.DeviceList_Request.Delete_Device

                    Dim dev As DeviceClass = Nothing
                    Dim dv_name As String = ""
                    Dim root_dev As DeviceClass = Nothing
                    Dim references() As Integer
                    Dim rootref As Integer
                    Dim isroot As Boolean

                    dev = Nothing
                    Try
                        dev = CType(Global_Lists.DeviceListSync(("K" + Param.ToString)), DeviceClass)
                        If Not dev Is Nothing Then

                            ' For a device whose relationship is Child, the first entry of
                            ' HSAssociatedDevices is taken as the device it belongs to, and isroot
                            ' marks this case. If that lookup throws, rootref stays 0 and the
                            ' parent-side clean-up below is skipped.
                            If dev.HSRelationship = Enums.eRelationship.Child Then
                                isroot = True
                                Try
                                    rootref = dev.HSAssociatedDevices(0)
                                    root_dev = GetDeviceByRef(rootref)
                                Catch steExc As Exception
                                    rootref = 0
                                End Try
                            End If

                            ' The name is captured before removal so the config-change event at
                            ' the end can still report it.
                            dv_name = DeviceName(dev)
                            ' The reference is dropped from TechAddress first. A failure there is
                            ' swallowed by TechAddress_Remove and does not stop the delete.
                            Call TechAddress_Remove(Param)

                            ' The associated refs are copied out before the device is removed. For
                            ' a Child they include the parent ref, which makes the count test
                            ' below pass and lets the renumbering block run.
                            references = dev.HSAssociatedDevices

                            ' Every write to DeviceListSync is made under its SyncRoot, matching
                            ' the add and clear paths.
                            SyncLock Global_Lists.DeviceListSync.SyncRoot
                                Global_Lists.DeviceListSync.Remove(("K" + Param.ToString))
                            End SyncLock
                            If (isroot And Not root_dev Is Nothing) Then
                                ' The deleted ref is taken out of the parent's association list so
                                ' the parent no longer points at it.
                                root_dev.HSAssociatedDevice_Remove(Param)
                            End If
                            gTimeLastDeviceRemoved = Date.Now
                            dev = Nothing
                            ' Raises a Delete config-change event for the removed ref with the
                            ' name captured earlier, passing 0 as the second argument.
                            Call SyvoNiaEvents.SetConfigChangeEvent(EConfigChangeTarget.Device, 0, Param, EConfigChangeAction.Delete, dv_name)

                            If Not references Is Nothing Then
                                If references.Count >= 1 Then
                                    Dim dvn As DeviceClass = Nothing
                                    ' It is possible that if root, thes references could be delete prior to the root device.
                                    ' so, do not delete associated devices that have references
                                    If Not isroot Then
                                        ' For a device that is not a Child, each associated ref of
                                        ' 1 or more is removed from the list directly. These
                                        ' removals get no TechAddress clean-up and no
                                        ' config-change event of their own.
                                        For Each ref As Integer In references
                                            If ref < 1 Then Continue For
                                            dvn = Nothing
                                            Try
                                                dvn = CType(Global_Lists.DeviceListSync(("K" + ref.ToString)), DeviceClass)
                                            Catch steExc As Exception
                                                dvn = Nothing
                                            End Try
                                            If dvn Is Nothing Then
                                                Continue For
                                            End If
                                            SyncLock Global_Lists.DeviceListSync.SyncRoot
                                                Global_Lists.DeviceListSync.Remove(("K" + ref.ToString))
                                            End SyncLock
                                        Next
                                    End If
                                    'Adjust Root Device order
                                    If rootref <> 0 AndAlso Not root_dev Is Nothing Then

                                        ' Renumbering expects the DisplayIndex values of the
                                        ' parent's remaining children to run 1, 2, 3 and so on.
                                        ' The Do loop finds the first missing number, and prev
                                        ' ends as the last number present. Example: remaining
                                        ' indices 1, 2, 4, 5 find 1 and 2 but miss 3, so prev is 2
                                        ' and every index above 3 drops by one, giving 1, 2, 3, 4.
                                        Dim fixit As Boolean = True
                                        Dim ndx As Integer = 1
                                        Dim prev As Integer = 1

                                        Dim array As Integer()

                                        'Scan for non-existant deviceindex
                                        Do
                                            array = root_dev.HSAssociatedDevices
                                            For Each dvRef As Integer In array
                                                Dim dev2 As DeviceClass = GetDeviceByRef(dvRef)
                                                If dev2 Is Nothing Then Continue For
                                                If dev2.DisplayIndex = ndx Then
                                                    prev = ndx
                                                    ndx += 1
                                                    ' GoTo NextFind skips the fixit = False line, so the
                                                    ' search goes on with the next ndx. Finishing the
                                                    ' For without a hit ends the search.
                                                    GoTo NextFind
                                                End If
                                            Next
                                            fixit = False
NextFind:
                                        Loop While fixit And ndx < root_dev.HSAssociatedDevices.Count
                                        array = root_dev.HSAssociatedDevices
                                        For Each dvRef As Integer In array
                                            Dim dev2 As DeviceClass = GetDeviceByRef(dvRef)
                                            If dev2 Is Nothing Then Continue For
                                            ' Only indices strictly above prev + 1 are shifted,
                                            ' which closes a gap of exactly one slot.
                                            If dev2.DisplayIndex > prev + 1 Then
                                                dev2.DisplayIndex -= 1
                                            End If
                                        Next
                                    End If
                                End If
                            End If

                            Return True

                        End If
                    Catch ex As Exception
                        Return False
                    End Try
                ' Clearing through this overload also empties TechAddress_Real, and it returns
                ' False even though the clear succeeded.
                Case Classes.DeviceList_Request.z_Clear_Device_List

                    SyncLock Global_Lists.DeviceListSync.SyncRoot
                        Global_Lists.DeviceListSync.Clear()
                    End SyncLock
                    TechAddress_Real.Clear()
                    Return False

            End Select
        Catch ex As Exception
            Console.WriteLine("DV_Request general error: " & ex.Message)
        End Try
        Return False

    End Function
    ''' <summary>
    ''' This overload takes a DeviceClass and handles Add_Device and z_Clear_Device_List. An add
    ''' returns True once the device is stored under "K" plus its HSRef.
    ''' </summary>
    Public Function DV_Request(ByVal RQType As Classes.DeviceList_Request, ByVal Param As Classes.DeviceClass) As Boolean

        Try
            Select Case RQType
                Case Classes.DeviceList_Request.Add_Device
                    Try
                        ' TypeOf on Nothing is False, so a Nothing argument lands here.
                        ' Param.GetType then throws, and the handler below catches it.
                        If Not (TypeOf Param Is Classes.DeviceClass) Then
                            Call WriteMon("Error", "Could not add device - invalid object passed to DV_Request: " & Param.GetType.Name)
                            Return False

                        End If

                        ' A zero HSRef means no reference is assigned yet; GenDevRef reserves and
                        ' saves the next free one.
                        If Param.HSRef = 0 Then
                            Param.HSRef = GenDevRef()
                        End If

                        ' Duplicates are checked before the lock is taken. If the Add under the
                        ' lock still throws, the inner catch logs it and returns False.
                        If Global_Lists.DeviceListSync.ContainsKey(("K" + Param.HSRef.ToString)) Then

                            Call WriteMon("Error", "Device could not be added - duplicate device reference ID: " & Param.HSRef.ToString)
                            Return False

                        End If

                        Try
                            SyncLock Global_Lists.DeviceListSync.SyncRoot
                                Global_Lists.DeviceListSync.Add(("K" + Param.HSRef.ToString), Param)
                            End SyncLock
                            ' gTimeLastDeviceAdded records the moment of the latest successful
                            ' add.
                            gTimeLastDeviceAdded = Date.Now
                        Catch ex As Exception
                            Call WriteMon("Error", "Exception adding device " & DeviceName(Param) & " to HomeSeer: " & ex.Message)
                            Return False
                        End Try

                        Return True
                    Catch eex3 As Exception
                        ' Recovery path: an exception escaping the checks above gets a fresh ref
                        ' from GenDevRef and one more attempt at the add. If that also fails, the
                        ' message is logged and False is returned.
                        Param.HSRef = GenDevRef()
                        Try
                            Try
                                SyncLock Global_Lists.DeviceListSync.SyncRoot
                                    Global_Lists.DeviceListSync.Add(("K" + Param.HSRef.ToString), Param)
                                End SyncLock
                                gTimeLastDeviceAdded = Date.Now
                            Catch ex As Exception
                                Call WriteMon("Error", "Exception(3) adding device " & DeviceName(Param) & " to HomeSeer: " & ex.Message)
                                Return False
                            End Try
                            Return True

                        Catch ex As Exception
                            Call WriteMon("Error", "DV_Request on Add: " & ex.Message)
                            Return False
                        End Try

                    End Try

                ' Clearing through this overload empties TechAddress rather than TechAddress_Real,
                ' and it also returns False.
                Case Classes.DeviceList_Request.z_Clear_Device_List
                    SyncLock Global_Lists.DeviceListSync.SyncRoot
                        Global_Lists.DeviceListSync.Clear()
                    End SyncLock
                    TechAddress.Clear()
                    Return False
            End Select
        Catch ex As Exception
            Console.WriteLine("DV_Request general error: " & ex.Message)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' This overload returns a clsDeviceEnumeration. Get_Enumerator loads every device, while
    ''' Get_Enumerator_User sets user and filterByUser before LoadIt. Every other request type,
    ''' including the clear, returns Nothing.
    ''' </summary>
    Public Function DV_Request(RQType As DeviceList_Request, Optional user As String = "") As clsDeviceEnumeration

        ' the user input should be nothing, or a comma delimited list of users, if no user is in the list, get all
        Try
            Select Case RQType
                Case Classes.DeviceList_Request.Get_Enumerator
                    Dim dvenum As New clsDeviceEnumeration
                    ' LoadIt fills the enumeration at call time, so a caller walks the devices as
                    ' they were when the enumerator was requested.
                    dvenum.LoadIt()
                    Return dvenum
                Case Classes.DeviceList_Request.Get_Enumerator_User
                    Dim dvenum As New clsDeviceEnumeration With {
                        .user = user,
                        .filterByUser = True
                    }
                    dvenum.LoadIt()
                    Return dvenum

                Case Classes.DeviceList_Request.z_Clear_Device_List
                    SyncLock Global_Lists.DeviceListSync.SyncRoot
                        Global_Lists.DeviceListSync.Clear()
                    End SyncLock

            End Select
        Catch ex As Exception
            Console.WriteLine("DV_Request general error: " & ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Whitespace-only text counts as empty, so "   " gives True. The ByRef argument is not
    ''' modified.
    ''' </summary>
    Public Function StringIsNullOrEmpty(ByRef s As String) As Boolean

        If String.IsNullOrEmpty(s) Then Return True
        Return String.IsNullOrEmpty(s.Trim)

    End Function

    Public Sub CheckSmallDeviceImage(ByRef dv As Classes.DeviceClass)

    End Sub

    ''' <summary>
    ''' Returns the 1-based index-th field of st split on sep. For example ("a,b,c", 2, ",") gives
    ''' "b", index 3 gives "c" from the tail, and index 4 or 0 gives "". sep may be several
    ''' characters long, since positions advance by Len(sep).
    ''' </summary>
    Public Function MidString(ByVal st As String, ByVal index As Integer, ByVal sep As String) As String
        Dim locret As String = ""
        Dim i As Integer
        Dim t As Integer
        Dim j As Integer
        On Error Resume Next
        j = 1
        t = 1
' Cheers is the loop head: each pass finds the next separator from position j, and t counts the
' fields passed so far.
Cheers:
        i = InStr(j, st, sep)
        If i Then
            If t = index Then
                MidString = Mid(st, j, i - j)
                Exit Function
            End If
            t += 1
            j = i + Len(sep)
            GoTo Cheers
        Else
            ' The text after the last separator is the final field, and it is returned only if the
            ' count has reached index exactly.
            If t = index Then
                locret = Mid(st, j)
            Else
                locret = ""
            End If
        End If
        MidString = locret
    End Function

    ''' <summary>
    ''' Never returns Nothing. Before any speaker client list exists a new empty list is returned;
    ''' afterwards the shared list object itself is returned, so changes the caller makes show up in
    ''' SpeakerClientsConnected.
    ''' </summary>
    Public Function GetSpeakerClientList() As List(Of clsSpeakerClientInfo)

        If SpeakerClientsConnected Is Nothing Then
            Return New List(Of clsSpeakerClientInfo)
        Else
            Return SpeakerClientsConnected
        End If


    End Function

    ''' <summary>
    ''' Parses base-16 text, so "1A" gives 26 and "ff" gives 255. Text that Convert cannot parse
    ''' gives 0 instead of an exception.
    ''' </summary>
    Public Function HexToDec(ByRef sHex As String) As Integer

        Try
            HexToDec = Convert.ToInt32(sHex, 16)
            Return HexToDec
        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Stores str as the device's pending string and, when the device's status pairs map that text
    ''' to a number, pushes the value as well. A Nothing dv is ignored, and whitespace-only str is
    ''' stored as "".
    ''' </summary>
    Public Sub SetDevString(ByRef dv As Classes.DeviceClass, ByVal str As String, ByVal change As Boolean)
        If dv Is Nothing Then Exit Sub

        If StringIsNullOrEmpty(str) Then str = ""
        ' ok we have to decode the control here
        Dim olddevs As String = ""
        Dim isvstat As Boolean

        ' On Error Resume Next makes any failing step continue with the next one, so this method
        ' does not throw.
        On Error Resume Next
        olddevs = dv.HSdevString
        If StringIsNullOrEmpty(olddevs) Then olddevs = ""
        ' HSLast_Change moves only when the caller asks for it and the text really differs from
        ' the current HSdevString.
        If change = True And olddevs <> str Then dv.HSLast_Change = Now
        isvstat = False

        Dim newval As Double
        ' MatchString fills newval, which may be negative, only when the text matches one of the
        ' device's status pairs. It also receives the scale-text and display-data fields.
        If dv.VSPairs.CountStatus > 0 Then
            'can be negative
            If dv.VSPairs.MatchString(str, newval, dv.HSScaleText, dv.HSAdditionalDisplayData) Then
                ' A matched value of 0 passes MarkChanged False, so the value is written directly
                ' instead of being flagged. Any other value is staged and flagged.
                Call UpdateValueMarkChange(dv, newval, newval <> 0)
                isvstat = True
            End If
        End If
        ' The pending string is always stored, whether or not a status pair matched.
        dv.NewDevString = str


        ' The change flag is set when the text matched no status pair or differs from the old
        ' text. Only an unchanged text that matched a pair leaves the flag alone.
        If Not isvstat Or olddevs <> str Then
            dv.ChangedValueORString = True
        End If
    End Sub

    ''' <summary>
    ''' Only devices without an HSInterface are updated. The DeviceIsIO test already returns for the
    ''' others, so the interface test below always holds when it is reached. With MarkChanged the
    ''' value is staged in NewDevValue and flagged; without it, HSdevValue is written immediately as
    ''' well.
    ''' </summary>
    Public Sub UpdateValueMarkChange(ByRef dvIN As Classes.DeviceClass, ByVal Value As Double, Optional ByVal MarkChanged As Boolean = True)
        If dvIN Is Nothing Then Exit Sub
        If DeviceIsIO(dvIN) Then Exit Sub
        If StringIsNullOrEmpty(dvIN.HSInterface) Then
            dvIN.NewDevValue = Value
            If MarkChanged Then
                dvIN.ChangedValueORString = True
            Else
                dvIN.HSdevValue = Value
            End If
        End If
    End Sub

    ''' <summary>
    ''' A device counts as I/O when HSInterface holds non-blank text. A Nothing HSInterface is
    ''' replaced by "" on the device itself as a side effect.
    ''' </summary>
    Public Function DeviceIsIO(ByRef dv As DeviceClass) As Boolean

        If dv Is Nothing Then Return False

        If dv.HSInterface Is Nothing Then dv.HSInterface = ""
        If String.IsNullOrEmpty(dv.HSInterface.Trim) Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Forwards to SyvoNiaEvents.ControlDevice with an empty third argument.
    ''' </summary>
    Friend Sub ControlDevice(ByVal inCC As Object, ByVal LogIt As Boolean)
        SyvoNiaEvents.ControlDevice(inCC, LogIt, "")
    End Sub

    ''' <summary>
    ''' A user of "any" passes at once. userlist is one name or several joined by "|". Names compare
    ''' without case, but an "Any" entry must match that exact spelling. Without a match, the user
    ''' can still pass through the USER_ADMIN rights bit. user must not be Nothing.
    ''' </summary>
    Public Function CheckUserHasAccess(ByVal user As String, ByVal userlist As String) As Boolean
        If userlist Is Nothing Then userlist = ""
        ' Lower-casing happens first, so "ANY" and "Any" pass the "any" test too.
        user = user.ToLower
        If user = "any" Then Return True


        ' Example: user "bob" with userlist "Alice|BOB" matches on the second entry, because each
        ' entry is lower-cased before comparing.
        If userlist.Contains("|") Then
            Dim ss() As String = userlist.Split(CChar("|"))
            For Each s As String In ss
                If s.ToLower = user Then Return True
                If s = "Any" Then Return True
            Next
        Else
            ' no delineator
            If userlist.Trim = "Any" Then Return True
            If userlist.ToLower = user Then Return True
        End If

        'check the user rights here
        If CheckUserAccess(USER_ADMIN, user) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Scans UserList for the first entry whose name equals user, ignoring case, and tests its
    ''' rights bitmask. The result is True when Rights And user_right is non-zero: Rights 6 with
    ''' user_right 2 gives 2, so True, while user_right 1 gives 0, so False. No matching name, or a
    ''' Nothing user, gives False.
    ''' </summary>
    Public Function CheckUserAccess(ByRef user_right As Integer, ByVal user As String) As Boolean

        ' Determine if ACTING user has access to devices etc... user_right to check and ACTIVE user is stored in gCurrentUser object
        Try
            Dim di As DictionaryEntry
            Dim uref As Users

            For Each di In UserList
                uref = CType(di.Value, Users)
                If uref.username.ToUpper = user.ToUpper Then
                    ' Only the first matching name decides; a later entry with the same name is
                    ' never examined.
                    If (uref.Rights And user_right) Then Return True
                    Return False
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Uses the same bitmask test as CheckUserAccess but matches on the numeric id, and the first
    ''' matching id decides.
    ''' </summary>
    Public Function CheckUserAccessById(ByRef user_right As Integer, ByVal id As Integer) As Boolean

        ' Determine if ID user has access to devices etc... user_right to check and ACTIVE user is stored in gCurrentUser object
        Try
            Dim di As DictionaryEntry
            Dim uref As Users

            For Each di In UserList
                uref = CType(di.Value, Users)
                If uref.id = id Then
                    If (uref.Rights And user_right) Then Return True
                    Return False
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Tests the bitmask against gCurrentUserObj. When that object is Nothing, the exception is
    ''' caught and False is returned.
    ''' </summary>
    Public Function CheckUserAccess(ByRef user_right As Integer) As Boolean

        ' Determine if ACTIVE user has access to devices etc... user_right to check and ACTIVE user is stored in gCurrentUser object
        Try
            If (gCurrentUserObj.Rights And user_right) Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function IsEXERunning(ByVal exename As String) As Boolean

        exename = exename.ToUpper
        ' Process names carry no extension, so a trailing ".EXE" in any case is removed before
        ' comparing; "notepad.exe" becomes "NOTEPAD".
        If exename.EndsWith(".EXE") Then exename = Mid(exename, 1, Len(exename) - 4)

        Dim procarray() As Process

        procarray = Process.GetProcesses
        ' UBound > 0 requires at least two processes in the list. With a single process the scan
        ' is skipped and False is returned.
        If UBound(procarray) > 0 Then
            For i As Integer = 0 To UBound(procarray)
                Try
                    ' Each name is trimmed and upper-cased, so the comparison ignores case on both
                    ' sides.
                    If procarray(i).ProcessName.Trim.ToUpper = exename Then
                        Return True
                    End If
                Catch ex As Exception When Not Err.Number = 5
                Catch ex As Exception When Err.Number = 5
                End Try
            Next
        End If
        Return False

    End Function

    ''' <summary>
    ''' Walks a fresh enumerator and compares trimmed HSCode values ignoring case, so " a5 " matches
    ''' a device coded "A5", and the first match wins. A Nothing or blank code, or an empty device
    ''' list, returns Nothing without scanning.
    ''' </summary>
    Public Function GetDeviceByCode(ByVal Code As String) As Classes.DeviceClass
        Dim dev As Classes.DeviceClass

        If Global_Lists.DeviceListSync Is Nothing Then Return Nothing
        If Global_Lists.DeviceListSync.Count < 1 Then Return Nothing
        If Code Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(Code.Trim) Then Return Nothing
        Dim DevEnum As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator)
        If DevEnum Is Nothing Then
            WriteMon("Error", "GetDeviceByCode failed to get a device enumerator.", "#FF0000", 0, "Global/GetDeviceByCode")
            Return Nothing
        End If

        dev = Nothing
        Try
            Do While Not DevEnum.Finished
                dev = DevEnum.GetNext
                If dev Is Nothing Then Continue Do
                If dev.HSCode Is Nothing Then Continue Do
                If String.IsNullOrEmpty(dev.HSCode.Trim) Then Continue Do
                If dev.HSCode.Trim.ToLower <> Code.Trim.ToLower Then Continue Do
                Return dev
            Loop
            Return Nothing
        Catch ex As Exception
            WriteMon("Error", "GetDeviceByCode exception: " & ex.Message, "#FF0000", 0, "Global/GetDeviceByCode")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same scan as GetDeviceByCode but on HSAddress. ReplacementVariables relies on the
    ''' case-insensitive match because it passes addresses in upper case.
    ''' </summary>
    Public Function GetDeviceByAddress(ByVal Addr As String) As Classes.DeviceClass
        Dim dev As Classes.DeviceClass

        If Global_Lists.DeviceListSync Is Nothing Then Return Nothing
        If Global_Lists.DeviceListSync.Count < 1 Then Return Nothing
        If Addr Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(Addr.Trim) Then Return Nothing

        Dim DevEnum As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator)
        If DevEnum Is Nothing Then
            WriteMon("Error", "GetDeviceByAddress failed to get a device enumerator.", "#FF0000", 0, "Global/GetDeviceByAddress")
            Return Nothing
        End If

        dev = Nothing
        Try
            Do While Not DevEnum.Finished
                dev = DevEnum.GetNext
                If dev Is Nothing Then Continue Do
                If dev.HSAddress Is Nothing Then Continue Do
                If String.IsNullOrEmpty(dev.HSAddress.Trim) Then Continue Do
                If dev.HSAddress.Trim.ToLower <> Addr.Trim.ToLower Then Continue Do
                Return dev
            Loop
            Return Nothing
        Catch ex As Exception
            WriteMon("Error", "GetDeviceByAddress exception: " & ex.Message, "#FF0000", 0, "Global/GetDeviceByAddress")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Global variables are stored under trimmed lower-case names, so " Foo " and "foo" read the
    ''' same entry. Every failure case logs and returns Nothing, so a caller cannot tell a missing
    ''' variable from one that holds Nothing.
    ''' </summary>
    Public Function GetVar_Real(ByVal Name As String) As Object
        If Name Is Nothing Then
            WriteMon("Error", "A call was made to get a global variable, but the name provided was NOTHING.")
            Return Nothing
        End If

        If String.IsNullOrEmpty(Name.Trim) Then
            WriteMon("Error", "A call was made to get a global variable, but the name provided was EMPTY.")
            Return Nothing
        End If

        If GlobalSysVariables Is Nothing Then
            WriteMon("Warning", "A call was made to retrieve a global variable (" & Name & ") but there are none defined in the system.")
            Return Nothing
        End If

        If GlobalSysVariables.Count < 1 Then
            WriteMon("Warning", "A call was made to retrieve a global variable (" & Name & ") but there are none defined in the system.")
            Return Nothing
        End If

        ' The same trimmed lower-case form of the name is used for both the existence test and the
        ' read.
        If Not GlobalSysVariables.ContainsKey(Name.Trim.ToLower) Then
            WriteMon("Warning", "A call was made to retrieve a global variable (" & Name & ") but that global variable has not been defined.")
            Return Nothing
        End If

        Try
            Return GlobalSysVariables.Item(Name.Trim.ToLower)
        Catch ex As Exception
            WriteMon("Error", "A call was made to retrieve a global variable (" & Name & ") that generated an exception: " & ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Assigns only to a variable that already exists and never creates one. It returns "" on
    ''' success and the error text otherwise, so callers test for an empty result.
    ''' </summary>
    Public Function SaveVar_Real(ByVal Name As String, ByVal obj As Object) As String
        If Name Is Nothing Then
            WriteMon("Error", "A call was made to save a global variable, but the name provided was NOTHING.")
            Return "A call was made to save a global variable, but the name provided was NOTHING."
        End If

        If String.IsNullOrEmpty(Name.Trim) Then
            WriteMon("Error", "A call was made to save a global variable, but the name provided was EMPTY.")
            Return "A call was made to save a global variable, but the name provided was EMPTY."
        End If

        If GlobalSysVariables Is Nothing Then
            WriteMon("Error", "A call was made to save a global variable (" & Name & ") but there are none defined in the system.")
            Return "Error, A call was made to save a global variable (" & Name & ") but there are none defined in the system."
        End If

        If GlobalSysVariables.Count < 1 Then
            WriteMon("Error", "A call was made to save a global variable (" & Name & ") but there are none defined in the system.")
            Return "Error, A call was made to save a global variable (" & Name & ") but there are none defined in the system."
        End If

        If Not GlobalSysVariables.ContainsKey(Name.Trim.ToLower) Then
            WriteMon("Error", "A call was made to save a global variable (" & Name & ") but that global variable has not been defined.")
            Return "Error, A call was made to save a global variable (" & Name & ") but that global variable has not been defined."
        End If

        Try
            ' The stored object replaces the old one under the trimmed lower-case name.
            GlobalSysVariables.Item(Name.Trim.ToLower) = obj
            Return ""
        Catch ex As Exception
            WriteMon("Error", "A call was made to save a global variable (" & Name & ") that generated an exception: " & ex.Message)
            Return "Error, A call was made to save a global variable (" & Name & ") that generated an exception: " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Expands tokens in sIn in a fixed order: global variables, counters, timers, date and time,
    ''' $from, then device value, status and string by address, by code and by reference. Each kind
    ''' makes at most 50 passes, so a replacement that brings back its own token cannot loop
    ''' forever. Each kind also has its own Try, so a failure in one still lets the later kinds run.
    ''' </summary>
    Public Function ReplacementVariables(ByRef sIn As String, Optional ByVal UseHTML As Boolean = False) As String

        Dim PassNumber As Integer
        Dim refnumber As Integer

        Dim sOut As String

        Dim dev_addr As String
        Dim eol As Integer
        Dim bof As Integer
        Dim varstring As String
        Dim varname As String
        Dim rv As Double
        Dim fd As Double
        Dim dev As Classes.DeviceClass
        Dim cps As CAPI.CAPIStatus


        ' Nothing and blank input both return "", not the original whitespace.
        If sIn Is Nothing Then Return ""
        If sIn.Trim = "" Then Return ""

        ' Text without any "$" cannot hold a token and is returned as it was.
        If Not sIn.Contains("$") Then Return sIn

        sOut = sIn

        Try
            'GlobalVars
            PassNumber = 0
            ' The token form is $$GLOBALVAR:name:. The While test ignores case but IndexOf does
            ' not, so only the upper-case spelling is located.
            While sOut.ToUpper.Contains("$$GLOBALVAR:") And PassNumber < 50 ' Copy of the counter, just due to Global Vars and issues with parsing the counters
                bof = sOut.IndexOf("$$GLOBALVAR:")
                ' The substring runs from the token start through the colon that closes the name;
                ' 12 is the length of "$$GLOBALVAR:". Example: "x$$GLOBALVAR:t1:y" gives varstring
                ' "$$GLOBALVAR:t1:" and varname "t1".
                varstring = sOut.Substring(bof, (sOut.IndexOf(":", bof + 12) - bof) + 1)
                varname = varstring.Substring(12, varstring.Length - 13)
                ' String.Replace swaps every identical occurrence at once. An undefined variable
                ' returns Nothing, so ToString throws and this section ends through its Catch.
                sOut = sOut.Replace(varstring, GetVar_Real(varname).ToString)
                PassNumber += 1
            End While
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of counter variable: " & ex.Message)
        End Try
        Try
            'Counters - do not add others here, I want  the general counters to run first
            PassNumber = 0
            While sOut.ToUpper.Contains("$$COUNTER:") And PassNumber < 50
                bof = sOut.IndexOf("$$COUNTER:")
                varstring = sOut.Substring(bof, (sOut.IndexOf(":", bof + 10) - bof) + 1)
                varname = varstring.Substring(10, varstring.Length - 11)
                ' Counter tokens $$COUNTER:name: are parsed the same way with a 10-character
                ' prefix and replaced by the counter's Value.
                sOut = sOut.Replace(varstring, EventManager.CounterGet(varname).Value.ToString)
                PassNumber += 1
            End While
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of counter variable: " & ex.Message)
        End Try
        Try
            'Timers
            PassNumber = 0
            While sOut.ToUpper.Contains("$$TIMER:") And PassNumber < 50
                bof = sOut.IndexOf("$$TIMER:")
                varstring = sOut.Substring(bof, (sOut.IndexOf(":", bof + 8) - bof) + 1)
                varname = varstring.Substring(8, varstring.Length - 9)
                ' Timer tokens use an 8-character prefix. The timer's value at the current moment
                ' is formatted as days.hours:minutes:seconds, such as "02.03:04:05".
                sOut = sOut.Replace(varstring, EventManager.TimerGet(varname)(Now).ToString("dd\.hh\:mm\:ss"))
                PassNumber += 1
            End While
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of timer variable: " & ex.Message)
        End Try
        Try
            'Date and Time
            PassNumber = 0
            ' The $$ forms must be replaced before the single-$ ones. "$time" is a substring of
            ' "$$time", so handling $time first would leave a stray "$" before a plain time. The
            ' $$ forms are wrapped in a say-as element for speech output.
            While sOut.ToUpper.Contains("$$TIME") And PassNumber < 50
                ' gTimeVarUS_EN selects the fixed 12-hour "h:mm tt" format, giving text like "3:07
                ' PM". Otherwise the current culture's short time is used.
                If gTimeVarUS_EN Then
                    sOut = FindReplace(sOut, "$$time", "<say-as type=""time"">" & Format(TimeOfDay, "h:mm tt") & "</say-as>")
                Else
                    sOut = FindReplace(sOut, "$$time", "<say-as type=""time"">" & Now.ToShortTimeString & "</say-as>")
                End If
                PassNumber += 1
            End While
            PassNumber = 0
            While sOut.ToUpper.Contains("$$DATE") And PassNumber < 50
                ' gDateVarUS_EN selects the fixed weekday, month-name, day and year format.
                ' Otherwise the culture's long date is used.
                If gDateVarUS_EN Then
                    sOut = FindReplace(sOut, "$$date", "<say-as type=""date"">" & Format(Today, "dddd, MMMM d yyyy") & "</say-as>")
                Else
                    sOut = FindReplace(sOut, "$$date", "<say-as type=""date"">" & Now.ToLongDateString & "</say-as>")
                End If
                PassNumber += 1
            End While
            PassNumber = 0
            ' By now no "$$time" is left, so this loop only sees the single-$ form, which gets the
            ' time without the speech wrapper.
            While sOut.ToUpper.Contains("$TIME") And PassNumber < 50
                If gTimeVarUS_EN Then
                    sOut = FindReplace(sOut, "$time", Format(TimeOfDay, "h:mm tt"))
                Else
                    sOut = FindReplace(sOut, "$time", Now.ToShortTimeString)
                End If
                PassNumber += 1
            End While
            PassNumber = 0
            While sOut.ToUpper.Contains("$DATE") And PassNumber < 50
                If gDateVarUS_EN Then
                    sOut = FindReplace(sOut, "$date", Format(Today, "dddd, MMMM d yyyy"))
                Else
                    sOut = FindReplace(sOut, "$date", Now.ToLongDateString)
                End If
                PassNumber += 1
            End While
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of date/time variables(" & Erl.ToString & "): " & ex.Message)
        End Try
        Try
            'Last Email Received User
            If gLastEmailReceived = "" Then gLastEmailReceived = "Unknown"
            'okay now strip off the email address
            Dim from As String = ""
            ' A blank gLastEmailReceived has just been set to "Unknown" on the shared field
            ' itself, not only for this call. Angle brackets are stripped, so a sender written as
            ' name followed by a bracketed address is inserted without the brackets.
            from = gLastEmailReceived
            from = Replace(from, "<", "")
            from = Replace(from, ">", "")
            PassNumber = 0
            While sOut.ToUpper.Contains("$FROM") And PassNumber < 50
                sOut = FindReplace(sOut, "$from", from)
                PassNumber += 1
            End While
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of email from variable(" & Erl.ToString & "): " & ex.Message)
        End Try
        Try
            'Device Value - Address based
            PassNumber = 0
            ' Device-value tokens look like $$DVA:address:. bof and eol are 1-based InStr
            ' positions, and the address is cut from the upper-cased text starting right after the
            ' prefix.
            While sOut.ToUpper.Contains("$$DVA:") And PassNumber < 50

                ' First find the start of the voice command.
                bof = InStr(sOut.ToUpper, "$$DVA:")

                If bof <= 0 Then Exit While

                ' Now find the closing ":" delimiter.
                eol = InStr(bof + 6, sOut.ToUpper, ":")
                ' eol is searched from bof + 6, the position after the prefix, so it finds the
                ' colon that closes the address. An address containing ':' therefore cannot be
                ' written in a token.
                If eol <= bof Then Exit While

                ' Extract the device ref (there can,
                ' unfortunately, be spaces).
                Try
                    ' This turns 1-based positions into Substring's 0-based ones: start bof + 5 is
                    ' the first character after "$$DVA:", and length eol - (bof + 6) stops before
                    ' the closing colon. Example: "A $$DVA:B1: C" gives bof 3 and eol 11, so start
                    ' 8 and length 2, which is "B1".
                    dev_addr = sOut.ToUpper.Substring(bof + 5, eol - (bof + 6))
                Catch ex As Exception
                    Exit While
                End Try

                Try
                    ' Get the device value
                    dev = Nothing
                    Try
                        dev = GetDeviceByAddress(dev_addr)
                    Catch ex As Exception
                        dev = Nothing
                    End Try
                    If dev Is Nothing Then
                        ' A missing device inserts -1 rather than failing the substitution.
                        rv = -1
                    Else
                        rv = dev.HSdevValue
                    End If

                    ' Put the value header differently due to difference between AGI and A2T commands
                    sOut = FindReplace(sOut, "$$DVA:" & dev_addr & ":", rv.ToString)
                Catch ex As Exception
                    Exit While
                End Try
                PassNumber += 1
            End While

        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device value by Address: " & ex.Message)
        End Try
        Try
            'Device Value - Code based
            PassNumber = 0
            ' Same parsing as the address form. The upper-cased code still finds its device
            ' because GetDeviceByCode compares ignoring case.
            While sOut.ToUpper.Contains("$$DVC:") And PassNumber < 50

                ' First find the start of the voice command.
                bof = InStr(sOut.ToUpper, "$$DVC:")

                If bof <= 0 Then Exit While

                ' Now find the closing ":" delimiter.
                eol = InStr(bof + 6, sOut.ToUpper, ":")
                If eol <= bof Then Exit While

                ' Extract the device ref (there can,
                ' unfortunately, be spaces).
                Try
                    dev_addr = sOut.ToUpper.Substring(bof + 5, eol - (bof + 6))
                Catch ex As Exception
                    Exit While
                End Try

                ' Get the device value
                Try
                    dev = Nothing
                    Try
                        dev = GetDeviceByCode(dev_addr)
                    Catch ex As Exception
                        dev = Nothing
                    End Try
                    If dev Is Nothing Then
                        ' As with addresses, an unknown code is shown as -1.
                        rv = -1
                    Else
                        rv = dev.HSdevValue
                    End If


                    ' Put the value header differently due to difference between AGI and A2T commands
                    sOut = FindReplace(sOut, "$$DVC:" & dev_addr & ":", rv.ToString)
                Catch ex As Exception
                    Exit While
                End Try
                PassNumber += 1
            End While
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device value by Code: " & ex.Message)
        End Try
        Try
            'Device Value - Ref based
            PassNumber = 0
            While sOut.ToUpper.Contains("$$DVR:") And PassNumber < 50

                ' First find the start of the voice command.
                bof = InStr(sOut.ToUpper, "$$DVR:")

                If bof <= 0 Then Exit While

                ' Now find the closing ":" delimiter.
                eol = InStr(bof + 6, sOut.ToUpper, ":")
                If eol <= bof Then Exit While

                ' Extract the device ref (there can,
                ' unfortunately, be spaces).
                Try
                    dev_addr = sOut.ToUpper.Substring(bof + 5, eol - (bof + 6))
                    ' Reference tokens must be numeric. Anything else, such as $$DVR:abc:, ends
                    ' the whole reference section and leaves later reference tokens as typed.
                    If Not IsNumeric(dev_addr) Then Exit While
                    refnumber = Convert.ToInt32(dev_addr)
                Catch ex As Exception
                    Exit While
                End Try

                ' Get the device value
                Try
                    dev = Nothing
                    Try
                        dev = GetDeviceByRef(refnumber)
                    Catch ex As Exception
                        dev = Nothing
                    End Try
                    If dev Is Nothing Then
                        rv = -1
                    Else
                        rv = dev.HSdevValue
                    End If
                    ' The exact token is rebuilt from the extracted text, and FindReplace matches
                    ' it ignoring case.
                    sOut = FindReplace(sOut, "$$DVR:" & dev_addr & ":", rv.ToString)
                Catch ex As Exception
                    Exit While
                End Try
                PassNumber += 1
            End While

        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device value by reference: " & ex.Message)
        End Try
        Try
            'Device Status - Address based
            PassNumber = 0
            ' Status tokens: a found device is replaced by its CAPI status text, or by the HTML
            ' form when UseHTML is True, and a missing one by "Device Not Found".
            While sOut.ToUpper.Contains("$$DSA:") And PassNumber < 50

                ' First find the start of the voice command.
                bof = InStr(sOut.ToUpper, "$$DSA:")

                If bof <= 0 Then Exit While


                ' Now find the closing ":" delimiter.
                eol = InStr(bof + 6, sOut.ToUpper, ":")
                If eol <= bof Then Exit While

                ' Extract the device address (there can,
                ' unfortunately, be spaces).
                Try
                    dev_addr = sOut.ToUpper.Substring(bof + 5, eol - (bof + 6))
                Catch ex As Exception
                    Exit While
                End Try
                Try
                    ' Get the device value
                    dev = Nothing
                    Try
                        dev = GetDeviceByAddress(dev_addr)
                    Catch ex As Exception
                        dev = Nothing
                    End Try
                    If Not dev Is Nothing Then
                        ' CAPIGetStatus is given the device object here, while the string tokens
                        ' further down pass the reference number instead.
                        cps = CAPICode.CAPIGetStatus(dev)
                        If UseHTML = True Then
                            sOut = FindReplace(sOut, "$$DSA:" & dev_addr & ":", cps.StatusHTML)
                        Else
                            sOut = FindReplace(sOut, "$$DSA:" & dev_addr & ":", cps.Status)
                        End If
                    Else
                        sOut = FindReplace(sOut, "$$DSA:" & dev_addr & ":", "Device Not Found")
                    End If
                Catch ex As Exception
                    'Do Nothing exception here is due to overrunning the string
                    Exit While
                End Try
                PassNumber += 1
            End While
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device status by Address: " & ex.Message)
        End Try
        Try
            'Device Status - Code Based
            PassNumber = 0
            While sOut.ToUpper.Contains("$$DSC:") And PassNumber < 50

                ' First find the start of the voice command.
                bof = InStr(sOut.ToUpper, "$$DSC:")

                If bof <= 0 Then Exit While

                ' Now find the closing ":" delimiter.
                eol = InStr(bof + 6, sOut.ToUpper, ":")

                If eol <= bof Then Exit While

                ' Extract the device address (there can,
                ' unfortunately, be spaces).
                Try
                    dev_addr = sOut.ToUpper.Substring(bof + 5, eol - (bof + 6))
                Catch ex As Exception
                    Exit While
                End Try
                Try
                    ' Get the device value
                    dev = Nothing
                    Try
                        dev = GetDeviceByCode(dev_addr)
                    Catch ex As Exception
                        dev = Nothing
                    End Try
                    If Not dev Is Nothing Then
                        cps = CAPICode.CAPIGetStatus(dev)
                        If UseHTML = True Then
                            sOut = FindReplace(sOut, "$$DSC:" & dev_addr & ":", cps.StatusHTML)
                        Else
                            sOut = FindReplace(sOut, "$$DSC:" & dev_addr & ":", cps.Status)
                        End If
                    Else
                        sOut = FindReplace(sOut, "$$DSC:" & dev_addr & ":", "Device Not Found")
                    End If

                Catch ex As Exception
                    'Do Nothing, exception here is due to overrunning the string
                    Exit While
                End Try
                PassNumber += 1
            End While
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device status by Code: " & ex.Message)
        End Try
        Try
            'Device Status - Ref Based
            PassNumber = 0
            While sOut.ToUpper.Contains("$$DSR:") And PassNumber < 50

                ' First find the start of the voice command.
                bof = InStr(sOut.ToUpper, "$$DSR:")

                If bof <= 0 Then Exit While

                ' Now find the closing ":" delimiter.
                eol = InStr(bof + 6, sOut.ToUpper, ":")
                If eol <= bof Then Exit While

                ' Extract the device address (there can,
                ' unfortunately, be spaces).
                Try
                    dev_addr = sOut.ToUpper.Substring(bof + 5, eol - (bof + 6))
                    ' A non-numeric reference ends the status-by-reference section, just as in the
                    ' value form.
                    If Not IsNumeric(dev_addr) Then Exit While
                    refnumber = 0
                    refnumber = Convert.ToInt32(dev_addr)
                Catch ex As Exception
                    Exit While
                End Try
                Try
                    ' Get the device value
                    dev = Nothing
                    Try
                        dev = GetDeviceByRef(refnumber)
                    Catch ex As Exception
                        dev = Nothing
                    End Try
                    If Not dev Is Nothing Then
                        cps = CAPICode.CAPIGetStatus(dev)
                        If UseHTML = True Then
                            sOut = FindReplace(sOut, "$$DSR:" & dev_addr & ":", cps.StatusHTML)
                        Else
                            sOut = FindReplace(sOut, "$$DSR:" & dev_addr & ":", cps.Status)
                        End If
                    Else
                        sOut = FindReplace(sOut, "$$DSR:" & dev_addr & ":", "Device Not Found")
                    End If
                    ' A second FindReplace of the same token follows the first, so one pass can
                    ' replace two occurrences of the same $$DSR token. The inner If evaluates only
                    ' the chosen branch, so cps is not read when dev is Nothing.
                    sOut = FindReplace(sOut, "$$DSR:" & dev_addr & ":", If(dev Is Nothing, "Device Not Found", If(UseHTML, cps.StatusHTML, cps.Status)))
                Catch ex As Exception
                    'Do Nothing, exception here is due to overrunning the string
                    Exit While
                End Try
                PassNumber += 1
            End While
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device status by reference: " & ex.Message)
        End Try
        Try
            'Device String - Address Based
            PassNumber = 0
            ' String tokens ($$DTA, $$DTC and $$DTR) are parsed like the others and filled from
            ' the device's CAPI status.
            While sOut.ToUpper.Contains("$$DTA:") And PassNumber < 50

                ' First find the start of the voice command.
                bof = InStr(sOut.ToUpper, "$$DTA:")

                If bof <= 0 Then Exit While

                ' Now find the closing ":" delimiter.
                eol = InStr(bof + 6, sOut.ToUpper, ":")

                If eol <= bof Then Exit While

                ' Extract the device address (there can,
                ' unfortunately, be spaces).
                Try
                    dev_addr = sOut.ToUpper.Substring(bof + 5, eol - (bof + 6))
                Catch ex As Exception

                    Exit While
                End Try

                Try
                    ' Get the device value
                    Dim StringControl As String
                    dev = Nothing
                    Try
                        dev = GetDeviceByAddress(dev_addr)
                    Catch ex As Exception
                        dev = Nothing
                    End Try

                    If Not dev Is Nothing Then
                        cps = CAPICode.CAPIGetStatus(dev.HSRef)
                        StringControl = cps.Status
                        ' StatusHTML wins whenever it is non-empty; UseHTML is not consulted for
                        ' string tokens.
                        If Not cps.StatusHTML = "" Then StringControl = cps.StatusHTML
                        sOut = FindReplace(sOut, "$$DTA:" & dev_addr & ":", StringControl)
                    Else
                        sOut = FindReplace(sOut, "$$DTA:" & dev_addr & ":", "Device Not Found")
                    End If

                Catch ex As Exception
                    'Do Nothing, exception here is due to overrunning the string
                    Exit While
                End Try
                PassNumber += 1
            End While
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device string(text) by Address: " & ex.Message)
        End Try
        Try
            'Device String - Code Based
            PassNumber = 0
            While sOut.ToUpper.Contains("$$DTC:") And PassNumber < 50

                ' First find the start of the voice command.
                bof = InStr(sOut.ToUpper, "$$DTC:")

                If bof <= 0 Then Exit While

                ' Now find the closing ":" delimiter.
                eol = InStr(bof + 6, sOut.ToUpper, ":")
                If eol <= bof Then Exit While

                ' Extract the device address (there can,
                ' unfortunately, be spaces).
                Try
                    dev_addr = sOut.ToUpper.Substring(bof + 5, eol - (bof + 6))
                Catch ex As Exception
                    Exit While
                End Try

                Try
                    ' Get the device value
                    Dim StringControl As String
                    dev = Nothing
                    Try
                        ' Code lookup as in the value-by-code form; a miss inserts "Device Not
                        ' Found".
                        dev = GetDeviceByCode(dev_addr)
                    Catch ex As Exception
                        dev = Nothing
                    End Try

                    If Not dev Is Nothing Then
                        cps = CAPICode.CAPIGetStatus(dev.HSRef)
                        StringControl = cps.Status
                        If Not cps.StatusHTML = "" Then StringControl = cps.StatusHTML
                        sOut = FindReplace(sOut, "$$DTC:" & dev_addr & ":", StringControl)
                    Else
                        sOut = FindReplace(sOut, "$$DTC:" & dev_addr & ":", "Device Not Found")
                    End If
                Catch ex As Exception
                    Exit While
                End Try
                PassNumber += 1
            End While
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device string(text) by Code: " & ex.Message)
        End Try
        Try
            'Device String - Ref Based
            PassNumber = 0
            While sOut.ToUpper.Contains("$$DTR:") And PassNumber < 50

                ' First find the start of the voice command.
                bof = InStr(sOut.ToUpper, "$$DTR:")

                If bof <= 0 Then Exit While

                ' Now find the closing ":" delimiter.
                eol = InStr(bof + 6, sOut.ToUpper, ":")
                If eol <= bof Then Exit While

                ' Extract the device address (there can,
                ' unfortunately, be spaces).
                Try
                    dev_addr = sOut.ToUpper.Substring(bof + 5, eol - (bof + 6))
                    ' The same numeric rule applies as in the other reference forms.
                    If Not IsNumeric(dev_addr) Then Exit While
                    refnumber = 0
                    refnumber = Convert.ToInt32(dev_addr)
                Catch ex As Exception
                    Exit While
                End Try
                Try
                    ' Get the device value
                    Dim StringControl As String
                    dev = Nothing
                    Try
                        dev = GetDeviceByRef(refnumber)
                    Catch ex As Exception
                        dev = Nothing
                    End Try

                    If Not dev Is Nothing Then
                        cps = CAPICode.CAPIGetStatus(dev.HSRef)
                        StringControl = cps.Status
                        If Not cps.StatusHTML = "" Then StringControl = cps.StatusHTML
                        sOut = FindReplace(sOut, "$$DTR:" & dev_addr & ":", StringControl)
                    Else
                        sOut = FindReplace(sOut, "$$DTR:" & dev_addr & ":", "Device Not Found")
                    End If
                    ' As in the status-by-reference form, a second replacement of the same token
                    ' follows. StringControl is only read when dev exists.
                    sOut = FindReplace(sOut, "$$DTR:" & dev_addr & ":", If(dev Is Nothing, "Device Not Found", StringControl))
                Catch ex As Exception
                    Exit While
                End Try
                PassNumber += 1
            End While
        Catch ex As Exception
            WriteMon("Error", "Exception in Replacement of device string(text) by reference: " & ex.Message)
        End Try

        ' Any token that could not be expanded stays in the text as typed.
        Return sOut

    End Function

    ''' <summary>
    ''' loc is ignored. The value is read from settings.ini through GetSettingWithFile, with
    ''' defaultval used for a missing or empty value.
    ''' </summary>
    Public Function GetConfigSetting(ByVal loc As String, ByVal section As String, ByVal key As String, Optional ByVal defaultval As String = "") As String

        GetConfigSetting = GetSettingWithFile(loc, section, key, defaultval, "")

    End Function

    ''' <summary>
    ''' Reads from the Config folder under the application base directory, with or without its
    ''' closing separator (mono-service gives none). An empty stored value comes back
    ''' as strDefault, as does any exception.
    ''' </summary>
    Public Function GetSettingWithFile(ByVal strLoc As String, ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String, ByVal strFileName As String) As String
        Try

            Dim s As String = ""
            Dim inif As CiniFile
            Dim starting As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
            Dim filepath As String = ""

            ' A named file gets a new CiniFile on every call, so nothing is cached between reads.
            If strFileName <> "" Then
                filepath = starting & "\Config\" & strFileName
                inif = New CiniFile
                inif.INIFile = filepath
                s = inif.GetFile(strSection, strKey)
            Else
                filepath = starting & "\Config\settings.ini"
                ' settings.ini is read through the shared gSettingsINI once it exists. Before
                ' that, a CiniFile is created just for this read.
                If gSettingsINI Is Nothing Then
                    inif = New CiniFile
                    inif.INIFile = filepath
                    s = inif.GetFile(strSection, strKey)
                Else
                    s = gSettingsINI.GetFile(strSection, strKey)
                End If
            End If

            ' An empty stored value cannot be told apart from a missing one; both give strDefault.
            If s = "" Then s = strDefault

            Return s
        Catch ex As Exception
            ' A Nothing section or key is shown as "NOTHING" in the log text only.
            If strSection Is Nothing Then strSection = "NOTHING"
            If strKey Is Nothing Then strKey = "NOTHING"
            WriteMon("Error", "In GetSettingsWithFile, section: " & strSection & " key: " & strKey & "->" & ex.Message)
        End Try
        Return strDefault
    End Function

    ''' <summary>
    ''' not_used is ignored, and both branches pass the same file name, where "" means settings.ini.
    ''' With notify set, a setup-change event carries the section, the key and the value after the
    ''' write.
    ''' </summary>
    Public Sub SaveConfigSetting(ByVal not_used As String, ByVal section As String, ByVal key As String, ByVal Value As Object, Optional ByVal notify As Boolean = False, Optional ByVal inifile As String = "")

        If inifile = "" Then
            SaveSettingWithFile(section, key, Value, "")
        Else
            SaveSettingWithFile(section, key, Value, inifile)
        End If
        If notify Then SyvoNiaEvents.SetSetupChangeEvent(section, key, Value)

    End Sub

    ''' <summary>
    ''' Drops the location argument and forwards to the four-argument overload.
    ''' </summary>
    Public Sub SaveSettingWithFile(ByVal loc_Renamed As String, ByVal section As String, ByVal key As String, ByVal Value As String, ByVal FileName As String)

        SaveSettingWithFile(section, key, Value, FileName)

    End Sub

    Public Sub SaveSettingWithFile(ByVal section As String, ByVal key As String, ByVal Value As String, ByVal FileName As String)

        Try
            Dim inif As CiniFile
            Dim filepath As String = ""

            ' Writes are skipped silently while gPauseSystem is True or when no section is given.
            If section = "" Or gPauseSystem = True Then Exit Sub
            If Value Is Nothing Then Value = ""

            Dim starting As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
            If FileName <> "" Then
                ' A named file gets a fresh CiniFile under the Config folder for this single
                ' write.
                filepath = starting & "\Config\" & FileName
                inif = New CiniFile
                inif.INIFile = filepath
                inif.WriteFile(section, key, Value)
            Else
                filepath = starting & "\Config\settings.ini"
                ' The default file is written only through gSettingsINI. If it is Nothing, the
                ' exception is logged and nothing is written.
                gSettingsINI.WriteFile(section, key, Value)
            End If
        Catch ex As Exception
            WriteMon("Error", "In SaveSettingWithFile: " & ex.Message)
        End Try


    End Sub


    ''' <summary>
    ''' Mirrors SaveSettingWithFile, with the same pause and empty-section rules and the same choice
    ''' of file, but removes the key instead of writing it.
    ''' </summary>
    Public Sub DeleteSettingWithFile(ByVal section As String, ByVal key As String, ByVal FileName As String)


        Try
            Dim inif As CiniFile
            Dim filepath As String = ""

            If section = "" Or gPauseSystem = True Then Exit Sub
            Dim starting As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
            If FileName <> "" Then
                filepath = starting & "\Config\" & FileName
                inif = New CiniFile
                inif.INIFile = filepath
                inif.DeleteSetting(section, key)
            Else
                filepath = starting & "\Config\settings.ini"
                gSettingsINI.DeleteSetting(section, key)
            End If
        Catch ex As Exception
            WriteMon("Error", "In SaveSettingWithFile: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Serializes with BinaryFormatter into bteOut. A type that cannot be serialized is logged and
    ''' gives False. A Nothing input returns False and leaves bteOut untouched.
    ''' </summary>
    Friend Function SerializeObject(ByRef ObjIn As Object, ByRef bteOut() As Byte) As Boolean
        If ObjIn Is Nothing Then Return False
        Dim oStream As New System.IO.MemoryStream
        Dim oFormatter As New BinaryFormatter()
        Try
            oFormatter.Serialize(oStream, ObjIn)
            ' The ReDim is immediately replaced by ToArray's copy of exactly the written length.
            ReDim bteOut(CInt(oStream.Length - 1))
            bteOut = oStream.ToArray()
            Return True
        Catch ex As Exception
            Call WriteMon("Error", " Serializing object " & ObjIn.ToString & " :" & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The same serialization written as two upper-case hex digits per byte, so bytes 10 and 255
    ''' become "0AFF". The string overload of DeSerializeObject reads this form back.
    ''' </summary>
    Friend Function SerializeObject(ByRef ObjIn As Object, ByRef HexOut As String) As Boolean
        If ObjIn Is Nothing Then Return False
        Dim oStream As New System.IO.MemoryStream
        Dim oFormatter As New BinaryFormatter()
        Try
            oFormatter.Serialize(oStream, ObjIn)
            Dim bteOut(CInt(oStream.Length - 1)) As Byte
            bteOut = oStream.ToArray()
            HexOut = ""
            For ii As Integer = 0 To bteOut.Length - 1
                HexOut = HexOut & bteOut(ii).ToString("x2").ToUpper
            Next
            Return True
        Catch ex As Exception
            Call WriteMon("Error", " Serializing (Hex) object " & ObjIn.ToString & " :" & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' ObjOut must hold a sample instance. Only its runtime type is used, and the result must be
    ''' exactly that type; a derived type is rejected. ObjOut is set to Nothing before
    ''' deserializing, so on any failure after that point the caller's variable is left Nothing.
    ''' </summary>
    Public Function DeSerializeObject(ByRef bteIn() As Byte, ByRef ObjOut As Object) As Boolean
        If bteIn Is Nothing Then Return False
        If bteIn.Length < 1 Then Return False
        If ObjOut Is Nothing Then Return False
        Dim oStream As System.IO.MemoryStream
        Dim oFormatter As New BinaryFormatter()
        Try
            Dim t As System.Type = ObjOut.GetType
            ObjOut = Nothing
            oStream = New System.IO.MemoryStream(bteIn)
            Dim otemp As Object = oFormatter.Deserialize(oStream)
            If otemp Is Nothing Then Return False
            ' The type check compares exact types, so a result of a subclass of the sample's type
            ' also returns False.
            If otemp.GetType.Equals(t) = False Then Return False
            ObjOut = otemp
            If ObjOut Is Nothing Then Return False
            Return True
        Catch ioi As InvalidCastException
            Return False
        Catch ex As Exception
            ' For exceptions thrown after ObjOut was cleared, the second message is the one
            ' logged.
            If Not ObjOut Is Nothing Then
                Call WriteMon("Error", "DeSerializing object (byte) to " & ObjOut.GetType.ToString & ": " & ex.Message & " Source=" & ex.Source)
            Else
                Call WriteMon("Error", "DeSerializing object (byte): " & ex.Message & " Source=" & ex.Source)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads text made by the hex SerializeObject, two characters per byte. Unlike the byte
    ''' overload, the hex is parsed before ObjOut is cleared, so bad hex text leaves the caller's
    ''' object in place and the log names its type.
    ''' </summary>
    Public Function DeSerializeObject(ByRef HexIn As String, ByRef ObjOut As Object) As Boolean
        If HexIn Is Nothing Then Return False
        If String.IsNullOrEmpty(HexIn.Trim) Then Return False
        If ObjOut Is Nothing Then Return False
        Dim oStream As System.IO.MemoryStream
        Dim oFormatter As New BinaryFormatter()
        Try
            ' The byte count is half the text length. An odd length makes the last Substring run
            ' past the end and drop into the Catch.
            Dim buf(CInt(HexIn.Length / 2 - 1)) As Byte
            For i As Integer = 0 To buf.Length - 1
                buf(i) = Byte.Parse(HexIn.Substring(i * 2, 2), System.Globalization.NumberStyles.HexNumber)
            Next
            Dim t As System.Type = ObjOut.GetType
            ObjOut = Nothing
            oStream = New System.IO.MemoryStream(buf)
            Dim otemp As Object = oFormatter.Deserialize(oStream)
            If otemp Is Nothing Then Return False
            If otemp.GetType.Equals(t) = False Then Return False
            ObjOut = otemp
            If ObjOut Is Nothing Then Return False
            Return True
        Catch ioi As InvalidCastException
            Return False
        Catch ex As Exception
            If Not ObjOut Is Nothing Then
                Call WriteMon("Error", " DeSerializing object (HEX) to " & ObjOut.GetType.ToString & ": " & ex.Message)
            Else
                Call WriteMon("Error", " DeSerializing object (HEX): " & ex.Message)
            End If
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Parses speaker client text of the form "host", "host:instance" or "host:instance:hst". For
    ''' example "den:2:hst" gives Host "den", Instance "2" and HSTouch True. Without an instance the
    ''' instance is "*", and four or more parts, or blank input, return Nothing. SCString writes the
    ''' host:instance part back.
    ''' </summary>
    Friend Function SCStringDecode(ByVal sIN As String) As clsSpeakerClientInfo
        SCStringDecode = Nothing
        Dim SC As clsSpeakerClientInfo = Nothing

        If sIN Is Nothing Then Return SC

        If String.IsNullOrEmpty(sIN.Trim) Then Return SC

        SC = New clsSpeakerClientInfo

        'Check if ":"
        If Not sIN.Contains(":") Then
            'old mode
            SC.Host = sIN.Trim
            ' Plain host text matches any instance, shown as "*".
            SC.Instance = "*"
            SC.HSTouch = False
            Return SC
        End If

        Dim csplit() As String = Split(sIN, ":")
        If csplit Is Nothing Then Return Nothing
        If csplit.Length = 1 Then
            SC.Host = csplit(0).Trim
            SC.Instance = "*"
            SC.HSTouch = False
            Return SC
        End If
        If csplit.Length = 2 Then
            SC.Host = csplit(0).Trim
            SC.Instance = csplit(1).Trim
            SC.HSTouch = False
            Return SC
        End If
        If csplit.Length = 3 Then
            SC.Host = csplit(0).Trim
            SC.Instance = csplit(1).Trim
            If csplit(2) Is Nothing Then csplit(2) = ""
            ' Only a third part of "hst", in any case, turns HSTouch on; anything else leaves it
            ' False.
            SC.HSTouch = IIf(csplit(2).Trim.ToLower = "hst", True, False)
            Return SC
        End If
        Return Nothing


    End Function

    ''' <summary>
    ''' Return true if event contains a wait action (used in advanced break processing)
    ''' </summary>
    Public Function EventContainsWaitAction(ByRef ei As EventItem) As Boolean

        ' Scans the event's actions in order and stops at the first qualifying one: a wait longer
        ' than 5 seconds, or a speak action with audio_wait set. Global actions are scanned the
        ' same way only when the event holds an ACTION_GLOBAL_ACTIONS entry and nothing has
        ' qualified yet. A missing event, or any exception, returns False.
        Dim evname As String = ei.event_name
        Dim ev As EventClass
        Dim action As EvAct_BASE

        Try
            ev = EventManager.GetEvent(ei.evref)
        Catch ex As Exception
            ev = Nothing
            Call WriteMon("Warning", "In ProcessEventItem, Cannot process event " & ei.event_name & ", it was deleted")
        End Try

        If ev Is Nothing Then Return False

        ' determine if we should break
        Dim binContainsWait As Boolean = False
        Dim binGlobalActionOFF As Boolean = False

        Try
            For Each action In ev.GetEventActions
                If action Is Nothing Then Continue For
                If action.Action_Type = ACTION_TYPE.ACTION_GLOBAL_ACTIONS Then binGlobalActionOFF = True
                If action.Action_Type = ACTION_TYPE.ACTION_WAIT Then
                    Dim Wact As EvACT_WAIT
                    Wact = Nothing
                    Try
                        Wact = CType(action, EvACT_WAIT)
                    Catch ex As Exception
                        Wact = Nothing
                    End Try
                    If Wact Is Nothing Then Continue For
                    ' Waits of 5 seconds or less do not count, so a 5-second wait leaves the
                    ' result False while a 6-second one makes it True.
                    If Wact.WaitPeriod.TotalSeconds > 5 Then
                        binContainsWait = True
                        Exit For
                    End If
                End If
                If action.Action_Type = ACTION_TYPE.ACTION_SPEAK Then
                    Dim SAct As EvACT_SPEAK
                    SAct = Nothing
                    Try
                        SAct = CType(action, EvACT_SPEAK)
                    Catch ex As Exception
                        SAct = Nothing
                    End Try
                    If SAct Is Nothing Then Continue For
                    If SAct.audio_wait = True Then
                        binContainsWait = True
                        Exit For
                    End If
                End If
            Next
            ' Global actions are examined only when a global-actions entry was seen and the
            ' ordinary actions did not already decide.
            If binGlobalActionOFF AndAlso binContainsWait = False Then
                For Each action In ev.GetEventGlobalActions
                    If action Is Nothing Then Continue For
                    If action.Action_Type = ACTION_TYPE.ACTION_WAIT Then
                        Dim Wact As EvACT_WAIT
                        Wact = Nothing
                        Try
                            Wact = CType(action, EvACT_WAIT)
                        Catch ex As Exception
                            Wact = Nothing
                        End Try
                        If Wact Is Nothing Then Continue For
                        If Wact.WaitPeriod.TotalSeconds > 5 Then
                            binContainsWait = True
                            Exit For
                        End If
                    End If
                    If action.Action_Type = ACTION_TYPE.ACTION_SPEAK Then
                        Dim SAct As EvACT_SPEAK
                        SAct = Nothing
                        Try
                            SAct = CType(action, EvACT_SPEAK)
                        Catch ex As Exception
                            SAct = Nothing
                        End Try
                        If SAct Is Nothing Then Continue For
                        If SAct.audio_wait = True Then
                            binContainsWait = True
                            Exit For
                        End If
                    End If
                Next
            End If
            Return binContainsWait
        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Splits thread names of the form type_date_name on "_". At least three parts are needed,
    ''' otherwise the type and name stay empty and dteDate is left untouched. Parts after the date
    ''' are joined again with "_", so names may contain underscores: "EV_x_my_event" gives type
    ''' "EV", the fallback date because "x" is not a date, and name "my_event".
    ''' </summary>
    Public Sub GetThreadName(ByVal sInput As String, ByRef sType As String, ByRef dteDate As Date, ByRef sName As String)

        Dim sAryDetail() As String
        Dim i As Integer
        Dim upperBound As Integer

        Try
            sType = ""
            sName = ""
            If InStr(sInput, "_") = 0 Then
                Exit Sub
            End If

            sAryDetail = Split(sInput, "_")

            upperBound = UBound(sAryDetail)

            If upperBound < 2 Then Exit Sub

            sType = sAryDetail(0)

            If IsDate(sAryDetail(1)) Then
                dteDate = sAryDetail(1)
            Else
                ' A date part that IsDate rejects gets a fixed fallback date.
                dteDate = #1/1/1980#
            End If

            If upperBound > 2 Then
                For i = 2 To upperBound
                    sName = sName & sAryDetail(i)
                    If i < upperBound Then
                        sName = sName & "_"
                    End If
                Next i
            Else
                sName = sAryDetail(2)
            End If

        Catch ex As Exception
            WriteMon("Error", "Error in GetThreadName for " & sInput & ", " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns False only when the event's EVNO_LOG flag is set. A Nothing event, or an exception
    ''' while reading the flag, gives True.
    ''' </summary>
    Public Function EvLog(ByRef ev As EventClass) As Boolean
        EvLog = True
        Try
            If Not ev Is Nothing Then
                If ev.MiscCheck(Classes.evMISC.EVNO_LOG) Then
                    EvLog = False
                    Exit Function
                Else
                    EvLog = True
                End If
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Reads the whole file as text after FixPath has normalized the separators. A missing file
    ''' gives "", while other read errors reach the caller.
    ''' </summary>
    Public Function GetFile(ByVal fname As String) As String
        Dim fndx As String
        Dim fpath As String
        Dim objRead As StreamReader
        Dim res As String

        fndx = fname
        fpath = FixPath(fname)

        If Not File.Exists(fpath) Then
            Return ""
        End If

        objRead = New StreamReader(fpath)
        res = objRead.ReadToEnd
        objRead.Close()
        Return res

    End Function
    ''' <summary>
    ''' Replaces only the first case-insensitive match at or after the 1-based StartAt and keeps the
    ''' rest of the text as written. Example: ("A $time B", "$TIME", "9") finds position 3 and
    ''' returns "A 9 B". No match returns SearchLine unchanged, and Nothing arguments throw.
    ''' </summary>
    Public Function FindReplace(ByVal SearchLine As String, ByVal SearchFor As String, ByVal ReplaceWith As String, Optional ByVal StartAt As Integer = 1) As String
        Dim pos As Integer
        Dim Result As String = ""

        pos = InStr(StartAt, SearchLine.ToUpper, SearchFor.ToUpper)
        Result = SearchLine

        If pos <> 0 Then
            Result = ""

            If pos > 1 Then
                Result = Left(SearchLine, pos - 1)
            End If

            Result += ReplaceWith

            ' The tail is appended only if the match did not end at the last character. Its length
            ' is SearchLine.Length - pos - SearchFor.Length + 1, which is 9 - 3 - 5 + 1 = 2 in the
            ' example above, giving " B".
            If pos + SearchFor.Length - 1 < SearchLine.Length Then
                Result += Right(SearchLine, SearchLine.Length - pos - SearchFor.Length + 1)
            End If
        End If

        Return Result

    End Function
    ''' <summary>
    ''' Builds the list of values offered between StartValue and EndValue, starting with StartValue,
    ''' in steps chosen to keep fewer than 500 of them. Equal ends return just that value, and an
    ''' infinite range returns an empty array.
    ''' </summary>
    Public Function DropListRangeCalculator(ByVal StartValue As Double, ByVal EndValue As Double, ByVal Divisor As Double) As Double()

        Dim stepsize As Double = 0
        Dim count As Integer = 0
        Dim dweight As Double
        Dim stepnow As Double
        Dim range As Double
        Dim retval As New List(Of Double)
        Dim neg As Boolean = False
        Dim endv As Double
        Dim startv As Double
        Dim ii As Integer

        Divisor = 0
        If StartValue = EndValue Then
            retval.Add(StartValue)
            Return retval.ToArray()
        End If
        ' Do the subtraction, make sure to compensate if subtracting a negative number in the case where from is negative
        If StartValue > EndValue Then
            neg = True
            startv = StartValue
            endv = EndValue
        Else
            startv = StartValue
            endv = EndValue
        End If
        ' range is always the positive distance between the ends; neg records the direction.
        If neg = True Then
            range = startv - endv
        Else
            range = endv - startv
        End If

        ' Get out if infinity
        If range = Double.PositiveInfinity Then
            Return retval.ToArray()
        End If

        ' The step is the smallest power of two that brings range divided by step below 500. A
        ' range of 100 gives step 1, 1000 gives 4 (since 1000 / 2 is exactly 500, not below it),
        ' and 10000 gives 32.
        If Divisor = 0 Or range > 500 Then

            ' Make sure that the difference in values gives us 2 to 500 steps
            ' Determine the largest power of 2 we can divide by and get a whole number greater than 1.
            stepsize = 0
            count = 0
            Do
                stepsize = 2 ^ count
                count += 1
                dweight = range / stepsize
            Loop Until dweight < 500

        Else
            stepsize = Divisor
        End If

        ' Decrement if we have to
        If neg Then
            ' For a descending range the step is negated, so the For counts down from StartValue
            ' toward EndValue.
            stepsize = stepsize * -1
        End If

        ' The first value is always kept exactly. Each later value is kept raw when stepnow +
        ' stepsize exceeds endv and is otherwise rounded with Convert.ToInt32, which in an
        ' ascending range keeps only the last value raw. No more than 4000 values are produced.
        For stepnow = startv To endv Step stepsize
            ii += 1
            If ii > 4000 Then Exit For
            If stepnow = startv Then
                retval.Add(stepnow)
            Else
                If stepnow + stepsize > endv Then
                    retval.Add(stepnow)
                Else
                    retval.Add(Convert.ToInt32(stepnow))
                End If
            End If
        Next
        Return retval.ToArray()

    End Function

    ''' <summary>
    ''' Finds the control that matches Value among the device's controls from CAPIGetAllControls(dv,
    ''' True). A ranged control wins if Value lies inside its inclusive range, and that control
    ''' object is changed: ControlValue becomes Value and Label becomes prefix + value + suffix. For
    ''' example, range 0–99 with prefix "Dim ", suffix "%" and Value 40 gives "Dim 40%". Otherwise
    ''' the first control whose numeric ControlValue equals Value is returned, and no match gives
    ''' Nothing.
    ''' </summary>
    Public Function GetDeviceCAPIControlMatch(ByRef dv As Classes.DeviceClass, ByVal Value As Double) As CAPI.CAPIControl
        GetDeviceCAPIControlMatch = Nothing
        If (dv Is Nothing) Then Return GetDeviceCAPIControlMatch

        Dim capiClist As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dv, True)
        If capiClist Is Nothing Then Return Nothing
        If capiClist.Count < 1 Then Return Nothing


        Dim capiCTemp As CAPI.CAPIControl = Nothing
        Dim capiC As CAPI.CAPIControl = Nothing
        For Each capiCTemp In capiClist
            If capiCTemp Is Nothing Then Continue For
            If Not capiCTemp.Range Is Nothing Then
                ' A ranged control whose range does not cover Value is skipped outright and never
                ' compared by ControlValue.
                If Not (Value >= capiCTemp.Range.RangeStart And Value <= capiCTemp.Range.RangeEnd) Then Continue For
                capiCTemp.ControlValue = Value
                capiCTemp.Label = capiCTemp.Range.RangeStatusPrefix & CType(Value, String) & capiCTemp.Range.RangeStatusSuffix
                capiC = capiCTemp
                Return capiC
            End If
            If Not IsNumeric(capiCTemp.ControlValue) Then Continue For
            Try
                If Convert.ToDouble(capiCTemp.ControlValue) = Value Then
                    capiC = capiCTemp
                    Return capiC
                End If
            Catch excD1 As Exception

            End Try
        Next
        Return capiC

    End Function

    ''' <summary>
    ''' Returns the device itself, not a reference number. A device matches when its trimmed,
    ''' upper-cased name text equals loc_name in any of these forms: location + name, location2 +
    ''' name, location + location2 + name, location\\location2//name, location2 + location + name,
    ''' or the bare name. loc_name must not be Nothing, because the blank test runs before the Try.
    ''' </summary>
    Public Function GetDeviceRefUsingName(ByVal loc_name As String) As Classes.DeviceClass
        Dim dev As Classes.DeviceClass = Nothing


        If DeviceListSL.Count = 0 Or loc_name.Trim = "" Then Return Nothing

        Try

            Dim DevEnum As clsDeviceEnumeration = DV_Request(DeviceList_Request.Get_Enumerator)
            Do While Not DevEnum.Finished
                dev = DevEnum.GetNext
                If dev Is Nothing Then Continue Do
                ' Nothing location fields are set to "" on the device itself before the names are
                ' composed.
                If dev.HSLocation Is Nothing Then dev.HSLocation = ""
                If dev.HSLocation2 Is Nothing Then dev.HSLocation2 = ""
                If dev.HSName.Trim = "" Then Continue Do
                ' And binds tighter than Or, so the non-blank location tests apply only to the
                ' first two forms. Because the bare name also matches, the first device in
                ' enumeration order with that name wins even when several rooms share it.
                If (dev.HSLocation & " " & dev.HSName).Trim.ToUpper = loc_name.Trim.ToUpper And dev.HSLocation.Trim <> "" Or
                                  (dev.HSLocation2 & " " & dev.HSName).Trim.ToUpper = loc_name.Trim.ToUpper And dev.HSLocation2.Trim <> "" Or
                                  (dev.HSLocation & " " & dev.HSLocation2 & " " & dev.HSName).Trim.ToUpper = loc_name.Trim.ToUpper Or
                                  (dev.HSLocation & "\\" & dev.HSLocation2 & "//" & dev.HSName).Trim.ToUpper = loc_name.Trim.ToUpper Or
                                  (dev.HSLocation2 & " " & dev.HSLocation & " " & dev.HSName).Trim.ToUpper = loc_name.Trim.ToUpper Or
                                  dev.HSName.Trim.ToUpper = loc_name.Trim.ToUpper Then
                    Return dev
                End If
            Loop

        Catch ex As Exception
            WriteMon("Error", "GetDeviceRef error, " & ex.Message)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Formats "host:instance", writing blank parts as "*", so host "den" with a blank instance
    ''' gives "den:*". HSTouch is not written, and the passed object's Host and Instance are
    ''' normalized in place.
    ''' </summary>
    Friend Function SCString(ByVal SC As clsSpeakerClientInfo) As String
        SCString = ""
        If SC Is Nothing Then Return ""

        If SC.Host Is Nothing Then SC.Host = ""
        If String.IsNullOrEmpty(SC.Host.Trim) Then SC.Host = "*"
        If SC.Instance Is Nothing Then SC.Instance = ""
        If String.IsNullOrEmpty(SC.Instance.Trim) Then SC.Instance = "*"

        Return SC.Host.Trim & ":" & SC.Instance.Trim


    End Function
    ''' <summary>
    ''' Blocks the calling thread until ms milliseconds of clock time have passed, checking every
    ''' millisecond. At least one sleep happens even for 0 or negative ms.
    ''' </summary>
    Public Sub waitms(ByVal ms As Integer)
        Dim st As Date = Now.AddMilliseconds(ms)
        Do
            Thread.Sleep(1)
        Loop Until Now >= st
    End Sub

    ''' <summary>
    ''' Global conditions are grouped by TriggerGroupID: every condition inside a group must hold,
    ''' and any one group holding is enough. Example: group 1 has a true and a false condition and
    ''' group 2 one true condition; group 1 ends false and group 2 ends true, so the result is True.
    ''' Groups are only recognized where equal IDs sit next to each other in GetAll's order.
    ''' </summary>
    Public Function CheckGlobalConditions(ByRef ev As EventClass, ByVal timeval As Date) As Boolean
        ' return true if we have all conditions met or there are no conditions

        If ev Is Nothing Then Return False
        ' No group means no conditions, so the answer is True.
        If ev.EvGroup Is Nothing Then Return True

        Dim eg As EventGroup
        eg = ev.EvGroup
        Dim triggers As clsTriggersInEvent
        Dim events() As EvTrig_BASE = Nothing
        Dim trig As EvTrig_BASE = Nothing
        Dim binret As Boolean = False
        Dim lastTrigger As Short = -1

        Try


            ' A missing condition set is created empty on the group and then passes.
            If eg.GlobalConditions Is Nothing Then eg.GlobalConditions = New clsTriggersInEvent(-1, True)
            triggers = eg.GlobalConditions
            If triggers.Count = 0 Then Return True
            ' A timestamp before a fixed cutoff, including the zero date, makes the conditions
            ' fail without being evaluated.
            If timeval.Date < #1/1/2000# Then ' 0 date or null date passed
                Return False
            End If
            If timeval = System.DateTime.MinValue Then
                Return False
            End If
            events = triggers.GetAll
            If events Is Nothing Then Return True
            If events.Count < 1 Then Return True

            For Each trig In events
                If trig Is Nothing Then Continue For
                ' On reaching a new group ID, a previous group that stayed true ends the check
                ' with True; otherwise a new group starts out assumed true. The first trigger
                ' always starts a group, since binret begins False.
                If trig.TriggerGroupID <> lastTrigger Then
                    If binret Then Return True
                    lastTrigger = trig.TriggerGroupID
                    binret = True
                Else
                    ' Once a group has failed, its remaining triggers are skipped.
                    If Not binret Then Continue For
                End If
                Try
                    Select Case trig.TriggerType
                        Case TRIGGER_TYPE.TYPE_COUNTER
                            Dim et As EvTrig_COUNTER = CType(trig, EvTrig_COUNTER)
                            ' Most condition types are evaluated only when HasConditions(0) and
                            ' their Condition flag are both set; any other trigger leaves the
                            ' group unaffected.
                            If et.HasConditions(0) Then
                                If et.Condition = True Then
                                    If Not et.TriggerTrue Then binret = False
                                End If
                            End If
                        Case TRIGGER_TYPE.TYPE_DATE_DAY
                            Dim et As EvTrig_DATE_DAY = CType(trig, EvTrig_DATE_DAY)
                            If et.HasConditions(0) Then
                                If et.Condition = True Then
                                    If Not et.TriggerTrue(timeval) Then binret = False
                                End If
                            End If
                        Case TRIGGER_TYPE.TYPE_MOON_PHASE
                            Dim et As EvTrig_MOON_PHASE = CType(trig, EvTrig_MOON_PHASE)
                            If et.HasConditions(0) Then
                                If et.Condition = True Then
                                    If Not et.TriggerTrue(timeval) Then binret = False
                                End If
                            End If
                        Case TRIGGER_TYPE.TYPE_PLUGIN
                            Dim et As EvTrig_PLUGIN = CType(trig, EvTrig_PLUGIN)
                            ' Plugin conditions pass their PlugTriggerType to HasConditions and
                            ' are evaluated without checking Condition. An evRef still at -1 is
                            ' filled in from the event first.
                            If et.HasConditions(et.PlugTriggerType) Then
                                If et.evRef = -1 Then et.evRef = ev.evRef
                                If Not et.TriggerTrue(et.mvarTI) Then binret = False
                            End If
                        Case TRIGGER_TYPE.TYPE_TIME

                            Dim et As EvTrig_TIME = CType(trig, EvTrig_TIME)
                            If et.HasConditions(0) Then
                                If et.Condition = True Then
                                    ' Time conditions are given the event's evRef before
                                    ' evaluation.
                                    et.evRef = ev.evRef ' the eventgroup associated with this
                                    If Not et.TriggerTrue(timeval) Then binret = False
                                End If
                            End If
                        Case TRIGGER_TYPE.TYPE_TIMER
                            Dim et As EvTrig_TIMER = CType(trig, EvTrig_TIMER)
                            If et.HasConditions(0) Then
                                If et.Condition = True Then
                                    If Not et.TriggerTrue(timeval) Then binret = False
                                End If
                            End If
                        Case TRIGGER_TYPE.TYPE_VALUE_CHANGE
                            Dim et As EvTrig_DEVICE_VALUE = CType(trig, EvTrig_DEVICE_VALUE)
                            If et.HasConditions(0) Then
                                If et.Condition = True Then
                                    ' For "any device" conditions TriggerTrue receives the
                                    ' configured ref with zero values. For a specific device it
                                    ' receives the current and pending values and both invalid
                                    ' flags.
                                    If Not et.AnyDevice Then
                                        Dim dv As Classes.DeviceClass = Nothing
                                        Try
                                            ' The specific-device case reads DeviceListSL rather
                                            ' than DeviceListSync, and a missing device fails the
                                            ' group.
                                            dv = CType(Global_Lists.DeviceListSL(("K" + et.ev_trig_dvRef.ToString)), Classes.DeviceClass)
                                        Catch steExc As Exception
                                            dv = Nothing
                                        End Try
                                        If dv Is Nothing Then
                                            binret = False
                                        Else
                                            If Not et.TriggerTrue(dv.HSRef, dv.HSdevValue, dv.NewDevValue, dv.InvalidValue, dv.NEW_InvalidValue, timeval) Then binret = False
                                        End If
                                    Else
                                        ' If no re-arming is required, the Rearm flag will be false if anydevice is triggered
                                        ' only need do it once to test false
                                        If Not et.TriggerTrue(et.ev_trig_dvRef, 0, 0, False, False, timeval) Then
                                            binret = False
                                        End If
                                    End If

                                End If
                            End If

                        ' Phone conditions and unknown types leave the group's result unchanged.
                        ' So does an exception in any single condition, since the empty Catch
                        ' keeps binret as it was.
                        Case TRIGGER_TYPE.TYPE_PHONE
                        Case Else

                    End Select
                Catch ex As Exception

                End Try

            Next
            ' The last group's outcome decides when no earlier group returned True.
            If binret Then Return True
            Return False
        Catch ex As Exception
            Call WriteMon("Error", "Exception checking the group conditions for event " & EventName(ev) & ": " & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' The last reference handed out by GenDevRef, which also saves it as the LastDevRef setting.
    ''' </summary>
    Public GenDevRef_LastUsed As Integer
    ''' <summary>
    ''' Refs already issued by GenDevRef, so two callers cannot receive the same number before
    ''' either device reaches the list. Entries are not removed anywhere in this module.
    ''' </summary>
    Private dvRefReserved As New Collections.Concurrent.ConcurrentDictionary(Of Integer, Integer)
    ''' <summary>
    ''' Serializes GenDevRef so the counter and the reserved set are updated by one thread at a
    ''' time.
    ''' </summary>
    Private GenRefLock As New Object

    ''' <summary>
    ''' Hands out the next free reference in the range 2 to 9999. The counter moves up by one, goes
    ''' back to 2 after passing 9999, and skips numbers already in DeviceListSync or reserved. For
    ''' example, after 9999 the next try is 10000, which wraps to 2. With more than 9000 devices, -1
    ''' is returned after logging.
    ''' </summary>
    Public Function GenDevRef() As Integer
        'will create a new device ref- can be called many times
        If DeviceListSync.Count > 9000 Then
            Call WriteMon("Error", "Too many devices, cannot create more than 9000 devices")
            Return -1
        End If

        Dim i As Integer

        SyncLock GenRefLock
            While True
                ' A counter of 0 means nothing has been issued yet, so numbering starts at 2.
                If GenDevRef_LastUsed = 0 Then
                    i = 2
                    GenDevRef_LastUsed = i
                Else
                    i = GenDevRef_LastUsed
                    i += 1
                    GenDevRef_LastUsed = i
                    If i > 9999 Then
                        i = 2
                        GenDevRef_LastUsed = i
                    End If
                End If
                If i >= 2 Then
                    ' With an empty device list the first candidate is returned at once, without
                    ' being reserved or saved as LastDevRef.
                    If DeviceListSync.Count = 0 Then Return i
                    ' Check if this device is already created in the cache or if it is in use on server
                    If Not DeviceListSync.ContainsKey(("K" + i.ToString)) Then
                        If dvRefReserved Is Nothing Then
                            dvRefReserved = New Collections.Concurrent.ConcurrentDictionary(Of Integer, Integer)
                        End If
                        If Not dvRefReserved.ContainsKey(i) Then Exit While
                    End If
                End If
            End While
            ' now we have a new ref
            Try
                ' TryAdd records the ref so the loop above passes over it on later calls.
                dvRefReserved.TryAdd(i, i)
            Catch ex As Exception
            End Try
            ' The ref is saved so numbering can continue from it. The write goes through
            ' SaveSettingWithFile and is skipped while gPauseSystem is True.
            SaveConfigSetting("HomeSeer", "Settings", "LastDevRef", i.ToString)
            Return i
        End SyncLock

    End Function

    ''' <summary>
    ''' Counts days from today to the last day of the year: 0 on the final day and 1 on the day
    ''' before. Both dates are rebuilt from culture-formatted text, which drops the time of day. If
    ''' that text does not parse in the current culture, -1 is returned after logging.
    ''' </summary>
    Public Function DaysLeftInYear_Real() As Int16

        Dim year_day As String = "December 31, "
        year_day = year_day & Year(Now).ToString

        Try
            DaysLeftInYear_Real = DateDiff(DateInterval.Day, CType(Now.ToLongDateString, Date), CType(year_day, Date),
            FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        Catch ex As Exception
            WriteMon("Error", "Exception in DaysLeftInYear: " & ex.Message)
            Return -1
        End Try

    End Function

    Public Function DaysLeftInMonth_Real() As Int16

        ' For example, day 28 of a 30-day month leaves 2 days, and the last day gives 0.
        Return Date.DaysInMonth(Year(Now), Month(Now)) - Now.Day

    End Function

    ''' <summary>
    ''' WeekMode picks the first-week rule: 1 is the week holding the first day, 4 is the first
    ''' four-day week, and anything else is the first full week, all with weeks starting on Sunday.
    ''' The result is the year-end's week number minus today's.
    ''' </summary>
    Public Function WeeksLeftInYear_Real(Optional ByVal WeekMode As Integer = 0) As Int16

        Dim year_day As String = "December 31, "
        Dim cal As Globalization.GregorianCalendar
        Try
            year_day = year_day & Year(Now).ToString
            cal = New Globalization.GregorianCalendar
            Select Case WeekMode
                Case 1
                    WeeksLeftInYear_Real = CType(cal.GetWeekOfYear(CType(year_day, Date), CalendarWeekRule.FirstDay, DayOfWeek.Sunday) - cal.GetWeekOfYear(Now, CalendarWeekRule.FirstDay, DayOfWeek.Sunday), Int16)

                Case 4
                    WeeksLeftInYear_Real = CType(cal.GetWeekOfYear(CType(year_day, Date), CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Sunday) - cal.GetWeekOfYear(Now, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Sunday), Int16)
                Case Else
                    WeeksLeftInYear_Real = CType(cal.GetWeekOfYear(CType(year_day, Date), CalendarWeekRule.FirstFullWeek, DayOfWeek.Sunday) - cal.GetWeekOfYear(Now, CalendarWeekRule.FirstFullWeek, DayOfWeek.Sunday), Int16)

            End Select
        Catch ex As Exception
            WriteMon("Error", "Error in WeeksLeftInYear: " & ex.Message)
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' WeekMode has the same meaning as in WeeksLeftInYear_Real, with weeks starting on Sunday.
    ''' Exceptions give -1.
    ''' </summary>
    Public Function WeekNumber_Real(ByRef inDate As DateTime, Optional ByVal WeekMode As Integer = 0) As Int16
        'What week number is this?

        Dim cal As New Globalization.GregorianCalendar
        Try
            Select Case WeekMode
                Case 1
                    WeekNumber_Real = cal.GetWeekOfYear(inDate, CalendarWeekRule.FirstDay, DayOfWeek.Sunday)
                Case 4
                    WeekNumber_Real = cal.GetWeekOfYear(inDate, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Sunday)
                Case Else
                    WeekNumber_Real = cal.GetWeekOfYear(inDate, CalendarWeekRule.FirstFullWeek, DayOfWeek.Sunday)
            End Select
        Catch ex As Exception
            WriteMon("Error", "Exception in WeekNumber: " & ex.Message)
            Return -1
        End Try


    End Function

    ''' <summary>
    ''' Uses the Gregorian calendar whatever the culture, so February in a leap year gives 29.
    ''' </summary>
    Public Function DaysInMonth_Real(ByRef inDate As DateTime) As Int16

        Dim cal As New Globalization.GregorianCalendar
        Try
            DaysInMonth_Real = cal.GetDaysInMonth(inDate.Year, inDate.Month)
        Catch ex As Exception
            WriteMon("Error", "Exception in DaysInMonth: " & ex.Message)
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Uses the parity of the day of the year, not of the month, so day 32 of the year is Even.
    ''' </summary>
    Public Function EvenOddDay_Real(ByRef inDate As Date) As enumDAY_EvenOdd

        If (inDate.DayOfYear Mod 2) = 0 Then
            Return enumDAY_EvenOdd.Even
        Else
            Return enumDAY_EvenOdd.Odd
        End If

    End Function
    ''' <summary>
    ''' Uses the parity of the day of the month, so the 15th is Odd.
    ''' </summary>
    Public Function EvenOddMonth_Real(ByRef indate As Date) As enumDAY_EvenOdd

        If (indate.Day Mod 2) = 0 Then
            Return enumDAY_EvenOdd.Even
        Else
            Return enumDAY_EvenOdd.Odd
        End If

    End Function

    ''' <summary>
    ''' True when inDate falls on DOW and is the inst-th such weekday in ForMonth's month and year.
    ''' mm counts DOW occurrences from day 1 up to inDate. Example: in a month whose Mondays fall on
    ''' days 3, 10, 17, 24 and 31, day 24 gives mm 4 so FOURTH matches, and day 31 gives mm 5 so
    ''' both FIFTH and LAST match.
    ''' </summary>
    Public Function IsSpecialDay_Real(ByRef inDate As Date, ByRef DOW As DayOfWeek, ByRef inst As enumDAY_IS_TYPE, ByRef ForMonth As Date) As Boolean

        Dim jj As Integer
        Dim ss As String = ""
        Dim chk As Date
        Dim dt As Date
        Dim mm As Integer
        Dim ld As Date

        If inDate.DayOfWeek <> DOW Then Return False
        If inDate.Month <> ForMonth.Month Or inDate.Year <> ForMonth.Year Then Return False

        Try
            ' The first and last days of the month are produced by parsing "month name day, year"
            ' text, so this depends on the current culture accepting that form.
            Dim mName As String = MonthName(ForMonth.Month, False)
            ss = " 1, "
            ss = mName & ss
            ss = ss & ForMonth.Year.ToString
            dt = CType(ss, Date)
            ss = " " & System.DateTime.DaysInMonth(ForMonth.Year, ForMonth.Month).ToString & ", "
            ss = mName & ss
            ss = ss & ForMonth.Year.ToString
            ld = CType(ss, Date)
            mm = 0
            For jj = 1 To System.DateTime.DaysInMonth(ForMonth.Year, ForMonth.Month)
                chk = DateAdd(DateInterval.Day, jj - 1, dt)
                If chk.DayOfWeek = DOW Then mm += 1
                ' The count stops at inDate, so mm is inDate's position among that weekday's dates
                ' in the month.
                If DateDiff(DateInterval.Day, chk, inDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) = 0 Then Exit For
            Next
            Select Case inst
                Case enumDAY_IS_TYPE.FIRST
                    If mm = 1 Then Return True

                Case enumDAY_IS_TYPE.SECOND
                    If mm = 2 Then Return True

                Case enumDAY_IS_TYPE.THIRD
                    If mm = 3 Then Return True

                Case enumDAY_IS_TYPE.FOURTH
                    If mm = 4 Then Return True

                Case enumDAY_IS_TYPE.FIFTH
                    If mm = 5 Then Return True

                Case enumDAY_IS_TYPE.LAST
                    ' LAST also needs inDate within 7 days of the month's final day. Day 24 in the
                    ' example is exactly 7 days before day 31, so it is not LAST.
                    If mm < 3 Then Return False
                    If DateDiff(DateInterval.Day, inDate, ld, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 7 Then Return True

            End Select

        Catch ex As Exception
            WriteMon("Error", "Exception in IsSpecialDay: " & ex.Message)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns the date of the inst-th DOW in ForMonth, such as the second Tuesday. LAST maps to 9,
    ''' which no count reaches, so the loop ends with lastday holding the final DOW of the month.
    ''' With GetNext, a result already in the past is replaced by the same occurrence in the next
    ''' month. A requested fifth that does not exist also moves on to the next month. Exceptions
    ''' return DateTime.MinValue.
    ''' </summary>
    Public Function GetSpecialDay_Real(ByRef DOW As DayOfWeek, ByRef inst As enumDAY_IS_TYPE, ByRef ForMonth As Date, Optional ByVal GetNext As Boolean = False) As Date

        Dim jj As Integer
        Dim ss As String
        Dim chk As Date
        Dim dt As Date
        Dim ii As Integer
        Dim lastday As Date

        Try
            Dim monthname As String = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.GetMonthName(ForMonth.Month)
            ss = " 1, "
            ss = monthname & ss
            ss = ss & ForMonth.Year.ToString
            ' The month's first day is parsed from text built with the current culture's month
            ' name.
            dt = CType(ss, Date)
            ii = 0
            Select Case inst
                Case enumDAY_IS_TYPE.FIRST
                    ii = 1

                Case enumDAY_IS_TYPE.SECOND
                    ii = 2

                Case enumDAY_IS_TYPE.THIRD
                    ii = 3

                Case enumDAY_IS_TYPE.FOURTH
                    ii = 4

                Case enumDAY_IS_TYPE.FIFTH
                    ii = 5

                Case enumDAY_IS_TYPE.LAST
                    ii = 9

            End Select
            jj = 0
            For mm As Integer = 1 To System.DateTime.DaysInMonth(ForMonth.Year, ForMonth.Month)
                chk = DateAdd(DateInterval.Day, mm - 1, dt)
                If chk.DayOfWeek = DOW Then
                    jj += 1
                    lastday = chk
                End If
                If jj = ii Then
                    If GetNext = False Then Return chk
                    If DateDiff(DateInterval.DayOfYear, CDate(Now.ToLongDateString), chk, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 0 Then
                        ' The recursive call passes GetNext False, so the next month's date is
                        ' returned even if it also lies in the past.
                        Return GetSpecialDay_Real(DOW, inst, DateAdd(DateInterval.Month, 1, ForMonth), False)
                    Else
                        Return chk
                    End If

                End If
            Next
            ' Without GetNext, LAST simply returns the final matching weekday found by the loop.
            If GetNext = False And inst = enumDAY_IS_TYPE.LAST Then Return lastday


            ' Reached for LAST with GetNext, or when the loop ran out before reaching the
            ' instance. ii > jj means the month has fewer than ii matching weekdays.
            If DateDiff(DateInterval.DayOfYear, CDate(Now.ToLongDateString), lastday, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) < 0 Or (ii > jj And inst <> enumDAY_IS_TYPE.LAST) Then
                Return GetSpecialDay_Real(DOW, inst, DateAdd(DateInterval.Month, 1, ForMonth), False)
            Else
                Return lastday
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception in GetSpecialDay: " & ex.Message)
            Return DateTime.MinValue
        End Try

    End Function

    ''' <summary>
    ''' Saturday and Sunday count as the weekend regardless of culture.
    ''' </summary>
    Public Function IsWeekend_Real(ByRef inDate As Date) As Boolean

        If (inDate.DayOfWeek = DayOfWeek.Saturday) Or (inDate.DayOfWeek = DayOfWeek.Sunday) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function IsWeekday_Real(ByRef inDate As Date) As Boolean

        Return Not IsWeekend_Real(inDate)

    End Function

    ''' <summary>
    ''' Starts at the month's last day and steps back past Saturday and Sunday, so it ends at most
    ''' two days earlier; a month ending on a Sunday gives the Friday before.
    ''' </summary>
    Public Function GetLastWeekday_Real(ByRef ForMonth As Date) As Date

        Try
            Dim chk As Date
            Dim ss As String
            ss = MonthName(ForMonth.Month, False) & " " & _
                Date.DaysInMonth(ForMonth.Year, ForMonth.Month).ToString & ", "
            ss = ss & ForMonth.Year.ToString
            chk = CType(ss, Date)
            If IsWeekday_Real(chk) Then Return chk
            ' The loop condition alone covers the weekday case; the line above just returns early.
            Do Until IsWeekday_Real(chk)
                chk = DateAdd(DateInterval.Day, -1, chk)
            Loop
            Return chk
        Catch ex As Exception
            WriteMon("Error", "Exception in GetLastWeekday: " & ex.Message)
            Return DateTime.MinValue
        End Try

    End Function

    ''' <summary>
    ''' Counts Saturdays and Sundays in the days after dtStart up to and including dtEnd; the start
    ''' day itself is not counted. Times of day are dropped first. Example: Friday to the next
    ''' Monday checks Saturday, Sunday and Monday, giving 2. An end before the start gives 0.
    ''' </summary>
    Public Function WeekEndDays_Real(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer

        Dim cal As Globalization.GregorianCalendar

        Dim dtS As Date
        Dim dtE As Date
        Dim cLen As Integer

        dtS = CType(dtStart.ToLongDateString, Date)
        dtE = CType(dtEnd.ToLongDateString, Date)
        cal = New Globalization.GregorianCalendar
        cLen = DateDiff(DateInterval.DayOfYear, dtS, dtE, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)

        Dim dow As DayOfWeek
        Dim ii As Integer
        Dim jj As Integer = 0
        For ii = 1 To cLen
            dow = DateAdd(DateInterval.DayOfYear, ii, dtS).DayOfWeek
            Select Case dow
                Case DayOfWeek.Sunday
                    jj += 1
                Case DayOfWeek.Saturday
                    jj += 1
            End Select
        Next
        Return jj


    End Function

    ''' <summary>
    ''' Counts Monday to Friday the same way as WeekEndDays_Real, so Friday to the next Monday gives
    ''' 1.
    ''' </summary>
    Public Function WeekDays_Real(ByVal dtStart As Date, ByVal dtEnd As Date) As Integer

        Dim cal As Globalization.GregorianCalendar
        Dim dtS As Date
        Dim dtE As Date
        Dim cLen As Integer
        Dim dow As DayOfWeek
        Dim ii As Integer
        Dim jj As Integer = 0

        dtS = CType(dtStart.ToLongDateString, Date)
        dtE = CType(dtEnd.ToLongDateString, Date)
        cal = New Globalization.GregorianCalendar
        cLen = DateDiff(DateInterval.DayOfYear, dtS, dtE, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
        For ii = 1 To cLen
            dow = DateAdd(DateInterval.DayOfYear, ii, dtS).DayOfWeek
            Select Case dow
                Case DayOfWeek.Monday
                    jj += 1
                Case DayOfWeek.Tuesday
                    jj += 1
                Case DayOfWeek.Wednesday
                    jj += 1
                Case DayOfWeek.Thursday
                    jj += 1
                Case DayOfWeek.Friday
                    jj += 1
            End Select
        Next
        Return jj

    End Function

    ''' <summary>
    ''' For a comma-separated list of date strings, FirstOnly returns the earliest as a short date.
    ''' Otherwise the result is "first...last", using the original text of the earliest and latest
    ''' entries. Each entry's wildcards are resolved by DateStringReplaceWildcards before comparing.
    ''' Text without commas comes back trimmed, or as a short date for FirstOnly.
    ''' </summary>
    Public Function DateStringDisplayFormat(ByVal DS As String, _
                                            Optional ByVal FirstOnly As Boolean = False) As String

        'Breaks down a date string to just the first, or first through last
        'instance of the date listing.

        Dim ss() As String

        If DS Is Nothing Then Return ""
        If DS.Trim = "" Then Return ""

        ' On Error Resume Next means an entry that fails to parse does not abort the whole list;
        ' the assignment that failed is simply not made.
        On Error Resume Next

        If DS.Contains(",") = False Then
            If FirstOnly Then
                Return CType(DateStringReplaceWildcards(DS.Trim), Date).ToShortDateString
            Else
                Return DS.Trim
            End If
        End If

        ss = Split(DS.Trim, ",")

        If UBound(ss) = 0 Then
            Return ss(0).Trim
        End If

        Dim first As String = ""
        Dim last As String = ""
        ' #12:00:00 AM# is the default Date value and serves as the "not yet set" marker for both
        ' ends.
        Dim firstdate As Date = #12:00:00 AM#
        Dim lastdate As Date = #12:00:00 AM#
        Dim curDate As Date
        Dim rDate As Date
        Dim ii As Integer
        Dim t As Integer

        For ii = 0 To UBound(ss)
            If ss(ii) Is Nothing Then ss(ii) = ""
            If ss(ii).Trim <> "" Then
                If firstdate = #12:00:00 AM# Then
                    firstdate = CType(DateStringReplaceWildcards(ss(ii).Trim), Date)
                    first = ss(ii).Trim
                Else
                    rDate = CType(DateStringReplaceWildcards(ss(ii).Trim), Date)
                    ' A negative difference means this entry is earlier than the current first
                    ' date.
                    t = DateDiff(DateInterval.Day, firstdate, rDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    If t < 0 Then 'This is the older date
                        'Replace the firstdate
                        firstdate = rDate
                        first = ss(ii).Trim
                    End If
                End If
                If lastdate = #12:00:00 AM# Then
                    lastdate = CType(DateStringReplaceWildcards(ss(ii).Trim), Date)
                    last = ss(ii).Trim
                Else
                    curDate = CType(DateStringReplaceWildcards(ss(ii).Trim), Date)
                    ' Here the difference is lastdate minus curDate, so a negative value means
                    ' curDate is later.
                    t = DateDiff(DateInterval.Day, curDate, lastdate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                    If t < 0 Then ' This is the more recent date
                        'Replace the lastdate
                        lastdate = curDate
                        last = ss(ii).Trim
                    End If
                End If
            End If
        Next

        If FirstOnly Then
            Return firstdate.ToShortDateString
        Else
            Return first & "..." & last
        End If

    End Function

    ''' <summary>
    ''' Fills date wildcards in DS with today's values so the text parses as a date. Day and month
    ''' names already present are protected by placeholders, but only when the culture's short date
    ''' pattern itself uses names. Then, in the upper-cased text, M or MM becomes the current month
    ''' (name, abbreviation or number, as the pattern dictates), the first D or DD becomes today's
    ''' day number, and the first Y or YY becomes the four-digit year. With a numeric pattern,
    ''' "M/D/Y" becomes today's month, day and year joined by slashes.
    ''' </summary>
    Public Function DateStringReplaceWildcards(ByVal DS As String) As String

        If DS Is Nothing Then Return ""
        If DS.Trim = "" Then Return ""

        Dim ii As Integer
        Dim dStr As String = DS.ToUpper.Trim
        Dim dList As String = ""
        Dim usFORMAT As String = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
        Dim months() As String = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.MonthNames
        Dim mmonths() As String = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.AbbreviatedMonthNames
        Dim mmNum As Integer = -1
        Dim mmInt As String = ""
        Dim days() As String = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames
        Dim abdays() As String = Globalization.CultureInfo.CurrentCulture.DateTimeFormat.AbbreviatedDayNames

        Dim ddNum As Integer = -1
        Dim ddint As String = ""


        If usFORMAT.Contains("ddd") = True Or usFORMAT.Contains("dddd") = True Then
            For ii = 0 To UBound(days)
                If DS.Contains(days(ii)) Then
                    ddNum = ii + 1
                    ddint = days(ii)
                    ' The placeholders are made of letters that the later M, D and Y scans do not
                    ' match.
                    DS = Replace(DS, days(ii), "AAAAA")
                    dStr = DS.ToUpper.Trim
                    Exit For
                End If
            Next
            If ddNum < 0 Then
                For ii = 0 To UBound(abdays)
                    If DS.Contains(abdays(ii)) Then
                        ddNum = ii + 1
                        ddint = abdays(ii)
                        DS = Replace(DS, abdays(ii), "AAAA")
                        dStr = DS.ToUpper.Trim
                        Exit For
                    End If
                Next
            End If
        End If


        If usFORMAT.Contains("MMM") = True Or usFORMAT.Contains("MMMM") = True Then

            For ii = 0 To 11
                If DS.Contains(months(ii)) Then
                    mmNum = ii + 1
                    mmInt = months(ii)
                    DS = Replace(DS, months(ii), "XXXXX")
                    dStr = DS.ToUpper.Trim
                    Exit For
                End If
            Next
            If mmNum < 0 Then
                For ii = 0 To 11
                    If DS.Contains(mmonths(ii)) Then
                        mmNum = ii + 1
                        mmInt = mmonths(ii)
                        DS = Replace(DS, mmonths(ii), "XXXXX")
                        dStr = DS.ToUpper.Trim
                        Exit For
                    End If
                Next
            End If
        End If

        ' MM is tested before M so that a doubled wildcard turns into one value. Replace here
        ' changes every occurrence.
        If dStr.Contains("MM") Then
            If usFORMAT.Contains("MMMM") = True Then

                dStr = Replace(dStr, "MM", "XXXXX")
                mmInt = months(Month(Now) - 1)
            ElseIf usFORMAT.Contains("MMM") = True Then

                dStr = Replace(dStr, "MM", "XXXXX")
                mmInt = mmonths(Month(Now) - 1)
            Else
                dStr = Replace(dStr, "MM", "XXXXX")
                mmInt = Month(Now).ToString
            End If
        ElseIf dStr.Contains("M") Then
            If usFORMAT.Contains("MMMM") = True Then

                dStr = Replace(dStr, "M", "XXXXX")
                mmInt = months(Month(Now) - 1)
            ElseIf usFORMAT.Contains("MMM") = True Then

                dStr = Replace(dStr, "M", "XXXXX")
                mmInt = mmonths(Month(Now) - 1)
            Else
                dStr = Replace(dStr, "M", "XXXXX")
                mmInt = Month(Now).ToString
            End If
        End If

        If dStr.Contains("DD") Then
            dList = Now.Day.ToString

            ' The count argument 1 limits the day wildcard to its first occurrence. When a day
            ' wildcard exists, the day-name placeholders take today's name rather than the name
            ' found in the text.
            dStr = Replace(dStr, "DD", "BBBBB", 1, 1)
            dStr = Replace(dStr, "AAAAA", days(Now.DayOfWeek))
            dStr = Replace(dStr, "AAAA", abdays(Now.DayOfWeek))

        ElseIf dStr.Contains("D") Then
            dList = Now.Day.ToString

            dStr = Replace(dStr, "D", "BBBBB", 1, 1)
            dStr = Replace(dStr, "AAAAA", days(Now.DayOfWeek))
            dStr = Replace(dStr, "AAAA", abdays(Now.DayOfWeek))
        End If
        If dStr.Contains("YY") Then
            ' Only the first YY or Y is replaced, and it is replaced with all four digits of the
            ' year.
            dStr = Replace(dStr, "YY", Year(Now).ToString, 1, 1)
        ElseIf dStr.Contains("Y") Then
            dStr = Replace(dStr, "Y", Year(Now).ToString, 1, 1)
        End If
        If dStr.Contains("BBBBB") Then dStr = Replace(dStr, "BBBBB", dList)
        ' Remaining placeholders are filled last: the month placeholder gets mmInt, which is
        ' either the name found or today's month, and the day-name placeholders get the day name
        ' found.
        dStr = Replace(dStr, "XXXXX", mmInt)
        dStr = Replace(dStr, "AAAAA", ddint)
        dStr = Replace(dStr, "AAAA", ddint)

        Return dStr

    End Function

    ''' <summary>
    ''' Rounds a TimeSpan to a whole Day, Hour, Minute or Second. Truncate floors the tick count, so
    ''' negative spans move further from zero, while rounding uses Math.Round, which sends exact
    ''' halves to the even multiple. Example: 1:29:40 by Minute gives 1:29:00 truncated and 1:30:00
    ''' rounded. Any other interval gives TimeSpan.Zero.
    ''' </summary>
    Public Function TimeSpanRound(ByVal TS As TimeSpan, ByVal Interval As DateInterval, Optional ByVal Truncate As Boolean = True, Optional ByVal Normalize As Boolean = False) As TimeSpan

        Dim l As Long


        ' An exception ends the function without a Return, which yields the default TimeSpan.Zero.
        Try
            ' Normalize turns a negative span into a time of day by adding one day, so -1 hour
            ' becomes 23:00.
            If Normalize And TS < TimeSpan.Zero Then
                TS = TimeSpan.FromDays(1).Add(TS)
            End If

            l = TS.Ticks
            If Truncate Then
                Select Case Interval
                    Case DateInterval.Day
                        l = CType(Int(l / TimeSpan.TicksPerDay) * TimeSpan.TicksPerDay, Long)
                    Case DateInterval.Hour
                        l = CType(Int(l / TimeSpan.TicksPerHour) * TimeSpan.TicksPerHour, Long)
                    Case DateInterval.Minute
                        l = CType(Int(l / TimeSpan.TicksPerMinute) * TimeSpan.TicksPerMinute, Long)
                    Case DateInterval.Second
                        l = CType(Int(l / TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond, Long)
                    Case Else
                        Return TimeSpan.Zero
                End Select
            Else
                Select Case Interval
                    Case DateInterval.Day
                        l = CType(Math.Round(l / TimeSpan.TicksPerDay) * TimeSpan.TicksPerDay, Long)
                    Case DateInterval.Hour
                        l = CType(Math.Round(l / TimeSpan.TicksPerHour) * TimeSpan.TicksPerHour, Long)
                    Case DateInterval.Minute
                        l = CType(Math.Round(l / TimeSpan.TicksPerMinute) * TimeSpan.TicksPerMinute, Long)
                    Case DateInterval.Second
                        l = CType(Math.Round(l / TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond, Long)
                    Case Else
                        Return TimeSpan.Zero

                End Select
            End If
            Return New TimeSpan(l)
        Catch
        End Try


    End Function

    ''' <summary>
    ''' Builds text from years (blocks of 365 days), days, hours, minutes and optional seconds. It
    ''' starts at the largest non-zero unit and then includes every smaller one. With Scales the
    ''' parts are comma-separated with short labels ("3h") or long ones ("3 Hours"); without Scales
    ''' a compact form is used. Example: 400 days 3:05:07 with seconds gives "1y, 35d, 3h, 5m, 7s",
    ''' or "1-35.3:05:07" without scales.
    ''' </summary>
    Public Function FormatTimeSpan(ByVal TS As TimeSpan, ByVal IncludeSeconds As Boolean, ByVal Scales As Boolean, ByVal LongScales As Boolean) As String
        Dim strRet As String

        ' bFullHours becomes True once any unit is written. After that, every smaller unit is
        ' included and the compact form pads to two digits.
        Dim bFullHours As Boolean = False

        strRet = ""

        If TS.Days > 0 Then
            Dim nYears As Integer = TS.Days \ 365
            Dim nDays As Integer

            ' Years and remaining days come from integer division and Mod by 365, so 400 days
            ' become 1 year and 35 days.
            If nYears > 0 Then
                bFullHours = True
                nDays = TS.Days Mod 365

                strRet = nYears.ToString

                If Scales Then
                    If LongScales Then
                        If nYears = 1 Then
                            strRet += " Year"
                        Else
                            strRet += " Years"
                        End If
                    Else
                        strRet += "y"
                    End If
                Else
                    ' In the compact form a dash separates years from days.
                    strRet += "-"
                End If
            Else
                nDays = TS.Days
            End If

            If bFullHours Or nDays > 0 Then

                If Scales Then
                    strRet &= IIf(bFullHours, ", ", "") _
                        & nDays.ToString & IIf(LongScales, _
                        IIf(nDays = 1, " Day", " Days"), "d")
                    bFullHours = True
                Else
                    If bFullHours Then
                        strRet += nDays.ToString("00") + "."
                    Else
                        bFullHours = True
                        strRet += nDays.ToString + "."
                    End If
                End If
            End If
        End If


        If bFullHours Or TS.Hours > 0 Then
            If Scales Then
                strRet &= IIf(bFullHours, ", ", "") _
                    & TS.Hours.ToString & IIf(LongScales, _
                    IIf(TS.Hours = 1, " Hour", " Hours"), "h")
                bFullHours = True
            Else
                strRet += TS.Hours.ToString + ":"
                bFullHours = True

            End If
        End If
        If bFullHours Or TS.Minutes > 0 Then
            If Scales Then
                strRet &= IIf(bFullHours, ", ", "") _
                    & TS.Minutes.ToString & IIf(LongScales, _
                    IIf(TS.Minutes = 1, " Minute", " Minutes"), "m")
                bFullHours = True
            Else
                If bFullHours Then
                    strRet &= TS.Minutes.ToString("00") & IIf(IncludeSeconds, ":", "")
                Else
                    bFullHours = True
                    strRet &= TS.Minutes.ToString & IIf(IncludeSeconds, ":", "")
                End If
            End If
        End If

        ' Seconds are written whenever IncludeSeconds is set, even if every larger unit was zero,
        ' so 7 seconds alone gives "7s". A zero span without seconds gives "".
        If IncludeSeconds Then
            If Scales Then
                strRet &= IIf(bFullHours, ", ", "") _
                    & TS.Seconds.ToString & IIf(LongScales, _
                    IIf(TS.Seconds = 1, " Second", " Seconds"), "s")
                bFullHours = True
            Else
                If bFullHours Then
                    strRet += TS.Seconds.ToString("00")
                Else
                    strRet += TS.Seconds.ToString
                End If
            End If
        End If

        Return strRet

    End Function

    Public Function FormatTimeSpanNoMS(ByVal TS As TimeSpan) As String
        Try
            ' For example, 1 day 2:03:04.5 gives "1.02:03:04"; fractional seconds are dropped.
            Return TS.ToString("d\.hh\:mm\:ss")
        Catch ex As Exception
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Applies the same tick arithmetic as TimeSpanRound to a DateTime, so truncating by Day gives
    ''' midnight of the same date. Unsupported intervals return DateTime.MinValue, and an exception
    ''' ends the function with the default Date, which is also DateTime.MinValue.
    ''' </summary>
    Public Function DateTimeRound(ByVal DT As DateTime, ByVal Interval As DateInterval, Optional ByVal truncate As Boolean = True) As DateTime

        Dim l As Long

        Try
            l = DT.Ticks
            If truncate Then
                Select Case Interval
                    Case DateInterval.Day
                        l = CType(Int(l / TimeSpan.TicksPerDay) * TimeSpan.TicksPerDay, Long)
                    Case DateInterval.Hour
                        l = CType(Int(l / TimeSpan.TicksPerHour) * TimeSpan.TicksPerHour, Long)
                    Case DateInterval.Minute
                        l = CType(Int(l / TimeSpan.TicksPerMinute) * TimeSpan.TicksPerMinute, Long)
                    Case DateInterval.Second
                        l = CType(Int(l / TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond, Long)
                    Case Else
                        Return DateTime.MinValue
                End Select
            Else
                Select Case Interval
                    Case DateInterval.Day
                        l = CType(Math.Round(l / TimeSpan.TicksPerDay) * TimeSpan.TicksPerDay, Long)
                    Case DateInterval.Hour
                        l = CType(Math.Round(l / TimeSpan.TicksPerHour) * TimeSpan.TicksPerHour, Long)
                    Case DateInterval.Minute
                        l = CType(Math.Round(l / TimeSpan.TicksPerMinute) * TimeSpan.TicksPerMinute, Long)
                    Case DateInterval.Second
                        l = CType(Math.Round(l / TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond, Long)
                    Case Else
                        Return DateTime.MinValue

                End Select
            End If
            Return New DateTime(l)

        Catch
        End Try


    End Function
    ''' <summary>
    ''' Returns a random integer from -gSecurityOffset to +gSecurityOffset inclusive. With an offset
    ''' of 5, Floor(11 * Rnd) gives 0 to 10, and subtracting 5 gives -5 to 5. Randomize reseeds from
    ''' the timer on every call.
    ''' </summary>
    Public Function GenerateSecurityOffset() As Integer

        Randomize()
        Return CType(Math.Floor(CDbl(((gSecurityOffset * 2) + 1) * Rnd())), Integer) - gSecurityOffset


    End Function
    ''' <summary>
    ''' A pattern counts as valid when Regex.CompileToAssembly accepts it. Blank patterns, and any
    ''' exception, give False.
    ''' </summary>
    Friend Function RegExPatternValid(ByRef Pattern As String) As Boolean


        Dim mRegExTestSeen As System.Reflection.AssemblyName = Nothing

        If Pattern Is Nothing Then Return False
        If String.IsNullOrEmpty(Pattern) Then Return False
        If String.IsNullOrEmpty(Pattern.Trim) Then Return False

        Try
            Dim rci As RegexCompilationInfo
            rci = New RegexCompilationInfo(Pattern, RegexOptions.Compiled, "RegExTest", _
                                               "HomeSeer.Scheduler.Events.RegExTest", False)
            Dim rciRay(0) As RegexCompilationInfo
            rciRay(0) = rci
            If mRegExTestSeen Is Nothing Then
                mRegExTestSeen = New AssemblyName("HomeSeerRegexLib, Version=1.0.0.1001, Culture=neutral, PublicKeyToken=null")
            End If
            Regex.CompileToAssembly(rciRay, mRegExTestSeen)
        Catch ex As ArgumentException
            Return False
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' Accepts addresses whose local part starts and ends with a letter or digit, followed by one
    ''' or more dot-terminated domain labels and a final label of 2 to 9 letters. A local part
    ''' ending in a dot is rejected.
    ''' </summary>
    Friend Function ValidEmailAddress(ByRef eAddress As String) As Boolean

        If eAddress Is Nothing Then Return False
        If String.IsNullOrEmpty(eAddress) Then Return False
        If String.IsNullOrEmpty(eAddress.Trim) Then Return False

        Dim pattern As String = "^([0-9a-zA-Z]([-\.\w]*[0-9a-zA-Z])*@([0-9a-zA-Z][-\w]*[0-9a-zA-Z]\.)+[a-zA-Z]{2,9})$"
        If Regex.IsMatch(eAddress, pattern) Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Works out a moon age and description for dtStart's date, with the time of day dropped. NMoon
    ''' and FMoon are the first dates after dtStart reached by stepping two fixed reference dates
    ''' forward in increments of 29.5305556 days, and dayscount counts the steps taken from the
    ''' first reference. On an exception, Desc holds the message, CurCycle is -1 and both dates are
    ''' DateTime.MinValue.
    ''' </summary>
    Public Sub Moon_Real(ByVal dtStart As Date, ByRef NMoon As Date, ByRef FMoon As Date, ByRef CurCycle As Integer, ByRef Desc As String)

        Dim dStart As Date = CType(dtStart.ToLongDateString, Date)
        Dim retStr As String = ""
        Dim phases() As Double = {0, 0.0125, 0.0425, 0.095, 0.166666667, 0.248333333, 0.3425, 0.440833333, 0.544166667, _
                                  0.644166667, 0.739166667, 0.825833333, 0.8975, 0.951666667, 0.985833333, 0.995833333, 0.980833333, 0.943333333, 0.885, _
                                    0.810833333, 0.720833333, 0.6225, 0.519166667, 0.415, 0.315833333, 0.225, 0.145, 0.078333333, 0.0325, 0}
        phases(29) = 0.01
        Dim newmoonstart As Date
        Dim fullmoonstart As Date
        Dim digit As Double
        Dim dayscount As Int16

        Try
            newmoonstart = CType("January 13, 1956", System.DateTime)
            fullmoonstart = CType("January 27, 1956", System.DateTime)
            ' digit starts from the day difference between dtStart and the reference, and the line
            ' after the loops corrects it by the number of steps taken.
            digit = 29.5305556 - DateDiff(DateInterval.Day, dStart, newmoonstart, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            Do While newmoonstart <= dStart
                newmoonstart = DateTime.FromOADate(newmoonstart.ToOADate + DateTime.FromOADate(29.5305556).ToOADate)
                dayscount += 1
            Loop
            Do While fullmoonstart <= dStart
                fullmoonstart = DateTime.FromOADate(fullmoonstart.ToOADate + DateTime.FromOADate(29.5305556).ToOADate)
            Loop
            'Adjust for roll over.
            digit = digit - (dayscount * 29.5305556) + 1
            ' A value past one period has a period subtracted and is truncated to whole days. The
            ' next two lines then clamp it to the range 0 to 29.
            If digit > 29.5305556 Then digit = Int(Convert.ToDouble(digit - 29.5305556))
            If digit > 29.4 Then digit = 29
            If digit < 0 Then digit = 0
            'Returns value of current age of the moon
            If digit < 999 Then retStr = "New Moon"
            ' Each If overwrites retStr, so the smallest threshold above digit decides. For
            ' example, digit 10 ends as "Waxing Gibbous" because 10 is below 12.92 but not below
            ' 9.23.
            If digit < 27.68489588 Then retStr = "Waning Crescent"
            If digit < 23.99357643 Then retStr = "Last Quarter"
            If digit < 20.30225698 Then retStr = "Waning Gibbous"
            If digit < 16.61093753 Then retStr = "Full Moon"
            If digit < 12.91961808 Then retStr = "Waxing Gibbous"
            If digit < 9.228298625 Then retStr = "First Quarter"
            If digit < 5.536979175 Then retStr = "Waxing Crescent"
            If digit < 1.845659725 Then retStr = "New Moon"
            Desc = retStr
            ' CurCycle is digit rounded to the nearest whole number.
            CurCycle = Convert.ToInt32(digit)
            NMoon = newmoonstart
            FMoon = fullmoonstart
            Exit Sub
        Catch ex As Exception
            WriteMon("Error", "Exception in Moon: " & ex.Message)
            Desc = "Exception: " & ex.Message
            CurCycle = -1
            NMoon = DateTime.MinValue
            FMoon = DateTime.MinValue
        End Try

    End Sub
    ''' <summary>
    ''' Removes every "&lt;...&gt;" run that has no angle bracket inside it, plus "&amp;nbsp;"
    ''' entities, so "&lt;b&gt;Hi&lt;/b&gt;&amp;nbsp;there" becomes "Hithere". Blank input gives "",
    ''' and if the regex throws, the text is returned unchanged.
    ''' </summary>
    Public Function StripHTML(ByRef retbuf As String, Optional ByVal LeaveVBCrLF As Boolean = False) As String
        If StringIsNullOrEmpty(retbuf) Then Return ""
        Try
            ' Remove the "pieces" of the string that start with < and end with >
            Return Regex.Replace(retbuf, "<[^<>]+>", "").Replace("&nbsp;", "")
        Catch ex As Exception
            WriteMon("Error", "Removing HTML from a string resulted in an exception: " & ex.Message)
            Return retbuf
        End Try

    End Function

    ''' <summary>
    ''' Composes a display name from the location fields and HSName. include_root inserts the
    ''' parent's name for a Child device whose association list holds exactly one ref, root_only
    ''' leaves out the device's own name, and exclude_location returns just the name. Example:
    ''' location "Kitchen", name "Light", no root and bUseLocation2 False give "Kitchen -Light".
    ''' Nothing location and name fields are set to "" on the device.
    ''' </summary>
    Public Function DeviceName(ByRef dv As Classes.DeviceClass, _
                Optional ByVal include_root As Boolean = False, _
               Optional ByVal root_only As Boolean = False, Optional ByVal exclude_location As Boolean = False) As String

        Dim TmpString1 As String
        Dim TmpString2 As String
        Dim TmpString3 As String
        Dim dvRoot As DeviceClass
        If dv Is Nothing Then Return ""

        TmpString1 = ""
        TmpString2 = ""
        If dv.HSLocation Is Nothing Then dv.HSLocation = ""
        If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
        If dv.HSName Is Nothing Then dv.HSName = ""

        If include_root = True Then
            If dv.HSRelationship = Enums.eRelationship.Child Then
                If Not dv.HSAssociatedDevices() Is Nothing Then
                    If dv.HSAssociatedDevices().Count = 1 Then
                        dvRoot = GetDeviceByRef(dv.HSAssociatedDevices(0))
                        If Not dvRoot Is Nothing Then TmpString2 = dvRoot.HSName
                    End If
                End If
            End If
        End If

        If root_only = True Then
            ' Root device name only
            TmpString3 = ""
        Else
            If exclude_location = True Then
                TmpString3 = dv.HSName
            Else
                ' The dash joins the device's own name to whatever comes before it, which is the
                ' root name when present.
                TmpString3 = "-" & dv.HSName
            End If
        End If

        If exclude_location = True Then
            TmpString1 = TmpString3
        ElseIf bUseLocation2 Or (bUseLocation2 And dv.HSLocation2 <> "") Then
            If bLocationFirst Then
                TmpString1 = dv.HSLocation & " " & dv.HSLocation2 & " " & TmpString2 & TmpString3
            Else
                TmpString1 = dv.HSLocation2 & " " & dv.HSLocation & " " & TmpString2 & TmpString3
            End If
        Else
            TmpString1 = dv.HSLocation & " " & TmpString2 & TmpString3
        End If
        ' A single pass collapses the double spaces left by empty fields, so "Kitchen  -Light"
        ' becomes "Kitchen -Light"; three spaces in a row would leave two.
        TmpString1 = Replace(TmpString1, "  ", " ")
        Return TmpString1

    End Function

    ''' <summary>
    ''' Name by reference, always of the form location, optional location2, then root-name. For a
    ''' Child the root name comes from the first associated device, and a failed lookup leaves that
    ''' part empty. Refs below 1 return "", and unknown refs return text like "(Not Found=17)".
    ''' </summary>
    Public Function DeviceName(ByRef dvRef As Integer) As String
        Dim dev As Classes.DeviceClass = Nothing
        Dim rootname As String = ""
        Dim TmpString1 As String

        If dvRef < 1 Then Return ""
        Try
            dev = CType(Global_Lists.DeviceListSync(("K" + dvRef.ToString)), DeviceClass)
        Catch ex As Exception
            dev = Nothing
        End Try

        If dev Is Nothing Then Return "(Not Found=" & dvRef.ToString & ")"

        If dev.HSRelationship = Enums.eRelationship.Child Then
            'Get root name from associated device
            Try
                rootname = GetDeviceByRef(dev.HSAssociatedDevices(0)).HSName
            Catch ex As Exception
            End Try
        End If
        TmpString1 = ""
        If dev.HSLocation Is Nothing Then dev.HSLocation = ""
        If dev.HSLocation2 Is Nothing Then dev.HSLocation2 = ""
        If dev.HSName Is Nothing Then dev.HSName = ""

        If bUseLocation2 Then
            If bLocationFirst Then
                TmpString1 = dev.HSLocation & " " & dev.HSLocation2 & " " & rootname & "-" & dev.HSName
            Else
                TmpString1 = dev.HSLocation2 & " " & dev.HSLocation & " " & rootname & "-" & dev.HSName
            End If
        Else
            TmpString1 = dev.HSLocation & " " & rootname & "-" & dev.HSName
        End If
        TmpString1 = Replace(TmpString1, "  ", " ")
        Return TmpString1

    End Function
    Public Function EventName(ByVal ev As Classes.EventClass) As String


        If ev Is Nothing Then
            Return "(Event Not Found)"
        End If
        ' The group name and the event name are joined by a space. An event whose EvGroup is
        ' Nothing throws here.
        Return ev.EvGroup.Group & " " & ev.Name

    End Function

    ''' <summary>
    ''' Looks the event up through EventManager. A missing manager or event gives a placeholder text
    ''' instead of throwing.
    ''' </summary>
    Public Function EventName(ByVal evRef As Integer) As String

        If EventManager Is Nothing Then
            Return "(Could not determine name)"
        End If
        Dim ev As EventClass = Nothing
        ev = EventManager.GetEvent(evRef)
        If ev Is Nothing Then
            Return "(Event Not Found)"
        End If
        Return ev.EvGroup.Group & " " & ev.Name

    End Function

    Public Function DeviceExists(ByVal ref As Integer) As Boolean
        Dim dev As Classes.DeviceClass = Nothing

        ' On Error Resume Next turns a failed lookup into a skipped assignment, which leaves dev
        ' Nothing and the result False.
        On Error Resume Next
        If DeviceListSync.Count = 0 Then
            Return False
        End If
        dev = Nothing
        dev = CType(DeviceListSync(("K" + ref.ToString)), Classes.DeviceClass)

        If dev Is Nothing Then
            Return False
        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' Turns forward slashes into backslashes and collapses doubled separators in a single pass, so
    ''' "a//b/c" becomes "a\b\c"; three separators in a row leave two.
    ''' </summary>
    Public Function FixPath(ByVal fpath As String) As String

        fpath = fpath.Replace("/", "\")
        fpath = fpath.Replace("\\", "\")
        fpath = fpath.Replace("\/", "\")
        fpath = fpath.Replace("/\", "\")
        Return fpath

    End Function

    ''' <summary>
    ''' True only when filename.md5sum exists and its trimmed text equals MD5Gen's hash of the file;
    ''' any read failure gives False. WriteAllTextWithChecksum writes such a pair of files.
    ''' </summary>
    Public Function MD5CheckFile(ByVal filename As String) As Boolean

        Try
            Dim eckchk As String = File.ReadAllText(filename & ".md5sum")
            Dim chk As String = MD5Gen(filename)
            If eckchk.Trim = chk.Trim Then Return True
        Catch
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Returns the upper-case hexadecimal MD5 of the file's bytes, 32 characters long. Any failure,
    ''' such as a missing file, gives "".
    ''' </summary>
    Public Function MD5Gen(ByVal filename As String) As String

        Try
            Dim hasher As MD5 = MD5.Create()
            Dim stream As FileStream = File.OpenRead(filename)
            Dim hash() As Byte = hasher.ComputeHash(stream)

            stream.Close()

            Return ByteArrayToHex(hash)
        Catch
        End Try
        Return ""

    End Function

    ''' <summary>
    ''' Writes two upper-case hex digits per byte, so {1, 171} gives "01AB". A Nothing array throws
    ''' inside the Try and gives "".
    ''' </summary>
    Public Function ByteArrayToHex(ByVal barray() As Byte) As String
        Try
            Dim hexStr As String = ""

            For i As Integer = 0 To barray.Length - 1
                hexStr = hexStr & barray(i).ToString("x2").ToUpper
            Next

            Return hexStr
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Writes the file, then hashes what is now on disk into fpath.md5sum so MD5CheckFile can
    ''' verify it later. A failure in either step is only logged, so the checksum file may no longer
    ''' match the data.
    ''' </summary>
    Public Sub WriteAllTextWithChecksum(fpath As String, contents As String)
        Try
            File.WriteAllText(fpath, contents)
            Dim cks As String = MD5Gen(fpath)

            File.WriteAllText(fpath & ".md5sum", cks)
        Catch ex As Exception
            Call WriteMon(ELogType.Error, "Error writing file " & fpath & ":" & ex.Message)
        End Try
    End Sub

    Public Sub WriteAllTextWithWriteThrough(fpath As String, contents As String)
        ' Writes the text and flushes to disk before returning (Power-Loss Protected)
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(contents)
        ' The WriteThrough option asks the OS to send writes straight to the storage device.
        ' File.Create truncates any existing file first, and the text is stored as UTF-8 without a
        ' byte order mark.
        Using fs As IO.FileStream = IO.File.Create(fpath, 4096, IO.FileOptions.WriteThrough)
            fs.Write(bytes, 0, bytes.Length)
            fs.Flush() ' Final flush of stream
        End Using
    End Sub

    ''' <summary>
    ''' Writes to fpath.tmp first and only then swaps it in, so readers see either the old contents
    ''' or the new ones. An existing file is swapped with File.Replace, which keeps the previous
    ''' version as fpath.bak; if that throws, the same end state is reached by copying. A first
    ''' write just renames the temp file.
    ''' </summary>
    Public Sub WriteAllTextAtomic(fpath As String, contents As String)
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(contents)
        Dim tmp As String = fpath & ".tmp"

        ' Write temp file + flush to disk (power-loss protected)
        Using fs As New IO.FileStream(tmp, IO.FileMode.Create, IO.FileAccess.Write,
                                  IO.FileShare.None, 4096, IO.FileOptions.WriteThrough)
            fs.Write(bytes, 0, bytes.Length)
            ' Flush(True) also pushes the OS buffers to disk before the swap.
            fs.Flush(True) ' flush to disk
        End Using

        If IO.File.Exists(fpath) Then
            ' Atomic replace
            Try
                IO.File.Replace(tmp, fpath, fpath & ".bak")
            Catch
                ' Fallback if backup fails or VSS is weird
                IO.File.Copy(fpath, fpath & ".bak", True)
                IO.File.Copy(tmp, fpath, True)
                IO.File.Delete(tmp)
            End Try
        Else
            ' First write
            IO.File.Move(tmp, fpath)
        End If
    End Sub


    ''' <summary> Converts a hex color string to a red-green-blue int value. </summary>
    ''' <param name="hex"> The hex color string, which may be 3 or 6 hexadecimal digits,
    ''' optionally preceded by '#'. </param>
    ''' <returns> The resulting red-green-blue int value. </returns>
    Public Function HexToRgbInt(hex As String) As Integer
        ' Blank input throws ArgumentNullException, and invalid hex digits throw FormatException
        ' from Integer.Parse. Example: "#F0A" expands to "FF00AA", which is 16711850.
        If String.IsNullOrWhiteSpace(hex) Then Throw New ArgumentNullException("hex")

        Dim trimmedHex As String = hex.Trim()
        If trimmedHex.StartsWith("#") Then trimmedHex = trimmedHex.Substring(1)
        If trimmedHex.Length = 3 Then
            ' Convert 3-digit CSS shorthand to 6-digit
            Dim sb As New StringBuilder(6)
            ' Each digit is doubled, so "F0A" becomes "FF00AA".
            For Each c As Char In trimmedHex
                sb.Append(c)
                sb.Append(c)
            Next
            trimmedHex = sb.ToString()
        End If
        ' After the optional '#' and any expansion, only exactly six digits are accepted.
        If trimmedHex.Length <> 6 Then Throw New FormatException("Hex color must be 3 or 6 hex digits (with optional leading '#').")
        Return Integer.Parse(trimmedHex, NumberStyles.HexNumber)
    End Function

    ''' <summary> Converts a hex color string to an ALPHA-red-green-blue int value. </summary>
    ''' <param name="hex"> The hex color string, which may be 3 or 6 hexadecimal digits,
    ''' optionally preceded by '#'. </param>
    ''' <param name="alpha"> The alpha constant to add to the value. </param>
    ''' <returns> The resulting ALPHA-red-green-blue int value. </returns>
    Public Function HexToArgbInt(hex As String, Optional alpha As Byte = 255) As Integer
        Dim rgbValue As Integer = HexToRgbInt(hex) And &HFFFFFF  ' Clear any hard-to-trace alpha info
        ' Alpha fills the top byte. With the default of 255 the Integer is negative, so "#000000"
        ' gives -16777216.
        Return (CInt(alpha) << 24) Or rgbValue
    End Function

    Public Class StringLogicalComparer
        'Compares file and string names with numbers in a way that's more natural for
        'humans to read. For example, sorting "abc1.txt", "abc11.txt", "abc12.txt",
        '"abc2.txt", "abc3.txt" with a standard string comparer gives:
        '      abc1.txt, abc11.txt, abc12.txt, abc2.txt, abc3.txt
        'while this comparer gives:
        '      abc1.txt, abc2.txt, abc3.txt, abc11.txt, abc12.txt
        '
        'Runs of digits are compared numerically; leading zeros are ignored for the value,
        'and of two equal numbers the one with more leading zeros is less.
        Public Shared Function Compare(s1 As String, s2 As String) As Integer

            If s1 Is Nothing AndAlso s2 Is Nothing Then
                'null == null
                Return 0
            ElseIf s1 Is Nothing Then
                'null is less than anything else
                Return -1
            ElseIf s2 Is Nothing Then
                'anything is greater than null
                Return 1
            End If

            'if both are empty then return 0
            If s1.Equals(String.Empty) AndAlso s2.Equals(String.Empty) Then
                Return 0
            ElseIf s1.Equals(String.Empty) Then
                'empty is less than anything else
                Return -1
            ElseIf s2.Equals(String.Empty) Then
                'anything else is greater than empty
                Return 1
            End If

            'check if the first characters of the strings are letters or digits
            Dim b1 As Boolean = Char.IsLetterOrDigit(s1, 0)
            Dim b2 As Boolean = Char.IsLetterOrDigit(s2, 0)

            If b1 = True AndAlso b2 = False Then
                Return 1
            ElseIf b1 = False AndAlso b2 = True Then
                Return -1
            End If

            Dim i1 As Integer = 0, i2 As Integer = 0
            Dim f1 As Boolean, f2 As Boolean
            ' Both strings move forward one position per step. After a digit run, CompareNum
            ' leaves each index on the run's last digit, so the increments below step past the
            ' whole number.
            Do
                f1 = Char.IsDigit(s1, i1) 'check if the current characters are digits
                f2 = Char.IsDigit(s2, i2)

                'if neither are digits then compare normal
                If f1 = False AndAlso f2 = False Then
                    ' When neither character is a digit, letters compare ignoring case and other
                    ' characters by ordinal value.
                    Dim f3 As Boolean = Char.IsLetter(s1, i1)
                    Dim f4 As Boolean = Char.IsLetter(s2, i2)

                    Dim iRet2 As Int32
                    If (f3 AndAlso f4) OrElse (Not f3 AndAlso Not f4) Then
                        If f3 AndAlso f4 Then
                            '( both are letters )
                            iRet2 = Char.ToLower(s1(i1)).CompareTo(Char.ToLower(s2(i2)))
                        Else
                            '( non-letters )
                            iRet2 = s1(i1).CompareTo(s2(i2))
                        End If

                        'if the characters are the same then continue on
                        If iRet2 <> 0 Then Return iRet2

                    ElseIf f3 = False AndAlso f4 = True Then
                        'non-letters are less than letters
                        Return -1
                    ElseIf f3 = True AndAlso f4 = False Then
                        Return 1
                    End If

                ElseIf f1 AndAlso f2 Then
                    'compare only the numbers and ignore any leading '0'
                    Dim iRet As Int32 = CompareNum(s1, i1, s2, i2)
                    If iRet <> 0 Then Return iRet

                ElseIf f1 AndAlso Not f2 Then
                    'numbers are less than letters
                    Return -1
                ElseIf Not f1 AndAlso f2 Then
                    Return 1
                End If

                i1 += 1
                i2 += 1

                ' Running out of characters decides by length once all compared positions were
                ' equal, so "abc" comes before "abcd".
                If i1 >= s1.Length AndAlso i2 >= s2.Length Then
                    Return 0
                ElseIf i1 >= s1.Length Then
                    'string 1 is less than string 2 because it has fewer characters
                    Return -1
                ElseIf i2 >= s2.Length Then
                    Return 1
                End If
            Loop While i1 < s1.Length AndAlso i2 < s2.Length

            Return -1
        End Function

        Private Shared Function CompareNum(s1 As String, ByRef i1 As Integer, s2 As String, ByRef i2 As Integer) As Integer

            ' Example: "2" against "11" differs in significant length, so 2 is less. "01" against
            ' "1" has the same significant digit, and the longer run with a leading zero compares
            ' as less.
            Dim zeroStart1 As Integer = i1, zeroStart2 As Integer = i2

            'initialize them to i1 and i2 so by default if char are not '0' then the nzStart will be i1 and i2
            Dim nzStart1 As Integer = i1, nzStart2 As Integer = i2

            'get the number, be then end last index of the number
            ScanNumEnd(s1, i1, nzStart1, zeroStart1)
            ScanNumEnd(s2, i2, nzStart2, zeroStart2)

            Dim end1 As Int32 = i1
            ' i1 is moved to the run's last digit so the caller's increment continues just after
            ' the number.
            i1 = nzStart1 - 1
            Dim end2 As Int32 = i2
            i2 = nzStart2 - 1

            ' nzlen1 is the count of significant digits, from the first non-zero digit to the end
            ' of the run.
            Dim nzlen1 As Integer = nzStart1 - zeroStart1
            Dim nzlen2 As Integer = nzStart2 - zeroStart2

            'if the significant parts of the numbers have different lengths then
            'they are not equal, the shorter number is less
            If nzlen1 < nzlen2 Then
                Return -1
            ElseIf nzlen1 > nzlen2 Then
                Return 1
            End If

            'compare significant digits
            Dim wi As Integer = zeroStart1
            Dim wj As Integer = zeroStart2
            ' Significant digits are compared from the first non-zero digit to the run's last
            ' digit. With equal lengths, this character order matches numeric order.
            Do While wi <= i1
                Dim iRet As Int32 = s1(wi).CompareTo(s2(wj))
                If iRet <> 0 Then
                    Return iRet
                End If
                wi += 1
                wj += 1
            Loop

            'if the significant parts of the numbers have the same values then
            'they are equal, the one with more leading 0's is less
            Dim zlen1 As Integer = nzStart1 - end1
            Dim zlen2 As Integer = nzStart2 - end2
            If zlen1 = zlen2 Then
                Return 0
            ElseIf zlen1 > zlen2 Then
                Return -1
            Else
                Return 1
            End If

        End Function

        'this function finds the final index of the continuous section of numbers and also finds
        'the first index after any leading 0's.
        '
        'end is the index just past the continuous digits
        'nzStart is the index to the first non-zero digit in a string of numbers

        Private Shared Sub ScanNumEnd(s As String, start As Integer,
                               ByRef [end] As Integer, ByRef nzStart As Integer)
            ' Walks [end] across the digit run beginning at start and moves nzStart past the
            ' leading zeros, so an all-zero run such as "000" leaves nzStart equal to [end].
            nzStart = start
            [end] = start
            Dim countZeros As Boolean = True
            Do
                'check if the current character is a number
                If Char.IsDigit(s, [end]) Then

                    'if it is a number then check if it is a zero
                    If countZeros AndAlso s([end]).Equals("0"c) Then
                        ' countZeros turns off at the first non-zero digit, so a zero after it, as
                        ' in "105", is counted as a significant digit.
                        nzStart += 1
                    Else
                        'if this is not a zero and it is a number then we are now counting
                        'the numbers.
                        countZeros = False
                    End If
                Else
                    'if the current char is not a number the number has ended
                    Exit Do
                End If
                [end] += 1
                ' The scan also stops at the end of the string, so a number that ends the text is
                ' handled without reading past it.
                If [end] >= s.Length Then
                    Exit Do
                End If
            Loop
        End Sub
    End Class

End Module
