' Keeps each user's filter lists for device and event listings, saves them as one file per user
' and list kind, and decides whether a device or event passes those filters. GetSelector is the
' entry point for the lists: it checks an in-memory cache keyed by the trimmed, lower-case user
' name, then tries the user's file, and otherwise builds a default of "All" lists, caching
' whatever it produced. MatchesSelector tests one value against one of the four lists, and the two
' MatchesSelectors overloads chain those tests for a device or an event, failing at the first list
' that does not match. Separately, a keyed store of view and sort state objects lets a page get
' its settings back after a refresh, and reads from it drop entries idle for about a day.
Imports System.Text
Imports System.IO

<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> _
Public Class clsSelector

    ''' <summary>
    ''' slUsersD is the backing list and UsersD its synchronized wrapper, so single calls on UsersD
    ''' are serialized. It caches device filter data per trimmed, lower-case user name; GetSelector
    ''' fills it and Save and SaveAll write from it.
    ''' </summary>
    Private slUsersD As New SortedList
    Private UsersD As SortedList = SortedList.Synchronized(slUsersD)

    ''' <summary>
    ''' Event counterpart of UsersD, filled and saved the same way.
    ''' </summary>
    Private slUsersE As New SortedList
    Private UsersE As SortedList = SortedList.Synchronized(slUsersE)

    ''' <summary>
    ''' View state objects keyed by "K" followed by their DataKey. This list has no synchronized
    ''' wrapper, so every change to it takes a lock on SyncRoot.
    ''' </summary>
    Private colSelectorData As New SortedList

