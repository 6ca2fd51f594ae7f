Imports System.Web
Imports Scheduler
Imports Newtonsoft
Imports System.Drawing.Image
Imports System.Drawing.Color
Imports HomeSeerAPI
Imports System.Linq

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    Private Sub SetupUsers(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As System.Collections.Specialized.NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)
        Dim action As String
        action = parts.Item("action")
        Try
            Select Case action
                Case "cancel"
                    pageCommands.Add("REFRESH", "TRUE")
                Case "save_settings"
                    Dim myKey As String
                    Dim myValue As String
                    For x As Integer = 0 To parts.Count - 1
                        myKey = parts.GetKey(x)
                        myValue = parts(myKey).Trim

                        If SettingsManager.checkIsVar(myKey) Then
                            If myValue = "on" Then myValue = "True"
                            SettingsManager.setVar("Settings", myKey, myValue, True, "")
                        End If
                    Next
                    pageCommands.Add("REFRESH", "TRUE")
                Case "checkbox_click"
                Case "save_pw", "add_user", "delete_user", "toggle_event_access", "toggle_counters_access", "toggle_log_access", "toggle_camera_access", "toggle_device_control", "toggle_pluginmanagement", "toggle_dashboard_access", "set_user_admin", "set_user_normal", "set_user_guest", "set_user_local"
                    Dim index As Integer = Convert.ToInt32(parts.Item("index"))
                    Dim user As Users = UserList.GetByIndex(index)
                    If Not user Is Nothing Then
                        Select Case action
                            Case "save_pw"
                                Dim password As String = "password" & index
                                Dim new_pw As String = parts.Item(password)
                                If Not new_pw = "" Then
                                    If Not user Is Nothing Then
                                        user.password = new_pw

                                    End If
                                End If
                            Case "add_user"
                                Dim username As String = parts.Item("username")


                                If StringIsNullOrEmpty(username) Or StringIsNullOrEmpty(parts.Item("password")) Then
                                    pageCommands.Add("popwarningmessage", "Missing user or password!")
                                    Exit Select
                                End If

                                For Each kvp As DictionaryEntry In UserList
                                    If CType(kvp.Value, Users).username.ToLower = username.ToLower Then
                                        pageCommands.Add("popwarningmessage", "User already exists!")
                                        Exit Sub
                                    End If
                                Next

                                Dim newUser As New Users
                                newUser.username = username
                                newUser.password = parts.Item("password")
                                newUser.Rights = USER_ADMIN

                                AddUser(newUser)
                            Case "delete_user"
                                If (user.Rights And USER_ADMIN) Then
                                    If CheckLastUserRights(USER_ADMIN) Then
                                        pageCommands.Add("popwarningmessage", "Cannot delete the last ADMIN user!")
                                        Exit Sub
                                    End If
                                End If

                                If (user.Rights And USER_LOCAL) Then
                                    If CheckLastUserRights(USER_LOCAL) Then
                                        pageCommands.Add("popwarningmessage", "Cannot delete the last LOCAL user!")
                                        Exit Sub
                                    End If
                                End If

                                UserList.RemoveAt(index)
                            Case "toggle_event_access"
                                If (user.Rights And USER_ADMIN) Then
                                    pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                                    Exit Select
                                End If
                                If user.page_access And Users.ePAGE_ACCESS.Event_Access Then
                                    user.page_access = user.page_access And Not Users.ePAGE_ACCESS.Event_Access
                                Else
                                    user.page_access = user.page_access Or Users.ePAGE_ACCESS.Event_Access
                                End If
                            Case "toggle_counters_access"
                                If (user.Rights And USER_ADMIN) Then
                                    pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                                    Exit Select
                                End If
                                If user.page_access And Users.ePAGE_ACCESS.Counters_Access Then
                                    user.page_access = user.page_access And Not Users.ePAGE_ACCESS.Counters_Access
                                Else
                                    user.page_access = user.page_access Or Users.ePAGE_ACCESS.Counters_Access
                                End If
                            Case "toggle_log_access"
                                If (user.Rights And USER_ADMIN) Then
                                    pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                                    Exit Select
                                End If
                                If user.page_access And Users.ePAGE_ACCESS.Log_Access Then
                                    user.page_access = user.page_access And Not Users.ePAGE_ACCESS.Log_Access
                                Else
                                    user.page_access = user.page_access Or Users.ePAGE_ACCESS.Log_Access
                                End If
                            Case "toggle_camera_access"
                                If (user.Rights And USER_ADMIN) Then
                                    pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                                    Exit Select
                                End If
                                If user.page_access And Users.ePAGE_ACCESS.Camera_Access Then
                                    user.page_access = user.page_access And Not Users.ePAGE_ACCESS.Camera_Access
                                Else
                                    user.page_access = user.page_access Or Users.ePAGE_ACCESS.Camera_Access
                                End If

                            Case "toggle_device_control"
                                If (user.Rights And USER_ADMIN) Then
                                    pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                                    Exit Select
                                End If
                                If user.page_access And Users.ePAGE_ACCESS.Device_Control Then
                                    user.page_access = user.page_access And Not Users.ePAGE_ACCESS.Device_Control
                                Else
                                    user.page_access = user.page_access Or Users.ePAGE_ACCESS.Device_Control
                                End If
                            Case "toggle_pluginmanagement"
                                If (user.Rights And USER_ADMIN) Then
                                    pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                                    Exit Select
                                End If
                                If user.page_access And Users.ePAGE_ACCESS.Plugin_Management Then
                                    user.page_access = user.page_access And Not Users.ePAGE_ACCESS.Plugin_Management
                                Else
                                    user.page_access = user.page_access Or Users.ePAGE_ACCESS.Plugin_Management
                                End If
                            Case "toggle_dashboard_access"
                                If (user.Rights And USER_ADMIN) Then
                                    pageCommands.Add("popwarningmessage", "Cannot change access for admin user!")
                                    Exit Select
                                End If
                                If user.page_access And Users.ePAGE_ACCESS.Dashboard_Access Then
                                    user.page_access = user.page_access And Not Users.ePAGE_ACCESS.Dashboard_Access
                                Else
                                    user.page_access = user.page_access Or Users.ePAGE_ACCESS.Dashboard_Access
                                End If
                            Case "set_user_admin"
                                If (user.Rights And USER_ADMIN) Then Exit Select

                                user.Rights = user.Rights Or USER_ADMIN
                                user.Rights = user.Rights And Not USER_NORMAL
                                user.Rights = user.Rights And Not USER_GUEST

                            Case "set_user_normal"
                                If (user.Rights And USER_NORMAL) Then Exit Select

                                If (user.Rights And USER_ADMIN And CheckLastUserRights(USER_ADMIN)) Then
                                    pageCommands.Add("popwarningmessage", "Cannot delete the last ADMIN user!")
                                    Exit Select
                                End If

                                user.Rights = user.Rights Or USER_NORMAL
                                user.Rights = user.Rights And Not USER_ADMIN
                                user.Rights = user.Rights And Not USER_GUEST

                            Case "set_user_guest"
                                If (user.Rights And USER_GUEST) Then Exit Select
                                If (user.Rights And USER_ADMIN And CheckLastUserRights(USER_ADMIN)) Then
                                    pageCommands.Add("popwarningmessage", "Cannot delete the last ADMIN user!")
                                    Exit Select
                                End If

                                user.Rights = user.Rights Or USER_GUEST
                                user.Rights = user.Rights And Not USER_ADMIN
                                user.Rights = user.Rights And Not USER_NORMAL
                            Case "set_user_local"
                                If (user.Rights And USER_LOCAL) Then Exit Select

                                If (user.Rights And USER_ADMIN) Then
                                    For Each kvp As DictionaryEntry In UserList
                                        CType(kvp.Value, Users).Rights = CType(kvp.Value, Users).Rights And Not USER_LOCAL
                                    Next
                                    user.Rights = user.Rights Or USER_LOCAL
                                Else
                                    pageCommands.Add("popwarningmessage", "Only Admin users may be set to local!")
                                End If
                        End Select

                        SaveUsers()
                        pageCommands.Add("REFRESH", "TRUE")
                    End If
            End Select
        Catch ex As Exception
            pageCommands.Add("popwarningmessage", "Error: " & ex.Message)
        End Try
    End Sub




End Class
End Namespace
