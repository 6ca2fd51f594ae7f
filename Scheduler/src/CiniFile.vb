' Keeps an INI file's sections and keys in memory and writes the whole file back on every change.
' Each CiniFile points, through INIFile, at an IniState shared by every instance that names the
' same full path, so they all see one set of parsed data and one cache stamp. ReadINI fills that
' state from disk, and the Get methods read only from memory. WriteFile, AddSetting, DeleteSetting
' and ClearSection change the memory copy, then call SaveSettings, which rewrites the file. Every
' public member takes InstanceLock first and then the shared SettingsLock, always in that order.
Imports System.IO
Imports System.Collections.Specialized
Imports System.Text

Public Class CiniFile
    ''' <summary>
    ''' Shared per file. AllSections maps each lower-cased section name to its original spelling and
    ''' sets the order in which sections are written. AllSectionsKeyPairs maps the same lower-cased
    ''' name to an OrderedDictionary of that section's keys.
    ''' </summary>
    Private Class IniState
        Public ReadOnly SettingsLock As New Object()
        Public AllSections As New OrderedDictionary()
        Public AllSectionsKeyPairs As New OrderedDictionary()
        ''' <summary>
        ''' Set when the last read gave up. SaveSettings then refuses to write, so an unreadable
        ''' file is never replaced by the empty in-memory copy.
        ''' </summary>
        Public LoadFailed As Boolean
        Public HasCache As Boolean
        ''' <summary>
        ''' Last-write time of the file when it was last read or saved. ReadINI compares it with the
        ''' file on disk to decide whether it can skip parsing.
        ''' </summary>
        Public LastWriteTime As Date
    End Class

    ''' <summary>
    ''' Guards strInI, resolvedPath and the State reference of this one instance. The members below
    ''' lock it before State.SettingsLock, so State cannot be swapped between choosing the lock and
    ''' using the data.
    ''' </summary>
    Private ReadOnly InstanceLock As New Object()
    ''' <summary>
    ''' Path comparison ignores case only where the directory separator is a backslash, so on
    ''' Windows "C:\A.ini" and "c:\a.ini" share one state.
    ''' </summary>
    Private ReadOnly Shared FileStates As New Concurrent.ConcurrentDictionary(Of String, IniState)(If(
        Path.DirectorySeparatorChar = "\", StringComparer.OrdinalIgnoreCase, StringComparer.Ordinal))

    Private State As New IniState()

    Private ReadOnly Property AllSections As OrderedDictionary
        Get
            Return State.AllSections
        End Get
    End Property

    Private ReadOnly Property AllSectionsKeyPairs As OrderedDictionary
        Get
            Return State.AllSectionsKeyPairs
        End Get
    End Property

    Private strInI As String = ""
    Private resolvedPath As String = ""

    Public Property INIFile As String
        Get
            SyncLock InstanceLock
                Return strInI
            End SyncLock
        End Get
        Set(ByVal Value As String)
            ' Swaps this instance onto the state for the new path. Another instance already using
            ' that path hands over its parsed data, and ReadINI then returns at once if the file
            ' is unchanged.
            SyncLock InstanceLock
                Dim sanitizedPath = Global_Utils.FixPath(Value)
                Dim normalizedPath = Path.GetFullPath(sanitizedPath)
                State = FileStates.GetOrAdd(normalizedPath, Function(path) New IniState())
                strInI = sanitizedPath
                resolvedPath = normalizedPath
                ReadINI()
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Returns True for a missing or zero-length file, and also for any exception. Files over 64
    ''' bytes count as non-empty without being read; smaller ones count as empty when they hold only
    ''' whitespace.
    ''' </summary>
    Private Function FileIsEmptyOrMissing(fpath As String) As Boolean
        Try
            Dim fInfo = New IO.FileInfo(fpath)
            If Not fInfo.Exists Then Return True
            If fInfo.Length = 0 Then Return True
            If fInfo.Length > 64 Then Return False
            Return File.ReadAllText(fpath).Trim() = ""
        Catch ex As Exception ' file is probably in use.
        End Try
        Return True
    End Function

    Public Sub ReadINI()
        Dim sLine As String
        Dim lStr As String = ""
        Dim lLine() As String
        Dim fileText As String
        SyncLock InstanceLock
            SyncLock State.SettingsLock
                State.LoadFailed = False
                ' Cache hit: another call or instance already parsed this exact file version, so
                ' the current dictionaries are kept. LoadFailed was already cleared above.
                If State.HasCache AndAlso IO.File.Exists(resolvedPath) AndAlso
               File.GetLastWriteTime(resolvedPath) = State.LastWriteTime Then
                    Return
                Else
                    State.HasCache = False
                End If

                ' New dictionaries replace the old ones rather than being cleared. The AllSections
                ' and AllSectionsKeyPairs properties always go through State, so every member sees
                ' the new ones.
                State.AllSectionsKeyPairs = New OrderedDictionary
                State.AllSections = New OrderedDictionary()

                ' Restores from the .bak copy only when the main file is empty or missing and the
                ' backup has content. A failed copy is ignored and parsing goes on with whatever
                ' exists.
                If IO.File.Exists(resolvedPath & ".bak") AndAlso FileIsEmptyOrMissing(resolvedPath) AndAlso
                Not FileIsEmptyOrMissing(resolvedPath & ".bak") Then
                    Try
                        File.Copy(resolvedPath & ".bak", resolvedPath, True)
                        Global_Utils.WriteMon("Warning", "INI file " & strInI & " was empty or missing, restored from backup", "", 0, "HomeSeer", 0, True)
                    Catch ex As Exception
                    End Try
                End If

                ' read entire file in 
                If IO.File.Exists(resolvedPath) Then
                    Try

                        Dim retries As Integer = 0
                        Dim readTime As Date
                        ' Up to five attempts with a 10 ms pause between them. After the fifth
                        ' failure the dictionaries stay empty and LoadFailed blocks later saves.
                        While True
                            Try
                                readTime = File.GetLastWriteTime(resolvedPath)
                                ' This open routine will open the file even if something else has it open for writing
                                using fs as new IO.FileStream(resolvedPath, IO.FileMode.Open, IO.FileAccess.Read,
                                                              IO.FileShare.Read Or IO.FileShare.Write Or IO.FileShare.Delete)
                                    using re = new IO.StreamReader(fs)
                                        fileText = re.ReadToEnd()
                                    End Using 
                                End Using
                                Exit While
                            Catch ex As Exception
                                retries += 1
                                If retries >= 5 Then
                                    Global_Utils.WriteMon("Warning", "Could not read INI file " & INIFile & ":" & ex.Message, "", 0, "HomeSeer", 0, True)
                                    State.LoadFailed = True
                                    Return
                                Else
                                    ' we may be in the process of writing the file, briefly wait and try again
                                    Threading.Thread.Sleep(10)
                                End If
                            End Try
                        End While
                        If fileText <> "" Then
                            'Split file into sections and process
                            lLine = fileText.Split(vbCrLf.ToCharArray)
                            For n = 0 To lLine.Count - 1
                                sLine = lLine(n)
                                ' "[ Main ]" becomes section "Main", stored under key "main". A
                                ' repeated header keeps its first spelling, and its later keys
                                ' join the same section.
                                If sLine.StartsWith("[") And sLine.EndsWith("]") Then
                                    lStr = sLine.Substring(1, sLine.IndexOf("]") - 1).Trim
                                    If Not State.AllSections.Contains(lStr.ToLower) Then State.AllSections.Add(lStr.ToLower, lStr)
                                ElseIf Not (sLine.StartsWith(";") Or sLine.StartsWith("'") Or sLine.StartsWith("#")) AndAlso lStr <> "" Then
                                    Dim iSplit As Integer = sLine.IndexOf("=")
                                    ' A line must have at least one character before "=". "=x" is
                                    ' skipped; "a=b=c" gives key "a" and value "b=c".
                                    If iSplit > 0 Then
                                        Dim lKeyPair As OrderedDictionary
                                        If State.AllSectionsKeyPairs.Contains(lStr.ToLower) Then
                                            lKeyPair = State.AllSectionsKeyPairs.Item(lStr.ToLower)
                                        Else
                                            lKeyPair = New OrderedDictionary
                                            Try
                                                State.AllSectionsKeyPairs.Add(lStr.ToLower, lKeyPair)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                        Try
                                            ' The key is the lower-cased, trimmed name. The value
                                            ' keeps the raw name text, a Chr(2) separator, then
                                            ' the raw value. "Port = 80" is stored as "port" →
                                            ' "Port " & Chr(2) & " 80". If the same key appears
                                            ' twice, Add throws, so the first occurrence wins.
                                            lKeyPair.Add(sLine.Substring(0, iSplit).ToLower.Trim, sLine.Substring(0, iSplit) & Chr(2) & sLine.Substring(iSplit + 1))
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                            Next
                        End If
                        ' Timestamp is taken before reading, so a change made during the read
                        ' makes the cache check above fail and the file is read again.
                        State.LastWriteTime = readTime
                        State.HasCache = True
                    Catch ex As Exception
                        State.LoadFailed = True
                        Global_Utils.WriteMon("Error", "In ReadINI:" & ex.Message, "", 0, "HomeSeer", 0, True)
                    End Try
                Else
                    'The INI may not exist yet, set defaults here.
                    If strInI.EndsWith("Config\settings.ini") Or strInI.EndsWith("Config/settings.ini") Then
                        WriteFile("Settings", "gWebSvrPort", "80")
                    End If
                End If
            End SyncLock
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns "" for an unknown section or key, or on any error. The value is trimmed and stripped
    ''' of surrounding quotes: " ""abc"" " gives abc, and " 80" gives 80.
    ''' </summary>
    Public Function GetFile(ByVal sectionName As String, ByVal settingName As String) As String
        Dim s As String = ""
        SyncLock InstanceLock
            SyncLock State.SettingsLock
                Try
                    If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                        Dim lOrd As OrderedDictionary
                        lOrd = AllSectionsKeyPairs.Item(sectionName.ToLower)
                        Try
                            Dim sValue As String
                            Dim sLine() As String
                            sValue = lOrd.Item(settingName.ToLower.Trim)
                            If Not sValue Is Nothing Then
                                sLine = sValue.Split(Chr(2))
                                If Not sLine Is Nothing Then
                                    s = sLine(1).Trim
                                    ' TrimStart and TrimEnd remove every leading and trailing
                                    ' quote, not just one pair.
                                    If s.StartsWith("""") And s.EndsWith("""") Then
                                        s = s.TrimStart(Chr(34))
                                        s = s.TrimEnd(Chr(34))
                                    End If
                                    Return s
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try
                Return ""
            End SyncLock
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns "name=value" strings in file order, using the raw name and value text without
    ''' trimming or quote removal. An unknown section gives an empty array.
    ''' </summary>
    Public Function GetSection(ByVal sectionName As String) As String()
        Dim items As New ArrayList()
        Dim lString() As String
        SyncLock InstanceLock
            SyncLock State.SettingsLock
                Try
                    If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                        Dim lOrd As OrderedDictionary
                        lOrd = AllSectionsKeyPairs.Item(sectionName.ToLower)
                        Try
                            Dim de As DictionaryEntry
                            For Each de In lOrd
                                Dim val As String = de.Value
                                If Not (val) Is Nothing Then
                                    lString = val.Split(Chr(2))
                                    items.Add(lString(0) & "=" & lString(1))
                                End If
                            Next
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try
                Return items.ToArray(GetType(String))
            End SyncLock
        End SyncLock
    End Function

    ''' <summary>
    ''' Keys are the raw name text as written, not lower-cased, and values are untrimmed. Distinct
    ''' lower-cased keys always give distinct raw names, so Add cannot collide here.
    ''' </summary>
    Public Function GetSectionDict(ByVal sectionName As String) As Dictionary(Of String, String)
        Dim retDict As New Dictionary(Of String, String)
        Dim lStringPair() As String
        SyncLock InstanceLock
            SyncLock State.SettingsLock
                Try
                    If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                        Dim lOrd As OrderedDictionary
                        lOrd = AllSectionsKeyPairs.Item(sectionName.ToLower)
                        Try
                            Dim de As DictionaryEntry
                            For Each de In lOrd
                                Dim val As String = de.Value
                                If Not (val) Is Nothing Then
                                    lStringPair = val.Split(Chr(2))
                                    retDict.Add(lStringPair(0), lStringPair(1))
                                End If
                            Next
                        Catch ex As Exception

                        End Try
                    End If
                Catch ex As Exception

                End Try
                Return retDict
            End SyncLock
        End SyncLock
    End Function

    Public Sub WriteFile(ByVal sectionName As String, ByVal settingName As String, ByVal settingValue As String)
        SyncLock InstanceLock
            SyncLock State.SettingsLock
                Try
                    Dim s As String
                    Dim lOrd As OrderedDictionary
                    If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                        lOrd = AllSectionsKeyPairs.Item(sectionName.ToLower)
                    Else
                        lOrd = New OrderedDictionary()
                    End If

                    ' An empty settingValue deletes an existing key. A non-empty one replaces the
                    ' key, or adds it when missing, and creates the section on first use.
                    s = lOrd(settingName.ToLower())
                    If Not s Is Nothing Then
                        If settingValue = "" Then
                            lOrd.Remove(settingName.ToLower.Trim)
                        Else
                            Dim newValue As String = settingName & Chr(2) & settingValue
                            ' The comparison includes the stored name spelling. Writing "port"
                            ' over a key read as "Port" counts as a change, even with the same
                            ' value, and the file is rewritten. The skip also requires the cached
                            ' stamp to match the disk, so an outside edit still forces a save.
                            If s = newValue AndAlso Not State.LoadFailed AndAlso State.HasCache AndAlso
                               IO.File.Exists(resolvedPath) AndAlso
                               IO.File.GetLastWriteTime(resolvedPath) = State.LastWriteTime Then
                                ' No need to Write the file if the new value is the same as the old
                                Return
                            Else
                                lOrd.Item(settingName.ToLower.Trim) = newValue
                            End If

                        End If
                    ElseIf settingValue <> "" Then
                        s = settingName & Chr(2) & settingValue
                        lOrd.Add(settingName.ToLower.Trim, s)
                        If Not AllSections.Contains(sectionName.ToLower.Trim) Then
                            AllSections.Add(sectionName.ToLower.Trim, sectionName.Trim)
                            AllSectionsKeyPairs.Add(sectionName.ToLower.Trim, lOrd)
                        Else
                            If Not AllSectionsKeyPairs.Contains(sectionName.ToLower.Trim) Then AllSectionsKeyPairs.Add(sectionName.ToLower.Trim, lOrd)
                        End If
                    End If
                Catch ex As Exception
                End Try

                ' Runs even after an exception above, so the file always mirrors whatever reached
                ' memory.
                SaveSettings()
            End SyncLock
        End SyncLock
    End Sub

    Public Sub AddSetting(ByVal sectionName As String, ByVal settingName As String)
        SyncLock InstanceLock
            SyncLock State.SettingsLock
                Try
                    Dim lOrd As OrderedDictionary
                    If AllSectionsKeyPairs.Contains(sectionName.ToLower.Trim) Then
                        lOrd = AllSectionsKeyPairs.Item(sectionName.ToLower.Trim)
                    Else
                        lOrd = New OrderedDictionary()
                        If Not AllSections.Contains(sectionName.ToLower.Trim) Then AllSections.Add(sectionName.ToLower.Trim, sectionName.Trim)
                        AllSectionsKeyPairs.Add(sectionName.ToLower.Trim, lOrd)
                    End If
                    ' An existing key keeps its value; a missing key is added with an empty value.
                    If lOrd.Contains(settingName.ToLower.Trim) Then Return
                    ' Stored as name & Chr(2), so SaveSettings writes it as "name=" and GetFile
                    ' returns "".
                    lOrd.Add(settingName.ToLower.Trim, settingName & Chr(2))
                Catch ex As Exception
                End Try
                SaveSettings()
            End SyncLock
        End SyncLock
    End Sub

    Public Sub DeleteSetting(ByVal sectionName As String, ByVal settingName As String)
        SyncLock InstanceLock
            SyncLock State.SettingsLock
                Dim isFound As Boolean
                Try
                    If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                        Dim lOrd As OrderedDictionary = AllSectionsKeyPairs.Item(sectionName.ToLower)
                        If lOrd.Contains(settingName.ToLower) Then
                            lOrd.Remove(settingName.Trim.ToLower)
                            isFound = True
                        End If
                    End If
                Catch ex As Exception
                End Try
                ' The file is rewritten only when a key was actually removed.
                If isFound Then SaveSettings()
            End SyncLock
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes the section's keys and its header, then saves even when the section was absent.
    ''' sectionName is not modified despite ByRef.
    ''' </summary>
    Public Sub ClearSection(ByRef sectionName As String)
        SyncLock InstanceLock
            SyncLock State.SettingsLock
                Try
                    If AllSectionsKeyPairs.Contains(sectionName.ToLower) Then
                        AllSectionsKeyPairs.Remove(sectionName.ToLower)
                        If AllSections.Contains(sectionName.ToLower) Then
                            AllSections.Remove(sectionName.ToLower)
                        End If
                    End If
                    SaveSettings()
                Catch ex As Exception
                    Global_Utils.WriteMon("Error", "In ClearSection:" & ex.Message & " INI:" & INIFile, "", 0, "HomeSeer", 0, True)
                End Try
            End SyncLock
        End SyncLock
    End Sub

    ''' <summary>
    ''' Callers must already hold both locks, since this method takes none. It rebuilds the whole
    ''' file from memory: sections in AllSections order with their original spelling, then each
    ''' key's "name=value" in insertion order. A section with no keys still gets its header. Comment
    ''' lines and blank lines from the original file are not kept.
    ''' </summary>
    Private Sub SaveSettings()
        Dim lSection As String = ""
        Dim strFileContents As New StringBuilder()
        Try
            If State.LoadFailed Then
                Global_Utils.WriteMon("Warning", "Not saving INI file " & INIFile & " because it could not be read earlier", "", 0, "HomeSeer", 0, True)
                Return
            End If

            For Each de As DictionaryEntry In AllSections
                lSection = de.Value
                strFileContents.Append("[" & lSection & "]" & vbCrLf)
                Dim lOrd As OrderedDictionary

                lSection = lSection.ToLower
                If AllSectionsKeyPairs.Contains(lSection) Then
                    lOrd = AllSectionsKeyPairs.Item(lSection)
                    Dim deInner As DictionaryEntry
                    For Each deInner In lOrd
                        Dim sLine As String = deInner.Value
                        If sLine IsNot Nothing Then
                            If sLine <> "" Then
                                Dim lString() As String = sLine.Split(Chr(2))
                                strFileContents.Append(lString(0) & "=" & lString(1) & vbCrLf)
                            End If
                        End If
                    Next
                End If
            Next
            Try
                Global_Utils.WriteAllTextWithWriteThrough(resolvedPath, strFileContents.ToString())
                ' Recording the new stamp lets the next ReadINI, from this or any instance sharing
                ' the state, skip re-parsing the file just written.
                State.LastWriteTime = File.GetLastWriteTime(resolvedPath)
                State.HasCache = True
            Catch ex2 As Exception 'file could not be written, maybe in use
                ' After a failed write the next ReadINI reloads from disk instead of trusting the
                ' in-memory copy.
                State.HasCache = False
                Global_Utils.WriteMon("Warning", "Could not write to INI file " & INIFile & ":" & ex2.Message, "", 0, "HomeSeer", 0, True)
            End Try
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Saving INI file: " & ex.Message & " File:" & INIFile, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub


End Class