#Region "Device View State Data Store"

    ''' <summary>
    ''' Time of the last sweep by WipeOutCheck. MinValue means no sweep has been timed yet, so the
    ''' first check only starts the clock.
    ''' </summary>
    Private LastCheck As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Used to store the view mode so it remains between page refreshes.
    ''' </summary>
    <Serializable()> _
    Public Class clsViewSortStateData
        ''' <summary>
        ''' A cached value for one device reference. Entries live in colViewDevs under "K" plus ref,
        ''' so each ref holds at most one entry.
        ''' </summary>
        <Serializable()> _
        Public Structure ViewDeviceStateData
            Dim ref As Integer
            Dim Value As Double
            Dim sString As String
            Dim Last As DateTime
            Dim InvalidValue As Boolean
        End Structure

        <Serializable()> _
        Public Structure pair
            Public Name As String
            Public Value As String
        End Structure

        ''' <summary>
        ''' The keys are strings, so the order is textual: "K10" sorts before "K9". VDDGetByIndex
        ''' follows this order, not numeric order.
        ''' </summary>
        Private colViewDevs As New System.Collections.SortedList
        Public DeviceSort As pair
        Public SortNameDisplay As String = ""
        Public bSortASC As Boolean
        Public NumCols As Integer = 8
        ''' <summary>
        ''' -1 means no key has been given yet. SDAdd gives a key to any object whose DataKey is
        ''' below 1.
        ''' </summary>
        Public DataKey As Integer = -1
        ''' <summary>
        ''' SDAdd and SDGet set this, and WipeOutCheck removes entries whose value is more than
        ''' about 24 hours old.
        ''' </summary>
        Public LastAccessed As DateTime = DateTime.MinValue

        ''' <summary>
        ''' Sets the sort pair to empty strings, so readers of DeviceSort.Name and Value never get
        ''' Nothing.
        ''' </summary>
        Public Sub New()
            DeviceSort = Nothing
            DeviceSort.Name = ""
            DeviceSort.Value = ""
        End Sub

        ''' <summary>
        ''' A missing key is ignored. If the collection is Nothing, an empty one is created and
        ''' nothing is removed.
        ''' </summary>
        Public Sub VDDRemove(ref As Integer)
            If colViewDevs Is Nothing Then colViewDevs = New SortedList : Exit Sub
            If colViewDevs.ContainsKey("K" & ref.ToString) Then
                Try
                    SyncLock colViewDevs.SyncRoot
                        colViewDevs.Remove("K" & ref.ToString)
                    End SyncLock
                Catch ex As Exception

                End Try
            End If
        End Sub

        ''' <summary>
        ''' Removes any entry with the same ref before adding, so the new data replaces the old.
        ''' Refs below 1 are ignored without notice, and failures are swallowed.
        ''' </summary>
        Public Sub VDDAdd(VD As ViewDeviceStateData)
            If colViewDevs Is Nothing Then colViewDevs = New SortedList
            If VD.ref < 1 Then Exit Sub
            Try
                VDDRemove(VD.ref)
            Catch ex As Exception

            End Try
            Try
                SyncLock colViewDevs.SyncRoot
                    colViewDevs.Add("K" & VD.ref.ToString, VD)
                End SyncLock
            Catch ex As Exception

            End Try
        End Sub

        Public Sub VDDClear()
            If colViewDevs Is Nothing Then colViewDevs = New SortedList : Exit Sub
            Try
                SyncLock colViewDevs.SyncRoot
                    colViewDevs.Clear()
                End SyncLock
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Returns 0 when the collection is missing, after creating an empty one.
        ''' </summary>
        Public Function VDDCount() As Integer
            If colViewDevs Is Nothing Then colViewDevs = New SortedList : Return 0
            Return colViewDevs.Count
        End Function

        ''' <summary>
        ''' Returning Nothing from a structure function gives the default value: ref 0, Value 0,
        ''' sString Nothing, Last MinValue. VDDAdd never stores a ref below 1, so a returned ref of
        ''' 0 means "not found".
        ''' </summary>
        Public Function VDDGet(ref As Integer) As ViewDeviceStateData
            If colViewDevs Is Nothing Then colViewDevs = New SortedList : Return Nothing
            If colViewDevs.ContainsKey("K" & ref.ToString) = False Then Return Nothing
            Dim o As Object = colViewDevs("K" & ref.ToString)
            If o Is Nothing Then Return Nothing
            Return o
        End Function

        ''' <summary>
        ''' Index counts in the textual key order. An index out of range is caught and gives the
        ''' default structure, with ref 0.
        ''' </summary>
        Public Function VDDGetByIndex(Index As Integer) As ViewDeviceStateData
            If colViewDevs Is Nothing Then colViewDevs = New SortedList : Return Nothing
            Try
                Dim o As Object = colViewDevs.GetByIndex(Index)
                If o Is Nothing Then Return Nothing
                Return o
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Class
#End Region

    ''' <summary>
    ''' Removes the view state stored under Key. A missing key is ignored, and a missing collection
    ''' is recreated empty.
    ''' </summary>
    Public Sub SDRemove(Key As Integer)
        If colSelectorData Is Nothing Then colSelectorData = New SortedList : Exit Sub
        If colSelectorData.ContainsKey("K" & Key.ToString) Then
            Try
                SyncLock colSelectorData.SyncRoot
                    colSelectorData.Remove("K" & Key.ToString)
                End SyncLock
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores a view state object and gives it a DataKey if it has none. The key is written into
    ''' the object the caller passed, so the caller reads it back from VD.DataKey to fetch the
    ''' object later with SDGet.
    ''' </summary>
    Public Sub SDAdd(VD As clsViewSortStateData)
        If colSelectorData Is Nothing Then colSelectorData = New SortedList
        If VD.DataKey < 1 Then
            Dim i As Integer = 0
            Do
                Try
                    ' Timer is the number of seconds since midnight, so the key is the rounded
                    ' time of day: at 13:30:00.6 it is 48600.6, which gives key 48601. Each retry
                    ' adds the retry count to it. Retries stop once the key is free or after 50
                    ' tries, and the last value is used either way.
                    VD.DataKey = Convert.ToInt32(Timer) + i
                Catch ex As Exception

                End Try
                i += 1
            Loop Until colSelectorData.ContainsKey("K" & VD.DataKey.ToString) = False Or i >= 50
        End If
        ' Removing first makes an add under an existing key replace the old object. The
        ' ContainsKey test inside the lock matters if another thread adds the same key between the
        ' remove and the add: the new object is then not stored.
        Try
            SDRemove(VD.DataKey)
        Catch ex As Exception

        End Try
        Try
            ' A fresh timestamp keeps a newly stored entry from being swept at once.
            VD.LastAccessed = Now
            SyncLock colSelectorData.SyncRoot
                If colSelectorData.ContainsKey("K" & VD.DataKey.ToString) = False Then
                    colSelectorData.Add("K" & VD.DataKey.ToString, VD)
                End If
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Empties the view state store, creating it first if it is missing.
    ''' </summary>
    Public Sub SDClear()
        If colSelectorData Is Nothing Then colSelectorData = New SortedList : Exit Sub
        Try
            SyncLock colSelectorData.SyncRoot
                colSelectorData.Clear()
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    Public Function SDCount() As Integer
        If colSelectorData Is Nothing Then colSelectorData = New SortedList : Return 0
        Return colSelectorData.Count
    End Function

    ''' <summary>
    ''' Returns the stored object itself, not a copy, so changes the caller makes to it are kept
    ''' without another SDAdd. A Return inside SyncLock still releases the lock.
    ''' </summary>
    Public Function SDGet(Key As Integer) As clsViewSortStateData
        If colSelectorData Is Nothing Then colSelectorData = New SortedList : Return Nothing
        Dim o As clsViewSortStateData = Nothing
        Try
            SyncLock colSelectorData.SyncRoot
                If colSelectorData.ContainsKey("K" & Key.ToString) = False Then Return Nothing
                o = colSelectorData("K" & Key.ToString)
            End SyncLock
        Catch ex As Exception
            o = Nothing
        End Try
        If o Is Nothing Then Return Nothing
        ' Each read counts as use, which keeps the entry out of the 24-hour sweep.
        o.LastAccessed = Now
        Try
            ' The sweep runs only from here, so the store is cleaned only when someone reads it.
            ' Errors are ignored so the lookup still returns its result.
            WipeOutCheck()
        Catch ex As Exception

        End Try
        Return o
    End Function

    ''' <summary>
    ''' Runs at most once every 10 minutes. For example, the first call only sets LastCheck, a call
    ''' 5 minutes later returns at once, and a call 12 minutes later sweeps and resets the clock. A
    ''' sweep removes entries that are Nothing or were last accessed more than 23.99999 hours ago.
    ''' </summary>
    Private Sub WipeOutCheck()
        If colSelectorData Is Nothing Then Exit Sub
        If colSelectorData.Count < 1 Then Exit Sub
        If LastCheck = DateTime.MinValue Then LastCheck = Now : Exit Sub
        If Now.Subtract(LastCheck).TotalMinutes < 10 Then Exit Sub
        LastCheck = Now
        Dim csd As clsViewSortStateData = Nothing
        SyncLock colSelectorData.SyncRoot
