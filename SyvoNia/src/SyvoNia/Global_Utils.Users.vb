Imports Scheduler
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Logging
Imports System.IO
Imports Scheduler.Classes
Namespace SyvoNia
Partial Module Global_Utils

#Region "General"
    Public Function ValidateScriptLicenseReal(ByRef LicenseID As String, ByRef ProductID As String, Optional ByRef bDisplay As Boolean = True) As Integer
        ' returns days remaining in trial, or 999 for registered. -1 if not registered and trial is over.

        On Error Resume Next

        If Len(LicenseID) = 0 Then Return -1

        Dim days_remaining As Integer = -1

        If clsRegister.GetRegistrationStatus(LicenseID, False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.REGISTERED Then 'registered
            Return 999
        End If

        If clsRegister.GetRegistrationStatus(LicenseID, False, False, False, "") = HomeSeerAPI.Enums.REGISTRATION_MODES.TRIAL Then 'active trial, don't show error msg
            days_remaining = clsRegister.DaysLeftOnTrial(LicenseID)
            If bDisplay = True Then
                WriteMon(LicenseID, "You have " & Convert.ToString(days_remaining) & " days remaining to evaluate " & ProductID & " (" & LicenseID & ").", "", 0, "HomeSeer", 0, True, 0, 0)
            End If
            If days_remaining > 99 Then
                Return 100
            Else
                Return days_remaining
            End If
        Else
            If bDisplay = True Then WriteMon(LicenseID, "The trial period for " & ProductID & " (" & LicenseID & ") is over.  Please register it to continue using it. (1)", "", 0, "HomeSeer", 0, True, 0, 0)
            Return -1
        End If

    End Function

    Public Sub ShowHelpTopic(ByRef id As Integer)
    End Sub

#End Region


    Public Function ParseAttributes(ByRef attr As String) As CONTROL_PARMS
        Dim i As Integer
        Dim j As Integer
        Dim b As Integer
        Dim s As String = ""
        Dim l As Integer

        Dim temp_parms As CONTROL_PARMS

        On Error Resume Next

        temp_parms.caption = ""
        temp_parms.ListIndex = -1
        temp_parms.Multiline = 1
        temp_parms.NoNewLine = False
        temp_parms.OnChange = False
        temp_parms.password = False
        temp_parms.Sorted = True
        temp_parms.Visible = True
        temp_parms.width = -1
        temp_parms.ExpandColumns = 0
        ParseAttributes = temp_parms

        ' check to see if we have any attributes
        If Len(attr) < 2 Then Exit Function

        i = 1
        Do While InStr(i, attr, "\") > 0 And i < Len(attr)
            b = InStr(i, attr, "\")
            l = InStr(b + 1, attr, "\")
            If l = 0 Then
                s = Mid$(attr, b + 1).Trim
                i = Len(attr)
            Else
                s = Mid$(attr, b + 1, l - b - 1).Trim
                i = l
            End If
            If Mid$(s, 2, 1) = "=" Then
                Select Case UCase$(Left$(s, 1))
                    Case "C" 'Caption
                        If Len(s) > 2 Then
                            temp_parms.caption = Mid$(s, 3)
                        End If
                    Case "E" 'Expand
                        Dim b3 As Boolean = True
                        For j = 3 To Len(s)
                            If InStr("0123456789", Mid$(s, j, 1)) = 0 Then 'not a number!
                                b3 = False
                                Exit For
                            End If
                        Next j
                        If b3 = True Then temp_parms.ExpandColumns = Val(Mid$(s, 3))
                    Case "L" 'ListIndex
                        Dim b2 As Boolean = True
                        For j = 3 To Len(s)
                            If InStr("0123456789", Mid$(s, j, 1)) = 0 Then 'not a number!
                                b2 = False
                                Exit For
                            End If
                        Next j
                        If b2 = True Then temp_parms.ListIndex = Val(Mid$(s, 3))
                    Case "M" 'Multiline
                        Dim b1 As Boolean = True
                        For j = 3 To Len(s)
                            If InStr("0123456789", Mid$(s, j, 1)) = 0 Then 'not a number!
                                b1 = False
                                Exit For
                            End If
                        Next j
                        If b1 = True Then temp_parms.Multiline = Val(Mid$(s, 3))
                    Case "N" 'NoNewLine
                        temp_parms.NoNewLine = IIf(UCase$(Mid$(s, 3, 1)) = "T", True, False)
                    Case "O" 'OnChange
                        temp_parms.OnChange = IIf(UCase$(Mid$(s, 3, 1)) = "T", True, False)
                    Case "P" 'password
                        temp_parms.password = IIf(UCase$(Mid$(s, 3, 1)) = "T", True, False)
                    Case "S" 'Sorted
                        temp_parms.Sorted = IIf(UCase$(Mid$(s, 3, 1)) = "T", True, False)
                    Case "V" 'Visible
                        temp_parms.Visible = IIf(UCase$(Mid$(s, 3, 1)) = "T", True, False)
                    Case "W" 'Width
                        Dim b6 As Boolean = True
                        For j = 3 To Len(s)
                            If InStr("0123456789", Mid$(s, j, 1)) = 0 Then 'not a number!
                                b6 = False
                                Exit For
                            End If
                        Next j
                        If b6 = True Then temp_parms.width = Val(Mid$(s, 3))
                End Select
            End If
        Loop
        ParseAttributes = temp_parms
    End Function

    Public Sub SaveUsers()
        Dim line As String = ""
        Dim t_u As Users
        Dim kvp As DictionaryEntry
        Dim sr As StreamWriter = Nothing

        SyncLock SaveUsersLock
            ' check for existance of temp user file, delete if it exists
            Try
                If File.Exists(FixPath(gExePath & "\Config\users.cfg.temp")) = True Then
                    File.Delete(FixPath(gExePath & "\Config\users.cfg.temp"))
                End If
            Catch ex As Exception
                WriteMon("Error", "Unable to delete users.cfg temp file, cannot save users: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Exit Sub
            End Try

            ' make temp file for now
            Try
                sr = New StreamWriter(FixPath(gExePath & "\Config\users.cfg.temp"))
            Catch ex As Exception
                WriteMon("Error", "Could not open user configuration file, user file was NOT saved: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Exit Sub
            End Try
            Try
                sr.WriteLine(UserList.Count.ToString)
                For Each kvp In UserList
                    t_u = kvp.Value
                    line = (EncodeHex(t_u.username, Nothing) & "," & EncodeHex(CryptoAPI.EncryptData(t_u.password, "", "", ""), Nothing) & "," & EncodeHex(t_u.Rights.ToString, Nothing) & "," & EncodeHex(t_u.page_access.ToString, Nothing) & "," & t_u.id.ToString)
                    sr.WriteLine(line)
                Next kvp
                Try
                    sr.Close()
                Catch

                End Try
                File.Copy(FixPath(gExePath & "\Config\users.cfg.temp"), FixPath(gExePath & "\Config\users.cfg"), True)
            Catch ex As Exception
                WriteMon("Error", "Error saving user configuration file, user file was NOT saved properly: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                Try
                    sr.Close()
                Catch
                End Try

            End Try
        End SyncLock

    End Sub

    Public Sub Create_Default_Users()
        WriteMon("Warning", "Users configuration file was not found, creating a new one with default user.", "", 0, "HomeSeer", 0, True, 0, 0)

        Dim t_u As New Users

        t_u.username = "default"
        t_u.password = "default"
        t_u.Rights = 6
        t_u.id = 1
        UserList.Add(t_u.username, t_u)

        SaveUsers()

    End Sub

    Public Sub LoadUsers()

        Dim l As String = ""
        Dim temp_a() As String
        Dim username As String = ""
        Dim password As String = ""
        Dim t_u As Users
        Dim user_count As Integer
        Dim temp_s As String = ""
        Dim temp_rights As String = ""
        Dim count As Short = 0
        Dim sr As StreamReader = Nothing
        Dim page_access As Integer = 127 ' if user record lacks page access -> assume full control
        Dim temp_id As Integer
        Dim had_ids As Boolean

        ' load users
        temp_s = gExePath & "\Config\users.cfg"
        Try
            If File.Exists(FixPath(temp_s)) = False Then
                Create_Default_Users()
                Exit Sub
            End If
        Catch ex As Exception
            WriteMon("Error", "Creating default users file failed - you may not be permitted to access the system: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Exit Sub
        End Try

        Try
            sr = New StreamReader(FixPath(temp_s))
        Catch ex As Exception
            WriteMon("Error", "Could not open user configuration file, user file was NOT loaded: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Exit Sub
        End Try

        l = sr.ReadLine
        user_count = Convert.ToInt32(Val(l))
        Try
            Do While Not sr.EndOfStream
                Err.Clear()
                l = sr.ReadLine
                count = count + 1
                If l = "" Then Continue Do
                temp_a = Split(l, ",")
                If UBound(temp_a) > 1 Then
                    username = DecodeHex(temp_a(0).Trim, Nothing)
                    password = CryptoAPI.DecryptData(DecodeHex(temp_a(1).Trim, Nothing), "", "", "")
                    temp_rights = DecodeHex(temp_a(2).Trim, Nothing)
                    Try
                        page_access = DecodeHex(temp_a(3).Trim, Nothing)
                    Catch ex As Exception
                        page_access = 127
                    End Try
                    Try
                        temp_id = Convert.ToInt32(temp_a(4))
                    Catch ex As Exception
                        had_ids = True
                    End Try
                    If username <> "" Then
                        t_u = New Users
                        t_u.username = username
                        t_u.password = password
                        t_u.Rights = Convert.ToInt32(temp_rights)
                        t_u.page_access = page_access
                        If Not had_ids Then t_u.id = temp_id
                        UserList.Add(t_u.username, t_u)
                    End If
                End If
            Loop
        Catch ex As Exception
            WriteMon("Error", "Error reading user configuration file - incomplete user load: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Try
                sr.Close()
            Catch
            End Try
            Create_Default_Users()
            Exit Sub
        End Try
        If count <> user_count Then
            WriteMon("Warning", "User configuration file indicated " & user_count.ToString & " users, but " & count.ToString & " were loaded - user configuration file may be corrupted.", "", 0, "HomeSeer", 0, True, 0, 0)
        End If
        Try
            sr.Close()
        Catch
        End Try
        If had_ids Then
            'need to add ids
            temp_id = 1
            For Each kvp As DictionaryEntry In UserList
                DirectCast(kvp.Value, Users).id = temp_id
                temp_id += 1
            Next
            SaveUsers()
        End If

        'ensure we have an owner for the dashboards...
        If File.Exists(FixPath(gConfigFilename & "\0widgets.json")) AndAlso Not CheckID(0) Then
            Dim t_u1 As New Users
            t_u1.username = "recovered"
            t_u1.password = "recovered"
            t_u1.Rights = USER_NORMAL
            t_u1.page_access = Users.ePAGE_ACCESS.Dashboard_Access
            t_u1.id = 0
            UserList.Add(t_u1.username, t_u1)
            SaveUsers()
            WriteMon(ELogType.Warning, "HomeSeer", "Dashboards were found that Do Not belong To any user, a New user 'recovered' was created to own them.  Please log in as 'recovered:recovered' to manage these dashboards.")
        End If

    End Sub

    Public Function AddUser(ByVal u As Users) As Integer
        Dim id As Integer
        Try
            For id = 1 To 1000
                If Not CheckID(id) Then Exit For
            Next
            u.id = id
            Try
                If UserList.ContainsKey(u.username) Then Return 0
                UserList.Add(u.username, u)
            Catch ex As Exception
            End Try
            SaveUsers()
            Return id
        Catch ex As Exception
            Console.WriteLine("Error adding user: " & ex.Message)
        End Try
        Return 0
    End Function

    Private Function CheckID(ByVal id As Integer) As Boolean
        Dim kvp As DictionaryEntry
        For Each kvp In UserList
            If DirectCast(kvp.Value, Users).id = id Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function GetUserID(ByVal user As String) As Integer
        Try
            Dim kvp As DictionaryEntry
            For Each kvp In UserList
                Dim u As Users = kvp.Value
                If u.username.ToLower = user.ToLower Then
                    Return u.id
                End If
            Next
        Catch

        End Try
        Return 0
    End Function

    Public Function CheckUser(ByRef username As String, ByRef password As String) As Boolean
        ' checks for proper username/password
        Dim kvp As DictionaryEntry
        Dim u As Users

        If UserList.Count = 0 Then Return True
        For Each kvp In UserList
            u = kvp.Value
            If username.ToUpper = "GUEST" And u.username.ToUpper = "GUEST" And u.password.ToUpper = password.ToUpper Then
                ' a guest account, if not disabled
                If u.Rights = 0 Then
                    CheckUser = False
                Else
                    CheckUser = True
                End If
                Exit Function
            ElseIf u.username.ToUpper = username.ToUpper And u.password = password Then
                If u.Rights = 0 Then
                    CheckUser = False
                Else
                    CheckUser = True
                End If
                Exit Function
            End If
        Next
        Return False
    End Function

    Public Function CheckUserPageAccess(ByVal user As String, ByVal page_access As Users.ePAGE_ACCESS) As Boolean
        Try
            Dim kvp As DictionaryEntry
            Dim u As Users
            For Each kvp In UserList
                u = kvp.Value
                If u.username.ToUpper = user.ToUpper Then
                    If (u.page_access And page_access) Then
                        Return True
                    ElseIf (u.Rights And USER_ADMIN) > 0 Then
                        'backward compatibility
                        Return True
                    Else
                        Return False
                    End If
                End If
            Next
            Return False
        Catch
            Return False
        End Try
    End Function

    Public Function CheckUserOnlyExists(ByVal user As String) As Boolean
        Try
            Dim kvp As DictionaryEntry
            For Each kvp In UserList
                If DirectCast(kvp.Value, Users).username.ToUpper = user.ToUpper Then
                    Return True
                End If
            Next
            Return False
        Catch
            Return False
        End Try
    End Function

    Public Function CheckUserExists(ByVal user As String, ByVal pass As String) As Boolean
        ' returns true if found, false if not
        Dim kvp As DictionaryEntry
        Dim u As Users
        Try
            For Each kvp In UserList
                u = kvp.Value
                If u.username.ToUpper = user.ToUpper And u.password = pass Then
                    Return True
                End If
            Next
            Return False
        Catch
            Return False
        End Try
    End Function


    Public Function GetLocalUser() As String
        Dim kvp As DictionaryEntry
        Dim u As Users

        For Each kvp In UserList
            u = kvp.Value
            If (u.Rights And USER_LOCAL) = USER_LOCAL Then
                Return u.username
            End If
        Next

        Return ""

    End Function


End Module
End Namespace
