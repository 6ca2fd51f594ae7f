' Keeps a set of named device categories in memory, each with a guid, an image file name and a set
' of device reference numbers, and persists them as JSON. LoadCategories must run first: it fills
' AllCategories from Data\Categories.json, or seeds the default list when that file is missing,
' unreadable or empty. Categories are keyed by their upper-cased name, so name lookups go straight
' to the dictionary while guid lookups scan every entry. Each method that changes a category or
' its device set writes the whole dictionary back with SaveCategories. Most failures are swallowed
' and show up only as a False, Nothing or empty result.
Imports System.Collections.Concurrent
Imports System.IO
Imports Newtonsoft.Json
Imports Scheduler

Namespace SyvoNia
Class clsCategoryManager
	''' <summary>
	''' Holds one category. Newtonsoft writes and reads its public fields, so any field added here
	''' also appears in Categories.json.
	''' </summary>
	<Serializable()> Public Class category
		''' <summary>
		''' Filled with Guid.ToString("N"), 32 hex digits without dashes, when a category is
		''' created. Most guid lookups compare it exactly; RenameCategoryUsingGUID ignores case.
		''' </summary>
		Public guid As String = ""
		Public Name As String = ""
        ''' <summary>
        ''' Device reference numbers that belong to this category. As a HashSet, adding a ref that
        ''' is already present changes nothing.
        ''' </summary>
        Public ExplicitIncludeList As HashSet(Of Integer) = New HashSet(Of Integer)
        Public image As String = "" ' relative path to image
    End Class

    ''' <summary>
    ''' Keyed by the category name in upper case, e.g. "Door Locks" is stored under "DOOR LOCKS".
    ''' The rename methods remove and re-add entries so that key and Name stay in step.
    ''' </summary>
    Public AllCategories As ConcurrentDictionary(Of String, category) = New ConcurrentDictionary(Of String, category)

    ''' <summary>
    ''' Each AddCategoryByName call already saves the file and skips a name that is already present,
    ''' so running this over existing data adds only the missing defaults.
    ''' </summary>
    Sub DefaultCategories()
        ' general purpose
        AddCategoryByName("Appliances", "tumble-dryer.svg")
        AddCategoryByName("Audio-Video", "audio-video.svg")
        AddCategoryByName("Climate", "thermometer.svg")
        AddCategoryByName("Counters", "counter.svg")
        AddCategoryByName("Door Locks", "lock-smart.svg")
        AddCategoryByName("Emergency", "ambulance.svg")
        AddCategoryByName("Energy", "solar-power.svg")
        AddCategoryByName("Fans", "fan.svg")
        AddCategoryByName("Favorites", "cards-heart.svg")
        AddCategoryByName("Garage Door", "garage.svg")
        AddCategoryByName("Lights", "lightbulb-on-outline.svg")
        AddCategoryByName("Security", "shield-home.svg")
        AddCategoryByName("Sensors", "leak.svg")
        AddCategoryByName("Timers", "timer-sand.svg")
        AddCategoryByName("Water", "water-pump.svg")
        AddCategoryByName("Weather", "weather-lightning-rainy.svg")
        SaveCategories()
    End Sub

    Public Sub LoadCategories()
        Dim reset = False
        Try
            ' A missing file, a read or parse error, and an empty dictionary all lead to the same
            ' reset below.
            If File.Exists(FixPath(gExePath & "\Data\Categories.json")) Then
                Dim cats = File.ReadAllText(FixPath(gExePath & "\Data\Categories.json"))
                Dim settings = New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Auto}
                ' If the file holds a JSON null, the result is Nothing and the Count check throws;
                ' the Catch turns that into a reset as well.
                AllCategories = JsonConvert.DeserializeObject(Of ConcurrentDictionary(Of String, category))(cats, settings)
                If AllCategories.Count = 0 Then reset = True
            Else
                reset = True
            End If
        Catch ex As Exception
            reset = True
        End Try

        If reset Then
            ' Starts from a fresh dictionary because the failed load may have left AllCategories
            ' as Nothing or partly filled.
            AllCategories = New ConcurrentDictionary(Of String, category)
            'no cats file found, set up defaults
            DefaultCategories()
            SaveCategories()
        End If
    End Sub

    Public Sub SaveCategories()
        Try
            Dim x As String = ""
            ' TypeNameHandling.Auto matches the setting in LoadCategories, so the file stays
            ' readable by that method.
            Dim settings = New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Auto}
            x = JsonConvert.SerializeObject(AllCategories, settings)
            File.WriteAllText(FixPath(gExePath & "\Data\Categories.json"), x)
        Catch ex As Exception
            Console.WriteLine("Error saving categories: " & ex.Message)
        End Try
    End Sub

    Public Function GetCategoryByName(name As String) As category
        Try
            ' The name is trimmed and upper-cased to match the key, so " lights " finds "LIGHTS".
            ' A missing key makes Item throw, and the Catch turns that into Nothing.
            Return AllCategories.Item(name.Trim.ToUpper)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Function GetCategoryByGUID(guid As String) As category
        Try
            ' Linear scan with an exact, case-sensitive guid comparison; the first match is
            ' returned.
            For Each kvp As KeyValuePair(Of String, category) In AllCategories
                Dim cat As category = kvp.Value
                If cat.guid = guid Then
                    Return cat
                End If
            Next
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a SortedList keyed by display name, then copies it into an OrderedDictionary so
    ''' callers can enumerate name to category in sorted order.
    ''' </summary>
    Public Function GetAllCategoriesSorted() As Specialized.OrderedDictionary
        ' get categories alphabetized
        Dim sorted As SortedList = New SortedList
        Dim all2 As Specialized.OrderedDictionary = New Specialized.OrderedDictionary
        Dim s As String
        Try
            For Each kvp As KeyValuePair(Of String, category) In AllCategories
                s = kvp.Value.Name
                Try
                    ' SortedList.Add throws on a key already present, so only the first category
                    ' seen with a given name is kept.
                    sorted.Add(s, kvp.Value)
                Catch ex As Exception
                    'ignore dups
                End Try
            Next
        Catch ex As Exception
        End Try
        If sorted.Count > 0 Then
            For Each kvp As DictionaryEntry In sorted
                Try
                    all2.Add(kvp.Key, kvp.Value)
                Catch ex As Exception
                End Try
            Next
        End If
        Return all2
    End Function

    ''' <summary>
    ''' Same sorting as GetAllCategoriesSorted but returns only the names, and returns Nothing
    ''' rather than an empty array when there are no categories.
    ''' </summary>
    Public Function GetAllCategories() As String()
        Dim sorted As SortedList = New SortedList
        Dim s As String
        Try
            For Each kvp As KeyValuePair(Of String, category) In AllCategories
                s = kvp.Value.Name
                Try
                    sorted.Add(s, s)
                Catch ex As Exception
                    'ignore dups
                End Try
            Next
        Catch ex As Exception
        End Try
        If sorted.Count > 0 Then
            Dim all(sorted.Count - 1) As String
            sorted.Values.CopyTo(all, 0)
            Return all
        End If
        Return Nothing
    End Function

    Public Function GetAllCategoriesByID() As Generic.Dictionary(Of String, String)
        Dim cats As New Generic.Dictionary(Of String, String)
        Try
            For Each kvp As KeyValuePair(Of String, category) In AllCategories
                Try
                    ' Maps guid to name. A second category with the same guid throws on Add and is
                    ' skipped.
                    cats.Add(kvp.Value.guid, kvp.Value.Name)
                Catch ex As Exception
                    'ignore dups
                End Try
            Next
        Catch ex As Exception
        End Try
        Return cats
    End Function

    ''' <summary>
    ''' Ignores case. With categories "Lights" and "Door Locks" and the search "lock", a partial
    ''' match finds "door locks" and returns True, while an exact match returns False. Returns False
    ''' when the device has no categories or a lookup throws.
    ''' </summary>
    Public Function CategoryMatch(ref As Integer, search_string As String, partial_match As Boolean) As Boolean
        Try
            Dim cats() As String = GetCategoriesForDevice(ref)
            If cats Is Nothing Then Return False
            search_string = search_string.ToLower
            For Each s As String In cats
                If partial_match Then
                    If s.ToLower.Contains(search_string) Then Return True
                Else
                    If s.ToLower = search_string Then Return True
                End If
            Next
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Collects the names of categories whose include set holds ref, sorted by name and without
    ''' repeats. Returns Nothing when GetDeviceByRef finds no device or no category holds the ref.
    ''' </summary>
    Public Function GetCategoriesForDevice(ref As Integer) As String()
        Try
            Dim sorted As SortedList = New SortedList
            If Not (GetDeviceByRef(ref) Is Nothing) Then

                ' is it in any categories?
                For Each kvp As KeyValuePair(Of String, category) In AllCategories
                    Dim c As clsCategoryManager.category = kvp.Value
                    If c Is Nothing Then Continue For
                    ' Categories with no name are left out so they never show up in the result.
                    If c.Name = "" Then Continue For

                    For Each i As Integer In c.ExplicitIncludeList
                        Try
                            If i = ref Then
                                Try
                                    If Not sorted.ContainsKey(c.Name) Then sorted.Add(c.Name, c.Name)
                                Catch ex As Exception

                                End Try
                                ' One match is enough for this category, so the scan of its refs
                                ' stops here.
                                Exit For
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                Next

            End If
            If sorted.Count > 0 Then
                Dim allCats(sorted.Count - 1) As String
                sorted.Values.CopyTo(allCats, 0)
                Return allCats
            End If
            Return Nothing
        Catch ex As Exception
            Console.WriteLine("error in GetCategoriesForDevice:" & ex.Message)
        End Try
        Return New String(0) {}
    End Function

    ''' <summary>
    ''' Returns False only when the name lookup finds no category; otherwise it sets the image and
    ''' saves.
    ''' </summary>
    Public Function SetImageForCategoryByName(name As String, path As String) As Boolean
        Try
            Dim cat = GetCategoryByName(name)
            If Not cat Is Nothing Then
                cat.image = path
            Else
                Return False
            End If
        Catch ex As Exception
        End Try
        SaveCategories()
        Return True
    End Function
    Public Function SetImageForCategoryByGUID(image As String, guid As String) As Boolean
        Dim found = False
        Try
            ' No Exit For, so every category that carries this guid gets the new image, followed
            ' by a single save.
            For Each kvp As KeyValuePair(Of String, category) In AllCategories
                Dim c As clsCategoryManager.category = kvp.Value
                If c.guid = guid Then
                    c.image = image
                    found = True
                End If
            Next
        Catch ex As Exception
        End Try
        If found Then
            SaveCategories()
            Return True
        End If
        Return False
    End Function

    Public Function SetNameForCategoryByGUID(name As String, guid As String) As Boolean
        Dim found = False
        Try
            For Each kvp As KeyValuePair(Of String, category) In AllCategories
                Dim c As clsCategoryManager.category = kvp.Value
                If c.guid = guid Then
                    ' Re-keyed under the new name, as in RenameCategoryUsingGUID; refused when
                    ' another category holds that name.
                    If name.ToUpper <> kvp.Key AndAlso AllCategories.ContainsKey(name.ToUpper) Then Return False
                    ' TryRemove writes the removed value back into c, which is the same object, so
                    ' the rename and re-add below work on it.
                    AllCategories.TryRemove(kvp.Key, c)
                    c.Name = name
                    AllCategories.TryAdd(name.ToUpper, c)
                    found = True
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
        If found Then
            SaveCategories()
            Return True
        End If
        Return False
    End Function

    Public Function SetRefsForCategoryByGUID(devRefs As List(Of Integer), guid As String) As Boolean
        Dim found = False
        Try
            For Each kvp As KeyValuePair(Of String, category) In AllCategories
                Dim c As clsCategoryManager.category = kvp.Value
                If c.guid = guid Then
                    ' The set is rebuilt from the list, so repeated refs in devRefs collapse into
                    ' one entry. Later changes to devRefs do not affect the set.
                    c.ExplicitIncludeList = New HashSet(Of Integer)(devRefs)
                    found = True
                End If
            Next
        Catch ex As Exception
        End Try
        If found Then
            SaveCategories()
            Return True
        End If
        Return False
    End Function

    Public Function GetImageForCategoryByName(name As String) As String
        Try
            For Each kvp As KeyValuePair(Of String, category) In AllCategories
                Dim c As clsCategoryManager.category = kvp.Value
                ' Scans and compares Name ignoring case instead of using the dictionary key.
                ' Returns Nothing when no name matches.
                If c.Name.ToLower = name.ToLower Then Return c.image

            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    Function AddCategoryToDevice(ref As Integer, CategoryName As String) As Boolean
        ' Looks up the upper-cased name without trimming it, unlike AddCategoryByName and
        ' GetCategoryByName.
        If AllCategories.ContainsKey(CategoryName.ToUpper) Then
            Try

                If AllCategories(CategoryName.ToUpper).ExplicitIncludeList.Contains(ref) Then

                Else
                    AllCategories(CategoryName.ToUpper).ExplicitIncludeList.Add(ref)
                End If


            Catch ex As Exception

            End Try
        Else

            ' A category created here gets its own guid and the default image, as in
            ' AddCategoryByName.
            Dim c As New category With {.guid = System.Guid.NewGuid.ToString("N"), .image = "folder.svg"}
            ' An unknown name creates the category right away with this device as its only member,
            ' so callers can tag a device with a new category in one step.
            c.Name = CategoryName
            Try
                c.ExplicitIncludeList.Add(ref)
                AllCategories.TryAdd(CategoryName.ToUpper, c)
            Catch ex As Exception
            End Try
        End If

        ' Saves and returns True on both paths, including when the category already held the ref.
        SaveCategories()

        Return True
    End Function

    Function AddCategoryToDeviceByGUID(ref As Integer, guid As String) As Boolean
        ' Returns False only for an unknown guid; adding a ref that is already present still saves
        ' and returns True.
        Dim c = GetCategoryByGUID(guid)
        If c IsNot Nothing Then
            Try
                c.ExplicitIncludeList.Add(ref)
                SaveCategories()
                Return True
            Catch ex As Exception
            End Try

        End If
        Return False
    End Function

    ''' <summary>
    ''' Removes the ref from every category. Saves only if at least one set changed, but returns
    ''' True either way.
    ''' </summary>
    Function RemoveAllCategoriesFromDevice(ref As Integer) As Boolean
        Dim found = False
        Try
            For Each kvp As KeyValuePair(Of String, category) In AllCategories
                Dim c As clsCategoryManager.category = kvp.Value
                If c.ExplicitIncludeList.Remove(ref) Then
                    found = True
                End If
            Next
        Catch ex As Exception
        End Try
        If found Then SaveCategories()
        Return True
    End Function

    ''' <summary>
    ''' An unknown category name is not an error here: the method still saves and returns True.
    ''' </summary>
    Function RemoveCategoryFromDevice(ref As Integer, CategoryName As String) As Boolean
        If AllCategories.ContainsKey(CategoryName.ToUpper) Then
            Try

                AllCategories(CategoryName.ToUpper).ExplicitIncludeList.Remove(ref)

            Catch ex As Exception

            End Try

        End If

        SaveCategories()

        Return True
    End Function

    Function RemoveCategoryFromDeviceByGUID(ref As Integer, guid As String) As Boolean
        Dim c = GetCategoryByGUID(guid)
        If c IsNot Nothing Then
            ' Returns True for a known guid whether or not the ref was a member.
            c.ExplicitIncludeList.Remove(ref)
            SaveCategories()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the new category's guid, or an empty string when a category with the same trimmed,
    ''' upper-cased name already exists. The file is saved in both cases.
    ''' </summary>
    Public Function AddCategoryByName(CategoryName As String, Optional image As String = "") As String
        Dim C As New category
        Dim found = False
        Dim new_guid = ""
        C.Name = CategoryName.Trim
        C.guid = System.Guid.NewGuid.ToString("N")

        ' Only image files present under html\images\Categories are kept. For "fan.svg", if that
        ' file is missing the category gets "folder.svg". An empty image argument makes the path a
        ' directory, which File.Exists rejects, so it also falls back to "folder.svg".
        If Not File.Exists(FixPath(gExePath & "\html\images\Categories\" & image)) Then
            image = ""
        End If
        If image = "" Then
            image = "folder.svg"
        End If

        C.image = image

        Try
            For Each kvp As KeyValuePair(Of String, category) In AllCategories
                Try
                    ' Keys are already stored in upper case; this scan finds an existing entry
                    ' before TryAdd would refuse it silently.
                    If kvp.Key.ToUpper = C.Name.ToUpper Then
                        found = True
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next

            If Not found Then
                AllCategories.TryAdd(C.Name.ToUpper, C)
                new_guid = C.guid
            End If
        Catch ex As Exception
        End Try

        SaveCategories()
        Return new_guid

    End Function

    ''' <summary>
    ''' Removes the first category with this exact guid, then saves. Returns True even when no
    ''' category matched.
    ''' </summary>
    Public Function DeleteCategoryUsingGUID(guid As String) As Boolean
        Try
            For Each kvp As KeyValuePair(Of String, category) In AllCategories
                Try
                    If kvp.Value.guid = guid Then
                        Dim d As category = Nothing
                        AllCategories.TryRemove(kvp.Key, d)
                        Exit For
                    End If
                Catch ex As Exception

                End Try
            Next
            SaveCategories()
        Catch ex As Exception
        End Try
        Return True
    End Function

    Public Function DeleteCategoryUsingName(name As String) As Boolean
        Try
            ' A missing key makes Item throw, and the Catch returns False; the name is upper-cased
            ' but not trimmed.
            If AllCategories.Item(name.ToUpper) Is Nothing Then Return False
            Dim d As category = Nothing
            AllCategories.TryRemove(name.ToUpper, d)
            SaveCategories()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Finds the entry by key, then moves the category object to the key of the new name so later
    ''' name lookups find it.
    ''' </summary>
    Public Function RenameCategoryUsingName(oldname As String, newname As String) As Boolean
        Try
            For Each kvp As KeyValuePair(Of String, category) In AllCategories
                Try
                    If kvp.Key.ToUpper = oldname.ToUpper Then
                        ' remove and change the name
                        Dim d As category = Nothing
                        ' Renaming "Fans" to "Lights" returns False while "LIGHTS" is taken, but
                        ' "Fans" to "FANS" passes because the old and new keys are the same.
                        If newname.ToUpper <> oldname.ToUpper AndAlso AllCategories.ContainsKey(newname.ToUpper) Then Return False
                        AllCategories.TryRemove(oldname.ToUpper, d)
                        If d Is Nothing Then Return False
                        d.Name = newname
                        AllCategories.TryAdd(newname.ToUpper, d)
                        SaveCategories()
                        Return True
                    End If
                Catch ex As Exception
                    Return False
                End Try
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function RenameCategoryUsingGUID(newname As String, guid As String) As Boolean
        Try
            For Each kvp As KeyValuePair(Of String, category) In AllCategories
                Try
                    ' The guid is compared ignoring case, unlike GetCategoryByGUID.
                    If kvp.Value.guid.ToLower = guid.ToLower Then
                        ' remove and change the name
                        Dim d As category = Nothing
                        If newname.ToUpper <> kvp.Key AndAlso AllCategories.ContainsKey(newname.ToUpper) Then Return False
                        ' The key to remove is rebuilt from Name. If it differs from the stored
                        ' key, nothing is removed, d stays Nothing and the method returns False.
                        AllCategories.TryRemove(kvp.Value.Name.ToUpper, d)
                        If d Is Nothing Then Return False
                        d.Name = newname
                        AllCategories.TryAdd(newname.ToUpper, d)
                        SaveCategories()
                        Return True
                    End If
                Catch ex As Exception
                    Return False
                End Try
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
End Namespace