nextentry:
            ' RemoveAt shifts the later indexes, so after each removal the GoTo restarts the scan
            ' from index 0. The sweep ends after a full pass with no removal. For example, with A
            ' fresh, B stale and C stale, the first pass removes B at index 1, the second removes
            ' C at index 1, and the third finds only A.
            For i = 0 To colSelectorData.Count - 1
                csd = colSelectorData.GetByIndex(i)
                If csd Is Nothing Then colSelectorData.RemoveAt(i) : GoTo nextentry
                Try
                    If Now.Subtract(csd.LastAccessed).TotalHours > 23.99999 Then
                        colSelectorData.RemoveAt(i)
                        GoTo nextentry
                    End If
                Catch ex As Exception
                    ' An entry whose age cannot be computed gets a fresh timestamp and is kept.
                    csd.LastAccessed = Now
                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' One user's four filter lists; the class is marked Serializable so Save can store it.
    ''' Matching compares the entries after trimming and ignoring case.
    ''' </summary>
    <Serializable()> _
    Public Class clsSelectorData
        ''' <summary>
        ''' Stored trimmed and lower-case, so it equals the cache key. GetFND and GetFNE give the
        ''' same file name for it as for the raw name.
        ''' </summary>
        Private mvarUser As String = ""
        Public colSelect1 As List(Of String)
        Public colSelect2 As List(Of String)
        Public colSelect3 As List(Of String)
        Public colSelect4 As List(Of String)

        Sub New(User As String)
            ' Nothing, empty or whitespace-only user names throw. GetSelector rejects these names
            ' before it reaches the constructor.
            If User Is Nothing Then Throw New Exception("Error, you must provide a user ID string when creating an instance of this class.")
            If String.IsNullOrEmpty(User.Trim) Then Throw New Exception("Error, the user ID supplied when creating an instance of this class cannot be empty or null.")
            mvarUser = User.Trim.ToLower
            colSelect1 = New List(Of String)
            colSelect2 = New List(Of String)
            colSelect3 = New List(Of String)
            colSelect4 = New List(Of String)
        End Sub

        ''' <summary>
        ''' The default for a user with no saved data: lists 1, 2 and 4 each hold the single entry
        ''' "All". List 3 is left as it is, so on a new object it stays empty, and MatchesSelector
        ''' lets every device pass an empty list 3.
        ''' </summary>
        Public Sub SetToAll()
            If colSelect1 Is Nothing Then colSelect1 = New List(Of String)
            If colSelect2 Is Nothing Then colSelect2 = New List(Of String)
            If colSelect4 Is Nothing Then colSelect4 = New List(Of String)
            colSelect1.Clear()
            colSelect2.Clear()
            colSelect4.Clear()
            colSelect1.Add("All")
            colSelect2.Add("All")
            colSelect4.Add("All")
        End Sub

        ''' <summary>
        ''' The duplicate check ignores case and surrounding spaces, but the text is stored as
        ''' given. For example, " Kitchen" is not added when "kitchen" is already there. Nothing is
        ''' ignored.
        ''' </summary>
        Public Sub Select1AddIfMissing(sText As String)
            If sText Is Nothing = True Then Exit Sub
            If colSelect1 Is Nothing Then colSelect1 = New List(Of String)
            Dim Found As Boolean = False
            For Each s As String In colSelect1
                If s.Trim.ToLower = sText.Trim.ToLower Then Found = True : Exit For
            Next
            If Found = False Then
                colSelect1.Add(sText)
            End If
        End Sub

        ''' <summary>
        ''' Same as Select1AddIfMissing, for list 2.
        ''' </summary>
        Public Sub Select2AddIfMissing(sText As String)
            If sText Is Nothing = True Then Exit Sub
            If colSelect2 Is Nothing Then colSelect2 = New List(Of String)
            Dim Found As Boolean = False
            For Each s As String In colSelect2
                If s.Trim.ToLower = sText.Trim.ToLower Then Found = True : Exit For
            Next
            If Found = False Then
                colSelect2.Add(sText)
            End If
        End Sub

        ''' <summary>
        ''' Same as Select1AddIfMissing, for list 4. List 3 has no such helper.
        ''' </summary>
        Public Sub Select4AddIfMissing(sText As String)
            If sText Is Nothing = True Then Exit Sub
            If colSelect4 Is Nothing Then colSelect4 = New List(Of String)
            Dim Found As Boolean = False
            For Each s As String In colSelect4
                If s.Trim.ToLower = sText.Trim.ToLower Then Found = True : Exit For
            Next
            If Found = False Then
                colSelect4.Add(sText)
            End If
        End Sub

        Public ReadOnly Property User() As String
            Get
                Return mvarUser
            End Get
        End Property

        ''' <summary>
        ''' The getter returns a new array, so changing that array does not change the list. The
        ''' setter clears the list for Nothing or an empty array, drops null and blank entries, and
        ''' keeps the other entries untrimmed, duplicates included.
        ''' </summary>
        Public Property Select1() As String()
            Get
                If colSelect1 Is Nothing Then colSelect1 = New List(Of String)
                Return colSelect1.ToArray
            End Get
            Set(ByVal Value As String())
                If Value Is Nothing = True Then colSelect1 = New List(Of String) : Exit Property
                If Value.Length < 1 Then colSelect1 = New List(Of String) : Exit Property
                If colSelect1 Is Nothing Then colSelect1 = New List(Of String)
                colSelect1.Clear()
                For Each s As String In Value
                    If s Is Nothing = False Then
                        If String.IsNullOrEmpty(s.Trim) = False Then colSelect1.Add(s)
                    End If
                Next
            End Set
        End Property

        ''' <summary>
        ''' Same rules as Select1, for list 2.
        ''' </summary>
        Public Property Select2() As String()
            Get
                If colSelect2 Is Nothing Then colSelect2 = New List(Of String)
                Return colSelect2.ToArray
            End Get
            Set(ByVal Value As String())
                If Value Is Nothing = True Then colSelect2 = New List(Of String) : Exit Property
                If Value.Length < 1 Then colSelect2 = New List(Of String) : Exit Property
                If colSelect2 Is Nothing Then colSelect2 = New List(Of String)
                colSelect2.Clear()
                For Each s As String In Value
                    If s Is Nothing = False Then
                        If String.IsNullOrEmpty(s.Trim) = False Then colSelect2.Add(s)
                    End If
                Next
            End Set
        End Property

        ''' <summary>
        ''' Same rules as Select1, for list 3.
        ''' </summary>
        Public Property Select3() As String()
            Get
                If colSelect3 Is Nothing Then colSelect3 = New List(Of String)
                Return colSelect3.ToArray
            End Get
            Set(ByVal Value As String())
                If Value Is Nothing = True Then colSelect3 = New List(Of String) : Exit Property
                If Value.Length < 1 Then colSelect3 = New List(Of String) : Exit Property
                If colSelect3 Is Nothing Then colSelect3 = New List(Of String)
                colSelect3.Clear()
                For Each s As String In Value
                    If s Is Nothing = False Then
                        If String.IsNullOrEmpty(s.Trim) = False Then colSelect3.Add(s)
                    End If
                Next
            End Set
        End Property

        ''' <summary>
        ''' Same rules as Select1, for list 4.
        ''' </summary>
        Public Property Select4() As String()
            Get
                If colSelect4 Is Nothing Then colSelect4 = New List(Of String)
                Return colSelect4.ToArray
            End Get
            Set(ByVal Value As String())
                If Value Is Nothing = True Then colSelect4 = New List(Of String) : Exit Property
                If Value.Length < 1 Then colSelect4 = New List(Of String) : Exit Property
                If colSelect4 Is Nothing Then colSelect4 = New List(Of String)
                colSelect4.Clear()
                For Each s As String In Value
                    If s Is Nothing = False Then
                        If String.IsNullOrEmpty(s.Trim) = False Then colSelect4.Add(s)
                    End If
                Next
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Two names share each value: _Device and Device are both 1, _Event and Events are both 2. The
    ''' IsDefined checks elsewhere test the number, so only 1 and 2 pass.
    ''' </summary>
    Public Enum D_or_E
        _Device = 1
        _Event = 2
        Device = _Device
        Events = _Event
    End Enum

    ''' <summary>
    ''' Picks which of the four lists MatchesSelector tests. Numbers outside 1 to 4 make it return
    ''' False.
    ''' </summary>
    Public Enum eSelector
        Selector1 = 1
        Selector2 = 2
        Selector3 = 3
        Selector4 = 4
    End Enum

    ''' <summary>
    ''' Builds "&lt;user&gt;.D.dat" from the lower-case, trimmed name and removes characters not
    ''' allowed in file names. For example, "Bob/Smith " becomes "bob/smith.D.dat" and then
    ''' "bobsmith.D.dat". Any exception, such as a Nothing user, gives "".
    ''' </summary>
    Private Function GetFND(User As String) As String
        Try
            Dim f As String = User.ToLower.Trim & ".D.dat"
            Dim c() As Char = System.IO.Path.GetInvalidFileNameChars()
            For Each cc As Char In c
                If f.Contains(cc) Then
                    f = Replace(f, cc, "")
                End If
            Next
            Return f
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Same as GetFND, but gives the event file name "&lt;user&gt;.E.dat".
    ''' </summary>
    Private Function GetFNE(User As String) As String
        Try
            Dim f As String = User.ToLower.Trim & ".E.dat"
            Dim c() As Char = System.IO.Path.GetInvalidFileNameChars()
            For Each cc As Char In c
                If f.Contains(cc) Then
                    f = Replace(f, cc, "")
                End If
            Next
            Return f
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Saves only the cached object for this user, so nothing is written unless GetSelector has
    ''' loaded that user. If SerializeObject returns False the method exits without a log entry;
    ''' exceptions are reported through WriteMon. WriteAllBytes with append False replaces the whole
    ''' file.
    ''' </summary>
    Friend Sub Save(User As String, Which As D_or_E)
        If User Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(User.Trim) Then Exit Sub
        ' The value is boxed to an Enum so IsDefined can test it. Any number other than 1 or 2
        ' ends the call.
        If [Enum].IsDefined(GetType(D_or_E), CType(Which, [Enum])) = False Then Exit Sub
        Dim SD As clsSelectorData = Nothing
        Dim fn As String = ""
        Dim fp As String = ""
        Dim b() As Byte = Nothing
        If Which = D_or_E._Device Then
            Try
                ' The SortedList indexer returns Nothing for a missing key, and that case leads to
                ' the early exit.
                SD = UsersD(User.Trim.ToLower)
            Catch ex As Exception
                SD = Nothing
            End Try
            If SD Is Nothing Then Exit Sub
            fn = GetFND(User)
            fp = FixPath(gExePath & "\Config\Selectors\" & fn)
            b = Nothing
            Try
                If SerializeObject(SD, b) = False Then Exit Sub
            Catch ex As Exception
                WriteMon("Error", "Unable to save device selectors: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Exit Sub
            End Try
            Try
                My.Computer.FileSystem.WriteAllBytes(fp, b, False)
            Catch ex As Exception
                WriteMon("Error", "Unable to save device selectors: " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
        Else
            SD = Nothing
            Try
                SD = UsersE(User.Trim.ToLower)
            Catch ex As Exception
                SD = Nothing
            End Try
            If SD Is Nothing Then Exit Sub
            fn = GetFNE(User)
            fp = FixPath(gExePath & "\Config\Selectors\" & fn)
            b = Nothing
            Try
                If SerializeObject(SD, b) = False Then Exit Sub
            Catch ex As Exception
                WriteMon("Error", "Unable to save event selectors: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Exit Sub
            End Try
            Try
                My.Computer.FileSystem.WriteAllBytes(fp, b, False)
            Catch ex As Exception
                WriteMon("Error", "Unable to save event selectors: " & ex.Message, "", 0, "HomeSeer", 0, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Saves whatever object it is given, cached or not, and takes the file name from SD.User.
    ''' SaveAll writes through this overload. SD is never reassigned here.
    ''' </summary>
    Public Sub Save(ByRef SD As clsSelectorData, Which As D_or_E)
        If SD Is Nothing Then Exit Sub
        If [Enum].IsDefined(GetType(D_or_E), CType(Which, [Enum])) = False Then Exit Sub
        Dim fn As String = ""
        If Which = D_or_E._Device Then
            fn = GetFND(SD.User)
        Else
            fn = GetFNE(SD.User)
        End If
        Dim fp As String = FixPath(gExePath & "\Config\Selectors\" & fn)
        Dim b() As Byte = Nothing
        Try
            If SerializeObject(SD, b) = False Then Exit Sub
        Catch ex As Exception
            WriteMon("Error", "Unable to save selectors: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Exit Sub
        End Try
        Try
            My.Computer.FileSystem.WriteAllBytes(fp, b, False)
        Catch ex As Exception
            WriteMon("Error", "Unable to save selectors: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' Writes every cached device object, then every cached event object. Each Save is wrapped on
    ''' its own, so one user's failure does not stop the others.
    ''' </summary>
    Friend Sub SaveAll()
        Dim o As clsSelectorData = Nothing
        If UsersD Is Nothing = False Then
            If UsersD.Count > 0 Then
                For i = 0 To UsersD.Count - 1
                    o = UsersD.GetByIndex(i)
                    If o Is Nothing = False Then
                        Try
                            Save(o, D_or_E._Device)
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If
        End If
        If UsersE Is Nothing = False Then
            If UsersE.Count > 0 Then
                For i = 0 To UsersE.Count - 1
                    o = UsersE.GetByIndex(i)
                    If o Is Nothing = False Then
                        Try
                            Save(o, D_or_E._Event)
                        Catch ex As Exception

                        End Try
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing only for a Nothing or blank user name or an undefined Which. In every other
    ''' case it returns cached, loaded or default data, so callers can treat Nothing as "no user".
    ''' </summary>
    Public Function GetSelector(User As String, Which As D_or_E) As clsSelectorData
        If User Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(User.Trim) = True Then Return Nothing
        If [Enum].IsDefined(GetType(D_or_E), CType(Which, [Enum])) = False Then Return Nothing
        Dim SD As clsSelectorData = Nothing
        If Which = D_or_E._Device Then
            Try
                ' The key is trimmed and lower-case, so "Bob " and "bob" share one entry.
                SD = UsersD.Item(User.Trim.ToLower)
            Catch ex As Exception
                SD = Nothing
            End Try
            If SD Is Nothing Then
                Dim b() As Byte = Nothing
                Dim fn As String = GetFND(User)
                Dim fp As String = FixPath(gExePath & "\Config\Selectors\" & fn)
                Try
                    If IO.File.Exists(fp) = True Then
                        b = My.Computer.FileSystem.ReadAllBytes(fp)
                        ' DeSerializeObject gets a fresh object for this user. If it returns
                        ' False, that object is dropped, a warning is logged, and the "All"
                        ' default is used.
                        SD = New clsSelectorData(User)
                        If DeSerializeObject(b, SD) = False Then
                            WriteMon("Warning", "Unable to load device selectors(1).", "", 0, "HomeSeer", 0, True)
                            SD = New clsSelectorData(User)
                            SD.SetToAll()
                        End If
                    Else
                        SD = New clsSelectorData(User)
                        SD.SetToAll()
                    End If
                Catch ex As Exception
                    ' A failed read or load falls back to the default without any log entry.
                    SD = New clsSelectorData(User)
                    SD.SetToAll()
                End Try
                ' Add throws if another thread cached the same user first. That is swallowed, so
                ' this call returns its own object while the cache keeps the other.
                If SD Is Nothing = False Then
                    Try
                        SyncLock UsersD.SyncRoot
                            UsersD.Add(User.Trim.ToLower, SD)
                        End SyncLock
                    Catch ex As Exception

                    End Try
                End If
            End If
        Else
            Try
                SD = UsersE.Item(User.Trim.ToLower)
            Catch ex As Exception
                SD = Nothing
            End Try
            If SD Is Nothing Then
                Dim b() As Byte = Nothing
                Dim fn As String = GetFNE(User)
                Dim fp As String = FixPath(gExePath & "\Config\Selectors\" & fn)
                Try
                    If IO.File.Exists(fp) = True Then
                        b = My.Computer.FileSystem.ReadAllBytes(fp)
                        SD = New clsSelectorData(User)
                        If DeSerializeObject(b, SD) = False Then
                            WriteMon("Warning", "Unable to load device selectors(2).", "", 0, "HomeSeer", 0, True)
                            SD = New clsSelectorData(User)
                            SD.SetToAll()
                        End If
                    Else
                        SD = New clsSelectorData(User)
                        SD.SetToAll()
                    End If
                Catch ex As Exception
                    SD = New clsSelectorData(User)
                    SD.SetToAll()
                End Try
                If SD Is Nothing = False Then
                    Try
                        SyncLock UsersE.SyncRoot
                            UsersE.Add(User.Trim.ToLower, SD)
                        End SyncLock
                    Catch ex As Exception

                    End Try
                End If
            End If
        End If
        Return SD
    End Function

    ''' <summary>
    ''' For lists 1 and 2 of either kind, a missing or empty list fails, a single "All" passes, and
    ''' otherwise the value must equal an entry after trimming and ignoring case. The entries "not
    ''' set" and "null" match an empty value. For example, with {"Kitchen","Null"}, " kitchen" and
    ''' "" pass but "Garage" fails.
    ''' </summary>
    Public Function MatchesSelector(User As String, Which As D_or_E, Selector As eSelector, Value As String, Optional IFace As String = "", Optional DType As HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI = -1) As Boolean
        If [Enum].IsDefined(GetType(D_or_E), CType(Which, [Enum])) = False Then Return False
        If [Enum].IsDefined(GetType(eSelector), CType(Selector, [Enum])) = False Then Return False
        ' A Nothing value is treated as empty, so "not set" and "null" entries can match it.
        If Value Is Nothing Then Value = ""

        Dim SD As clsSelectorData = Nothing
        Try
            SD = GetSelector(User, Which)
        Catch ex As Exception
            SD = Nothing
        End Try
        ' GetSelector returns Nothing only for a bad user name or kind, and then every test fails.
        If SD Is Nothing = True Then Return False

        If Selector = eSelector.Selector1 Then

            Try
                If SD.colSelect1 Is Nothing Then Return False
                If SD.colSelect1.Count < 1 Then Return False
                ' "All" counts only when it is the only entry. In a longer list 1 or 2 it is
                ' compared like any other value.
                If SD.colSelect1.Count = 1 Then
                    If SD.colSelect1(0) Is Nothing Then Return False
                    If String.IsNullOrEmpty(SD.colSelect1(0).Trim) Then Return False
                    If SD.colSelect1(0).Trim.ToLower = "All".ToLower Then Return True
                End If
                For Each s As String In SD.colSelect1
                    If s Is Nothing = False Then
                        If String.IsNullOrEmpty(s.Trim) = False Then
                            If s.Trim.ToLower = "not set" And Value.Trim = "" Then Return True
                            If s.Trim.ToLower = Value.Trim.ToLower Then Return True
                            If s.Trim.ToLower = "null" Then
                                If String.IsNullOrEmpty(Value.Trim) = True Then Return True
                            End If
                        End If
                    End If
                Next
                Return False
            Catch ex As Exception
                ' After logging, control falls through to the final Return False.
                WriteMon("Error, MatchesSelector(1)", ex.Message, "", 0, "HomeSeer", 0, True)
            End Try

        ElseIf Selector = eSelector.Selector2 Then

            Try
                If SD.colSelect2 Is Nothing Then Return False
                If SD.colSelect2.Count < 1 Then Return False
                If SD.colSelect2.Count = 1 Then
                    If SD.colSelect2(0) Is Nothing Then Return False
                    If String.IsNullOrEmpty(SD.colSelect2(0).Trim) Then Return False
                    If SD.colSelect2(0).Trim.ToLower = "All".ToLower Then Return True
                End If
                For Each s As String In SD.colSelect2
                    If s Is Nothing = False Then
                        If String.IsNullOrEmpty(s.Trim) = False Then
                            If s.Trim.ToLower = "not set" And Value.Trim = "" Then Return True
                            If s.Trim.ToLower = Value.Trim.ToLower Then Return True
                            If s.Trim.ToLower = "null" Then
                                If String.IsNullOrEmpty(Value.Trim) = True Then Return True
                            End If
                        End If
                    End If
                Next
                Return False
            Catch ex As Exception
                WriteMon("Error, MatchesSelector(2)", ex.Message, "", 0, "HomeSeer", 0, True)
            End Try

        ElseIf Selector = eSelector.Selector3 AndAlso Which = D_or_E._Device Then

            ' List 3 for devices. Value holds tab-separated parts, and it passes if any part
            ' equals an entry ignoring case but not spaces. A missing or empty list passes
            ' everything. An empty value passes only if the list holds exactly "Not Set", since
            ' Contains is case-sensitive. For example, "A" & vbTab & "b" against {"B"} passes on
            ' "b".
            If SD.Select3 Is Nothing = False Then
                If SD.Select3.Count > 0 Then
                    If Value = "" Then
                        If SD.Select3.Contains("Not Set") Then
                            Return True
                        Else
                            Return False
                        End If
                    End If
                    Dim csv() As String = Value.Split(Convert.ToChar(vbTab))
                    If csv Is Nothing = False Then
                        If csv.Count > 0 Then
                            For Each s As String In csv
                                s = s.ToUpper
                                For Each ss As String In SD.Select3
                                    If ss.ToUpper = s Then Return True
                                Next
                            Next
                            Return False
                        Else
                            If SD.Select3.Contains("Not Set") Then
                                Return True
                            Else
                                Return True
                            End If
                        End If
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If
            Else
                Return True
            End If

        ElseIf Selector = eSelector.Selector4 AndAlso Which = D_or_E._Device Then

            ' List 4 for devices. Value is the device type string, IFace the interface name and
            ' DType the API type. Entries beginning "type: " pick which of these is tested.
            Try
                If SD.colSelect4 Is Nothing Then Return False
                If SD.colSelect4.Count < 1 Then Return False
                If SD.colSelect4.Count = 1 Then
                    If SD.colSelect4(0) Is Nothing Then Return False
                    If String.IsNullOrEmpty(SD.colSelect4(0).Trim) Then Return False
                    If SD.colSelect4(0).Trim.ToLower = "All".ToLower Then Return True
                End If
                For Each s As String In SD.colSelect4
                    If s Is Nothing = False Then
                        If String.IsNullOrEmpty(s.Trim) = False Then
                            ' Unlike lists 1 and 2, "All" passes anywhere in list 4, not only as
                            ' the sole entry.
                            If s.Trim.ToLower = "All".ToLower Then Return True
                            Select Case s.Trim.ToLower
                                Case "type: not set"
                                    ' Value is not trimmed here, so only exactly "" or the text
                                    ' "type: not set" passes.
                                    If Value.Trim.ToLower = "type: not set" Or Value = "" Then Return True
                                Case "type: music api"
                                    If DType = HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Media Then Return True
                                Case "type: security api"
                                    If DType = HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Security Then Return True
                                Case "type: thermostat api"
                                    If DType = HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Thermostat Then Return True
                                ' A bare "type: plug-in" passes plug-in API devices that have no
                                ' interface name. Named interfaces are matched by "type: plug-in:
                                ' <name>" below.
                                Case "type: plug-in"
                                    If DType = HomeSeerAPI.DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In Then
                                        If IFace Is Nothing Then IFace = ""
                                        If String.IsNullOrEmpty(IFace.Trim) = True Then Return True
                                    End If
                                Case Else
                                    If s.Trim.ToLower.StartsWith("type: plug-in: ") Then
                                        Dim ifx As String = ""
                                        ' "type: plug-in: " is 15 characters and Mid counts from
                                        ' 1, so position 16 starts the name. For example, "Type:
                                        ' Plug-In: MyPlugin" gives "MyPlugin", which is compared
                                        ' to IFace ignoring case. An empty name skips the entry.
                                        ifx = Mid(s.Trim, 16)
                                        If String.IsNullOrEmpty(ifx.Trim) = True Then Continue For
                                        If IFace Is Nothing Then IFace = ""
                                        If String.IsNullOrEmpty(IFace.Trim) = False Then
                                            If IFace.Trim.ToLower = ifx.Trim.ToLower Then Return True
                                        End If
                                    ElseIf s.Trim.ToLower.StartsWith("type: unused type=") Then
                                        Dim u As Integer = -1
                                        Try
                                            ' "type: unused type=" is 18 characters, so Mid from
                                            ' 19 gives the number. For example, "Type: Unused
                                            ' Type=12" gives 12, compared with DType's numeric
                                            ' value. Val gives 0 when no number follows, so such
                                            ' an entry matches numeric value 0.
                                            u = Convert.ToInt32(Val(Mid(s.Trim, 19).Trim))
                                        Catch ex As Exception
                                            u = -1
                                        End Try
                                        If DType = u Then Return True
                                    ElseIf s.Trim.ToLower.StartsWith("type: undefined type=") Then
                                        Dim u As Integer = -1
                                        Try
                                            ' "type: undefined type=" is 21 characters, so the
                                            ' number starts at position 22.
                                            u = Convert.ToInt32(Val(Mid(s.Trim, 22).Trim))
                                        Catch ex As Exception
                                            u = -1
                                        End Try
                                        If DType = u Then Return True
                                    Else
                                        ' Any other entry is compared with the type string
                                        ' directly, and "null" matches an empty one.
                                        If Value Is Nothing Then Value = ""
                                        If s.Trim.ToLower = "null" Then
                                            If String.IsNullOrEmpty(Value.Trim) = True Then Return True
                                        End If
                                        If s.Trim.ToLower = Value.Trim.ToLower Then Return True
                                    End If
                            End Select
                        End If
                    End If
                Next
            Catch ex As Exception
                ' This path and a list 4 loop with no match both fall through to the final Return
                ' False.
                WriteMon("Error, MatchesSelector(4-Device)", ex.Message, "", 0, "HomeSeer", 0, True)
            End Try

        ElseIf Selector = eSelector.Selector3 AndAlso Which = D_or_E._Event Then
            'No Selector 3 for Events right now

        ElseIf Selector = eSelector.Selector4 AndAlso Which = D_or_E._Event Then
            'Special case for Events, match a specific device reference
            Try
                ' List 4 for events holds device references. Entries that are not numeric, other
                ' than "All", are ignored. A blank or non-numeric value fails at the first numeric
                ' entry. For example, {"12","40"} with " 40 " passes.
                If SD.colSelect4 Is Nothing Then Return False
                If SD.colSelect4.Count < 1 Then Return False
                If SD.colSelect4.Count = 1 Then
                    If SD.colSelect4(0) Is Nothing Then Return False
                    If String.IsNullOrEmpty(SD.colSelect4(0).Trim) Then Return False
                    If SD.colSelect4(0).Trim.ToLower = "All".ToLower Then Return True
                End If
                For Each s As String In SD.colSelect4
                    If s Is Nothing = False Then
                        If String.IsNullOrEmpty(s.Trim) = False Then
                            If s.Trim.ToLower = "All".ToLower Then Return True
                            If IsNumeric(s.Trim) = True Then
                                If Value Is Nothing Then Return False
                                If String.IsNullOrEmpty(Value.Trim) Then Return False
                                If IsNumeric(Value.Trim) = False Then Return False
                                Try
                                    If Convert.ToInt32(s.Trim) = Convert.ToInt32(Value.Trim) Then Return True
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    End If
                Next
                Return False
            Catch ex As Exception
                WriteMon("Error, MatchesSelector(4-Event)", ex.Message, "", 0, "HomeSeer", 0, True)
            End Try

        End If

        ' Reached for list 3 of events, so events never pass that list through this method. Also
        ' reached after logged errors and for a device list 4 with no match.
        Return False
    End Function

    ''' <summary>
    ''' Checks list 1 against HSLocation, list 2 against HSLocation2 and list 4 against the type
    ''' string, interface and API type; list 3 is not checked here. Nothing fields are set to "" on
    ''' the device object itself.
    ''' </summary>
    Public Function MatchesSelectors(ByRef dv As Classes.DeviceClass, User As String) As Boolean
        If dv Is Nothing Then Return False

        Dim SD As clsSelectorData = Nothing
        Try
            SD = GetSelector(User, D_or_E._Device)
        Catch ex As Exception
            SD = Nothing
        End Try
        ' The GetSelector call here fails a blank user name before any device field is changed.
        ' The later MatchesSelector calls are then served from the cache.
        If SD Is Nothing = True Then Return False

        If dv.HSLocation Is Nothing Then dv.HSLocation = ""
        If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""

        If dv.HSLocation Is Nothing Then dv.HSLocation = ""
        If MatchesSelector(User, D_or_E._Device, eSelector.Selector1, dv.HSLocation) Then
        Else
            Return False
        End If

        If dv.HSLocation2 Is Nothing Then dv.HSLocation2 = ""
        If MatchesSelector(User, D_or_E._Device, eSelector.Selector2, dv.HSLocation2) Then
        Else
            Return False
        End If

        If dv.HSInterface Is Nothing Then dv.HSInterface = ""
        If dv.HSDevice_Type_String Is Nothing Then dv.HSDevice_Type_String = ""
        If MatchesSelector(User, D_or_E._Device, eSelector.Selector4, dv.HSDevice_Type_String, dv.HSInterface, dv.HSDeviceType.Device_Type) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Checks list 1 against the event's group name, list 2 against sType and list 4 against the
    ''' device references in its actions and triggers. Unlike MatchesSelector, a missing or empty
    ''' list 1 or 2 skips that check, while list 4 must still be non-empty.
    ''' </summary>
    Public Function MatchesSelectors(ByRef ev As Classes.EventClass, User As String) As Boolean
        If ev Is Nothing Then Return False

        Dim SD As clsSelectorData = Nothing
        Try
            SD = GetSelector(User, D_or_E._Event)
        Catch ex As Exception
            SD = Nothing
        End Try
        If SD Is Nothing = True Then Return False

        ' An event with no group is put in the "Ungrouped" group, which is created if missing.
        ' This changes the event, and the group name test below relies on it.
        If ev.EvGroup Is Nothing Then
            Dim EG As Classes.EventGroup = Nothing
            Try
                EG = EventManager.GetEvGroup("Ungrouped")
            Catch ex As Exception
                EG = Nothing
            End Try
            If EG Is Nothing Then
                EG = New Classes.EventGroup
                EG.Group = "Ungrouped"
            End If
            EventManager.AddGroup(EG)
            ev.SetEvGroup = EG.Ref
        End If

        If ev.sType Is Nothing Then ev.sType = ""

        Dim sb As New StringBuilder
        sb.Append("<div id='dyndialog'>" & vbCrLf)

        'Selector 1 = event group
        If SD.colSelect1 Is Nothing = False Then
            If SD.colSelect1.Count >= 1 Then
                ' A single "All" entry, or a single Nothing entry, skips the group test. A single
                ' blank entry goes into the loop, matches nothing and fails.
                If SD.colSelect1.Count = 1 Then
                    If SD.colSelect1(0) Is Nothing = False Then
                        If SD.colSelect1(0).Trim.ToLower = "All".ToLower Then
                            GoTo Selector2Section
                        End If
                    Else
                        GoTo Selector2Section
                    End If
                End If
                For Each s As String In SD.colSelect1
                    If s Is Nothing = False Then
                        If String.IsNullOrEmpty(s.Trim) = False Then
                            ' The group name is compared after trimming and ignoring case. "null"
                            ' matches events whose group name is blank.
                            If s.Trim.ToLower = ev.EvGroup.Group.Trim.ToLower Then
                                GoTo Selector2Section
                            ElseIf s.Trim.ToLower = "null" Then
                                If String.IsNullOrEmpty(ev.EvGroup.Group.Trim) = True Then
                                    GoTo Selector2Section
                                End If
                            End If
                        End If
                    End If
                Next
                Return False
            End If
        End If

Selector2Section:

        If SD.colSelect2 Is Nothing = False Then
            If SD.colSelect2.Count >= 1 Then
                If SD.colSelect2.Count = 1 Then
                    If SD.colSelect2(0) Is Nothing = False Then
                        If SD.colSelect2(0).Trim.ToLower = "All".ToLower Then
                            GoTo Selector4Section
                        End If
                    Else
                        GoTo Selector4Section
                    End If
                End If
                For Each s As String In SD.colSelect2
                    If s Is Nothing = False Then
                        If String.IsNullOrEmpty(s.Trim) = False Then
                            ' sType is compared the same way, and "null" matches a blank type.
                            If s.Trim.ToLower = ev.sType.Trim.ToLower Then
                                GoTo Selector4Section
                            ElseIf s.Trim.ToLower = "null" Then
                                If String.IsNullOrEmpty(ev.sType.Trim) = True Then
                                    GoTo Selector4Section
                                End If
                            End If
                        End If
                    End If
                Next
                Return False
            End If
        End If

Selector4Section:

        Try
            If SD.colSelect4 Is Nothing Then Return False
            If SD.colSelect4.Count < 1 Then Return False
            If SD.colSelect4.Count = 1 Then
                If SD.colSelect4(0) Is Nothing Then Return False
                If String.IsNullOrEmpty(SD.colSelect4(0).Trim) Then Return False
                If SD.colSelect4(0).Trim.ToLower = "All".ToLower Then Return True
            End If
            ' Each numeric entry is a device reference. The event passes if any action or trigger
            ' refers to that device, according to the EventManager checks.
            For Each s As String In SD.colSelect4
                '=== Here we check for specific Action/Triggers/Conditions ===
                If s Is Nothing = False Then
                    If String.IsNullOrEmpty(s.Trim) = False Then
                        If s.Trim.ToLower = "All".ToLower Then Return True
                        If IsNumeric(s.Trim) = True Then
                            Dim devref As Integer
                            Try
                                devref = Convert.ToInt32(s.Trim)
                            Catch ex As Exception
                                Continue For
                            End Try
                            Dim aa() As Classes.EvAct_BASE = ev.GetAllActionConditions
                            If aa Is Nothing = False Then
                                If aa.Count > 0 Then
                                    Dim GlobalAdded As Boolean = False
                                    For Each a As Classes.EvAct_BASE In aa
                                        ' The first global-actions entry is tested once against
                                        ' the group's global actions. Any later global-actions
                                        ' entries, like all other actions, go through the
                                        ' per-action check.
                                        If a.Action_Type = Classes.ACTION_TYPE.ACTION_GLOBAL_ACTIONS And GlobalAdded = False Then
                                            GlobalAdded = True
                                            If EventManager.CheckGroupGlobalActionsForDevice(ev.EvGroup, devref, Nothing) = True Then Return True
                                        Else
                                            If EventManager.CheckActionForDevice(a, devref, Nothing) = True Then Return True
                                        End If
                                    Next
                                End If
                            End If
                            If ev.Triggers Is Nothing = False AndAlso ev.Triggers.Count > 0 Then
                                Dim GlobalAdded As Boolean = False
                                Dim tt() As Classes.EvTrig_BASE = ev.Triggers.GetAll
                                For Each a As Classes.EvTrig_BASE In tt
                                    ' Same pattern for triggers: the first global-conditions
                                    ' trigger is tested against the group's global conditions, and
                                    ' the others are tested one by one.
                                    If a.TriggerType = Classes.TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS And GlobalAdded = False Then
                                        GlobalAdded = True
                                        If EventManager.CheckGroupGlobalConditionsForDevice(ev.EvGroup, devref, Nothing) = True Then Return True
                                    Else
                                        If EventManager.CheckTriggerForDevice(a, devref, Nothing) = True Then Return True
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            WriteMon("Error, MatchesSelector(4-Event)", ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

        ' No entry in list 4 matched, or an error was logged.
        Return False
    End Function

End Class
