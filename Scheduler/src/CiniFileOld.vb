' Loads an INI-style text file into nested ordered dictionaries, answers lookups from them, and
' rewrites the whole file from memory after each change. ReadINI parses the file into a section
' map and a per-section key map. It keeps both in shared caches keyed by path, together with the
' file's last write time, so a later ReadINI on an unchanged file reuses the same dictionary
' objects instead of reparsing. GetFile, GetSection and GetSectionDict only read those
' dictionaries, while WriteFile, AddSetting, DeleteSetting and ClearSection edit them in place and
' then call SaveSettings, which writes them back to disk and refreshes the cached time. One shared
' lock guards all instances, and the path must be set through INIFile first, since the
' dictionaries stay Nothing until ReadINI runs.
Imports System.IO
Imports System.Text

Public Class CiniFileOld
    ''' <summary>
    ''' Maps each lower-cased section name to its spelling as first seen; its insertion order
    ''' decides the order of sections when the file is rewritten.
    ''' </summary>
    Private AllSections As Specialized.OrderedDictionary
    ''' <summary>
    ''' Maps each lower-cased section name to an OrderedDictionary keyed by lower-cased, trimmed
    ''' setting names, whose values hold the name as written, a Chr(2) separator, then the raw
    ''' value; e.g. the line "Port = 80" is stored under "port" as "Port " &amp; Chr(2) &amp; " 80".
    ''' A section gets an entry here only when its first key is added, so a header with no keys
    ''' exists only in AllSections.
    ''' </summary>
    Private AllSectionsKeyPairs As Specialized.OrderedDictionary
    Private iniFilePath As String
    ''' <summary>
    ''' Shared by every instance, so reads and edits of all INI files are serialised; SyncLock is
    ''' re-entrant on one thread, which lets ReadINI call WriteFile while holding it.
    ''' </summary>
    Private Shared SettingsLock As New Object
    ''' <summary>
    ''' Shared caches keyed by the normalised path: INIFiles holds each file's key map, INISections
    ''' its section map, INIFileDates the last write time they reflect. Instances loading the same
    ''' unchanged path receive the very same dictionary objects, so an edit made through one
    ''' instance is seen by the others.
    ''' </summary>
    Private Shared INIFiles As New System.Collections.SortedList
    Private Shared INISections As New System.Collections.SortedList
    Private Shared INIFileDates As New System.Collections.SortedList

    Public Sub New()
    End Sub

    Dim strInI As String = ""
    Public Property INIFile As String
        Get
            INIFile = strInI
        End Get
        Set(ByVal Value As String)
            ' The normalised path is the key into every shared cache, and assigning it reloads at
            ' once so the dictionaries are ready for the other members.
            strInI = Global_Utils.FixPath(Value)
            ReadINI()
        End Set
    End Property

    ''' <summary>
    ''' Returns True when the file is absent, holds only whitespace, or cannot be read, because any
    ''' exception falls through to the final Return True.
    ''' </summary>
    Private Function FileIsEmptyOrMissing(fpath As String) As Boolean
        Try
            If (Not File.Exists(fpath)) Then
                Return True
            End If
            If (File.ReadAllText(fpath).Trim() = "") Then
                Return True
            End If
            Return False
        Catch ex As Exception
        End Try
        Return True
    End Function

    Public Sub ReadINI()

        Dim strCurrentSection As String = ""
        Dim strLine As String
        iniFilePath = strInI
        Dim sections(), sectionData As String
        SyncLock SettingsLock
            ' Fast path: cached dictionaries are reused only when a time is recorded for this
            ' path, the file still exists, its write time equals that record, and a key map is
            ' cached. A vanished file drops its time and key map, so it is handled as new.
            If INIFileDates.ContainsKey(INIFile) Then
                If Not File.Exists(INIFile) Then
                    INIFileDates.Remove(INIFile)
                    INIFiles.Remove(INIFile)
                Else
                    If File.GetLastWriteTime(INIFile) = INIFileDates(INIFile) Then
                        If INIFiles.ContainsKey(INIFile) Then
                            AllSectionsKeyPairs = INIFiles(INIFile)
                            AllSections = INISections(INIFile)
                            Exit Sub
                        End If
                    End If
                End If
            End If
            ' Fresh dictionaries for a full parse; when the file is missing they stay empty, so
            ' lookups return "" until something is written.
            AllSectionsKeyPairs = New Specialized.OrderedDictionary
            AllSections = New Specialized.OrderedDictionary

            If File.Exists(strInI) Then
                Try
                    Dim i As Integer = 0
                    Dim readTime As Date
                    ' Makes up to 100 attempts 50 ms apart, about 5 seconds in total, while
                    ' another process holds the file. After that it returns with no
                    ' dictionaries, so later saves write nothing, and leaves the cache untouched.
                    While True
                        Try
                            readTime = File.GetLastWriteTime(strInI)
                            ' FileShare.Read admits other readers but fails while another process
                            ' holds the file for writing, which is what the retry loop waits out.
                            Dim oStream As New FileStream(strInI, FileMode.Open, FileAccess.Read, FileShare.Read)
                            Dim oReader As New StreamReader(oStream)
                            sectionData = oReader.ReadToEnd()
                            oReader.Close()
                            oStream.Close()
                            Exit While
                        Catch ex As Exception
                            Threading.Thread.Sleep(50)
                            i += 1
                            If i >= 100 Then
                                AllSectionsKeyPairs = Nothing
                                AllSections = Nothing
                                Exit Sub
                            End If
                        End Try
                    End While
                    If sectionData <> "" Then
                        ' Splitting on the CR and LF characters separately turns each CRLF into an
                        ' extra empty entry; empty lines match no branch below and are dropped.
                        sections = sectionData.Split(vbCrLf.ToCharArray())
                        For Each strLine In sections
                            ' Lines are not trimmed, so a header with leading spaces is not taken
                            ' as a section. The name is the text between the first "[" and the
                            ' first "]", trimmed, e.g. "[ Web ]" gives "Web"; a repeated header
                            ' keeps its first spelling, and its later keys join the same section.
                            If strLine.StartsWith("[") And strLine.EndsWith("]") Then
                                strCurrentSection = strLine.Substring(1, strLine.IndexOf("]") - 1).Trim()
                                If Not AllSections.Contains(strCurrentSection.ToLower()) Then
                                    AllSections.Add(strCurrentSection.ToLower(), strCurrentSection)
                                End If
                            Else 'inside a section
                                ' Only the first character marks a comment, and lines before any
                                ' header are skipped because strCurrentSection is still empty.
                                If strLine.StartsWith(";") Or strLine.StartsWith("'") Or strLine.StartsWith("#") Then
                                    'this is a comment
                                ElseIf strCurrentSection <> "" Then
                                    Dim iEquals As Integer = strLine.IndexOf("=")
                                    ' The key ends at the first "=", so "a=b=c" yields key "a" and
                                    ' value "b=c"; a line starting with "=" has no key and is
                                    ' ignored.
                                    If iEquals > 0 Then
                                        Dim ssKeyData As Specialized.OrderedDictionary
                                        ' We have a key-value
                                        If AllSectionsKeyPairs.Contains(strCurrentSection.ToLower()) Then
                                            ssKeyData = AllSectionsKeyPairs(strCurrentSection.ToLower())
                                        Else
                                            ssKeyData = New Specialized.OrderedDictionary
                                            Try
                                                AllSectionsKeyPairs.Add(strCurrentSection.ToLower(), ssKeyData)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                        Try
                                            ' Adding a key already present in the section throws
                                            ' and is swallowed, so the first occurrence of a
                                            ' duplicate key wins.
                                            ssKeyData.Add(strLine.Substring(0, iEquals).ToLower().Trim(), strLine.Substring(0, iEquals) + Chr(2) + strLine.Substring(iEquals + 1))
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                            End If
                        Next
                    End If
                    ' Replaces this path's cache entries with the new dictionaries, which from
                    ' here on are shared by reference with this instance.
                    If INIFiles.ContainsKey(INIFile) Then
                        Try
                            INIFiles.Remove(INIFile)
                        Catch ex As Exception
                        End Try

                    End If
                    If INISections.ContainsKey(INIFile) Then
                        Try
                            INISections.Remove(INIFile)
                        Catch ex As Exception
                        End Try

                    End If

                    Try
                        INIFiles.Add(INIFile, AllSectionsKeyPairs)
                        INISections.Add(INIFile, AllSections)
                    Catch ex As Exception
                        ' If either add fails, both caches are emptied for every path, so each
                        ' file is reparsed on its next ReadINI.
                        INIFiles = New SortedList
                        INISections = New SortedList
                    End Try
                    Try
                        ' The time is taken before reading, so a change made during the read is
                        ' seen by the next ReadINI.
                        Dim dt As Date
                        dt = readTime
                        If INIFileDates.ContainsKey(INIFile) Then
                            Try
                                INIFileDates.Remove(INIFile)
                            Catch ex As Exception
                                INIFileDates = New SortedList
                            End Try
                        End If
                        INIFileDates.Add(INIFile, dt)
                    Catch ex As Exception
                    End Try

                Catch ex As Exception
                    ' A failure while parsing or caching is logged and leaves whatever the
                    ' dictionaries held by then.
                    Global_Utils.WriteMon("Error", "In ReadINI:" + ex.Message, "", 0, "HomeSeer", 0, True)
                End Try
            Else
                ' A missing settings.ini under a Config folder is recreated with a default web
                ' server port; WriteFile takes the same lock again on this thread, and its
                ' SaveSettings creates the file.
                If strInI.EndsWith("Config\settings.ini") Or strInI.EndsWith("Config/settings.ini") Then
                    Call WriteFile("Settings", "gWebSvrPort", "80")
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Finds the section by its lower-cased name and the key by its lower-cased, trimmed name, and
    ''' returns the trimmed text after Chr(2), or "" when either is missing or anything throws.
    ''' </summary>
    Public Function GetFile(ByVal sectionName As String, ByVal settingName As String) As String
        Dim ss As Specialized.OrderedDictionary
        Dim sValue As String = ""
        Dim seperator() As Char = {Chr(2)}
        Dim sReturnvalue As String
        Dim sParts As String()
        SyncLock SettingsLock
            Try
                If AllSectionsKeyPairs.Contains(sectionName.ToLower()) Then
                    ss = AllSectionsKeyPairs(sectionName.ToLower())
                    Try
                        ' OrderedDictionary's indexer returns Nothing for an absent key rather
                        ' than throwing, which the following check relies on.
                        sReturnvalue = ss(settingName.ToLower().Trim())
                        If Not sReturnvalue Is Nothing Then
                            sParts = sReturnvalue.Split(seperator)
                            If Not sParts Is Nothing Then
                                sValue = sParts(1).Trim()
                                ' Quotes are stripped only when the value both starts and ends
                                ' with one, and TrimStart/TrimEnd remove every repeated quote, so
                                ' "80" and ""80"" both return 80.
                                If sValue.StartsWith("""") And sValue.EndsWith("""") Then
                                    sValue = sValue.TrimStart(""""c)
                                    sValue = sValue.TrimEnd(""""c)
                                End If
                                Return sValue
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
            Return ""
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the section's entries as "Name=Value" in stored order, with the name as written and
    ''' the value untrimmed and still quoted; an unknown section gives an empty array.
    ''' </summary>
    Public Function GetSection(ByVal sectionName As String) As String()
        Dim ss As Specialized.OrderedDictionary
        Dim sValue As String = ""
        Dim seperator() As Char = {Chr(2)}
        Dim sReturnvalue As String
        Dim AL As New ArrayList
        Dim sParts As String()
        SyncLock SettingsLock
            Try
                If AllSectionsKeyPairs.Contains(sectionName.ToLower()) Then
                    ss = AllSectionsKeyPairs(sectionName.ToLower())
                    Try
                        For Each local As DictionaryEntry In ss
                            sReturnvalue = local.Value
                            If Not sReturnvalue Is Nothing Then
                                sParts = sReturnvalue.Split(seperator)
                                AL.Add(sParts(0) + "=" + sParts(1))
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
        End SyncLock
        Return AL.ToArray(GetType(String))
    End Function

    ''' <summary>
    ''' Reads the same entries as GetSection but keys the result by the name as written. Those names
    ''' are unique because each comes from a distinct lower-cased, trimmed key, so Add does not
    ''' collide.
    ''' </summary>
    Public Function GetSectionDict(ByVal sectionName As String) As Dictionary(Of String, String)
        Dim ss As Specialized.OrderedDictionary
        Dim seperator() As Char = {Chr(2)}
        Dim sReturnvalue As String
        Dim dict As New Dictionary(Of String, String)
        Dim sParts As String()
        SyncLock SettingsLock
            Try
                If AllSectionsKeyPairs.Contains(sectionName.ToLower()) Then
                    ss = AllSectionsKeyPairs(sectionName.ToLower())
                    Try
                        For Each local As DictionaryEntry In ss
                            sReturnvalue = local.Value
                            If Not sReturnvalue Is Nothing Then
                                sParts = sReturnvalue.Split(seperator)
                                dict.Add(sParts(0), sParts(1))
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
            End Try
        End SyncLock
        Return dict
    End Function

    ''' <summary>
    ''' An empty value deletes an existing key and is ignored for a missing one. Otherwise an
    ''' existing key is replaced in place, keeping its position but taking the new spelling, and a
    ''' new key is appended to the end of its section. SaveSettings runs after every call, even when
    ''' nothing changed.
    ''' </summary>
    Public Sub WriteFile(ByVal sectionName As String, ByVal settingName As String, ByVal settingValue As String)
        Try
            Dim ss As Specialized.OrderedDictionary
            Dim sLine As String

            SyncLock SettingsLock
                If AllSectionsKeyPairs.Contains(sectionName.ToLower()) Then
                    ' section exists
                    ss = AllSectionsKeyPairs(sectionName.ToLower())
                Else
                    ss = New Specialized.OrderedDictionary
                End If
                sLine = ss(settingName.ToLower())
                If Not sLine Is Nothing Then
                    ' line already exists, need to remove and replace
                    If settingValue = "" Then
                        ss.Remove(settingName.ToLower().Trim())
                    Else
                        ss(settingName.ToLower().Trim()) = settingName + Chr(2) + settingValue
                    End If
                Else
                    ' line doesn't exist, need to add it.
                    ' First check that we are not trying to write a "removed" key back again
                    If settingValue = "" Then ' this is a removal, can safely ignore this
                    Else
                        ' Now add the new value
                        sLine = settingName + Chr(2) + settingValue
                        ss.Add(settingName.ToLower().Trim(), sLine)
                        ' now check that the section is in the section list
                        If Not AllSections.Contains(sectionName.ToLower().Trim()) Then
                            AllSections.Add(sectionName.ToLower().Trim(), sectionName.Trim())
                            AllSectionsKeyPairs.Add(sectionName.ToLower().Trim(), ss)
                        Else
                            ' section already in list, check whether the key value is there
                            If Not AllSectionsKeyPairs.Contains(sectionName.ToLower().Trim()) Then
                                AllSectionsKeyPairs.Add(sectionName.ToLower().Trim(), ss)
                            End If

                        End If
                    End If
                End If
            End SyncLock

        Catch ex As Exception
        End Try
        ' Save file
        SaveSettings()
    End Sub

    ''' <summary>
    ''' Ensures the section exists and adds the key with an empty value, stored as the name followed
    ''' by Chr(2), so it is saved as "Name=" and GetFile returns "". For an existing key, Exit Sub
    ''' releases the lock and skips SaveSettings.
    ''' </summary>
    Public Sub AddSetting(ByVal sectionName As String, ByVal settingName As String)
        Dim ss As Specialized.OrderedDictionary
        Try
            SyncLock SettingsLock
                If AllSectionsKeyPairs.Contains(sectionName.ToLower().Trim()) Then
                    ss = AllSectionsKeyPairs(sectionName.ToLower().Trim())
                Else
                    ss = New Specialized.OrderedDictionary
                    If Not AllSections.Contains(sectionName.ToLower().Trim()) Then AllSections.Add(sectionName.ToLower().Trim(), sectionName.Trim())
                    AllSectionsKeyPairs.Add(sectionName.ToLower().Trim(), ss)
                End If
                ' An existing key keeps its value; a missing key is added with an empty value.
                If ss.Contains(settingName.ToLower().Trim()) Then Exit Sub
                ss.Add(settingName.ToLower().Trim(), settingName + Chr(2))
            End SyncLock
        Catch ex As Exception
        End Try
        ' Save file
        SaveSettings()
    End Sub

    ''' <summary>
    ''' Only an actual removal rewrites the file; the section stays even if it becomes empty and is
    ''' then saved as a bare header.
    ''' </summary>
    Public Sub DeleteSetting(ByVal sectionName As String, ByVal settingName As String)
        Dim blFound As Boolean
        Dim ss As Specialized.OrderedDictionary
        SyncLock SettingsLock
            Try
                If AllSectionsKeyPairs.Contains(sectionName.ToLower()) Then

                    ss = AllSectionsKeyPairs(sectionName.ToLower())
                    If ss.Contains(settingName.ToLower()) Then
                        ss.Remove(settingName.Trim.ToLower())
                        blFound = True
                    End If
                End If
            Catch ex As Exception
            End Try
        End SyncLock
        If blFound Then
            SaveSettings()
        End If
    End Sub

    ''' <summary>
    ''' Drops the section and its keys only when it has a key map; a header with no keys is left in
    ''' AllSections. The file is rewritten on every call, and sectionName is never changed although
    ''' it is passed ByRef.
    ''' </summary>
    Public Sub ClearSection(ByRef sectionName As String)
        Try
            SyncLock SettingsLock
                If AllSectionsKeyPairs.Contains(sectionName.ToLower()) Then
                    AllSectionsKeyPairs.Remove(sectionName.ToLower())
                    If AllSections.Contains(sectionName.ToLower()) Then
                        AllSections.Remove(sectionName.ToLower())
                    End If

                End If
            End SyncLock
            SaveSettings()
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "In ClearSection:" + ex.Message + " INI:" + INIFile, "", 0, "HomeSeer", 0, True)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the whole file from memory: sections in AllSections order with their stored
    ''' spelling, then each key as "name=value" from the text on either side of Chr(2). Comments,
    ''' blank lines and anything above the first header in the read file are not kept.
    ''' </summary>
    Private Sub SaveSettings()
        Dim sSection As String = ""
        Dim oSb As New StringBuilder
        Try
            Dim sLine(), sSectionData As String
            Dim ss As Specialized.OrderedDictionary
            SyncLock SettingsLock
                For Each local As DictionaryEntry In AllSections
                    sSection = local.Value
                    oSb.Append("[" + sSection + "]" + vbCrLf)
                    sSection = sSection.ToLower()
                    If AllSectionsKeyPairs.Contains(sSection) Then
                        ss = AllSectionsKeyPairs(sSection)
                        For Each localSS As DictionaryEntry In ss
                            ' Sort the name and value
                            sSectionData = localSS.Value
                            If Not sSectionData Is Nothing Then
                                If Not sSectionData = "" Then
                                    sLine = sSectionData.Split(Chr(2))
                                    oSb.Append(sLine(0) + "=" + sLine(1) + vbCrLf)
                                End If
                            End If
                        Next
                    End If
                Next
                Try
                    Global_Utils.WriteAllTextWithWriteThrough(strInI, oSb.ToString)
                Catch ex As Exception
                    Global_Utils.WriteMon("Warning", "Could not write to INI file " + INIFile + ":" + ex.Message, "", 0, "HomeSeer", 0, True)
                End Try
                ' Records the new write time, so the next ReadINI on this path treats the file as
                ' unchanged and, when a key map is cached, reuses the dictionaries just edited
                ' instead of reparsing.
                Try
                    Dim dt As Date
                    dt = File.GetLastWriteTime(INIFile)
                    If INIFileDates.ContainsKey(INIFile) Then
                        Try
                            INIFileDates.Remove(INIFile)
                        Catch ex As Exception
                            INIFileDates = New SortedList
                        End Try
                    End If
                    INIFileDates.Add(INIFile, dt)
                Catch ex As Exception
                End Try

            End SyncLock
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Saving INI file: " + ex.Message + " File:" + INIFile, "", 0, "HomeSeer", 0, True)
        End Try

    End Sub

End Class
